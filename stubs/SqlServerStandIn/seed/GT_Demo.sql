-- Stand-in for a GT company database on SQL Server: the demo company (NIP 111-11-11-111), only the
-- tables and columns that the program reads. Run by the SQL Server stand-in on its first start.
CREATE TABLE dbo.pd__Podmiot (p_Id int NOT NULL, pd_Nazwa varchar(255) NULL, pd_LicNIP varchar(20) NULL, pd_WersjaGT int NOT NULL)
INSERT INTO dbo.pd__Podmiot (p_Id, pd_Nazwa, pd_LicNIP, pd_WersjaGT) VALUES (1, 'Firma Demonstracyjna Sp. z o.o.', '111-11-11-111', 170)
CREATE TABLE dbo.adr__Ewid (adr_Id int NOT NULL, adr_typAdresu int NOT NULL, adr_NIP varchar(20) NULL)
INSERT INTO dbo.adr__Ewid (adr_Id, adr_typAdresu, adr_NIP) VALUES (1, 8, '111-11-11-111')
CREATE TABLE dbo.ins_ident (ido_nazwa varchar(50) NOT NULL, ido_wartosc int NOT NULL, ido_minIdValue int NOT NULL)
CREATE TABLE dbo.pd_Uzytkownik (uz_Id int NOT NULL, uz_Nazwisko varchar(50) NOT NULL, uz_Imie varchar(50) NOT NULL, uz_Haslo varchar(50) NULL,
    uz_Szef bit NOT NULL, uz_MagazynId int NULL, uz_KasaId int NULL)
INSERT INTO dbo.pd_Uzytkownik (uz_Id, uz_Nazwisko, uz_Imie, uz_Haslo, uz_Szef, uz_MagazynId, uz_KasaId) VALUES
    (1, 'Szef', 'Jan', 'szef', 1, 1, 1),
    (2, 'Kowalska', 'Anna', 'anna', 0, 1, 1)
CREATE TABLE dbo.sl_Magazyn (mag_Id int NOT NULL, mag_Symbol varchar(10) NOT NULL, mag_Nazwa varchar(50) NOT NULL)
INSERT INTO dbo.sl_Magazyn (mag_Id, mag_Symbol, mag_Nazwa) VALUES (1, 'MAG', 'Magazyn główny')
CREATE TABLE dbo.dok__Dokument (dok_Id int NOT NULL, dok_MagId int NOT NULL, dok_NrPelny varchar(30) NOT NULL, dok_WartBrutto money NOT NULL, dok_KwotaZaplacona money NOT NULL)
INSERT INTO dbo.dok__Dokument (dok_Id, dok_MagId, dok_NrPelny, dok_WartBrutto, dok_KwotaZaplacona) VALUES
    (1, 1, 'FS 1/2026', 1230.00, 230.00),
    (2, 1, 'FS 2/2026', 615.00, 615.00)
