**** BEGIN: DEKLARACJA_SKRYPTOW
1,Nale¿noœci magazynowe
**** END: DEKLARACJA_SKRYPTOW
**** BEGIN: DEKLARACJA_SKRYPTOW_POZYCJA
1,166,175,NALEZNOSCI_INSTALUJ,NALEZNOSCI_PRZYWROC
**** END: DEKLARACJA_SKRYPTOW_POZYCJA
**** BEGIN: NALEZNOSCI_INSTALUJ
IF EXISTS (SELECT * FROM sysobjects WHERE id = object_id('dbo.nm_NaleznosciMagazyn') AND xtype = 'P')
DROP PROCEDURE dbo.nm_NaleznosciMagazyn
GO
CREATE PROCEDURE dbo.nm_NaleznosciMagazyn
    @MagId int = NULL
AS
SELECT m.mag_Id, m.mag_Symbol, m.mag_Nazwa, SUM(d.dok_WartBrutto - d.dok_KwotaZaplacona) AS naleznosc
FROM dbo.sl_Magazyn m
JOIN dbo.dok__Dokument d ON d.dok_MagId = m.mag_Id
WHERE (@MagId IS NULL OR m.mag_Id = @MagId) AND d.dok_WartBrutto > d.dok_KwotaZaplacona
GROUP BY m.mag_Id, m.mag_Symbol, m.mag_Nazwa
GO
**** END: NALEZNOSCI_INSTALUJ
**** BEGIN: NALEZNOSCI_PRZYWROC
IF EXISTS (SELECT * FROM sysobjects WHERE id = object_id('dbo.nm_NaleznosciMagazyn') AND xtype = 'P')
DROP PROCEDURE dbo.nm_NaleznosciMagazyn
GO
**** END: NALEZNOSCI_PRZYWROC
