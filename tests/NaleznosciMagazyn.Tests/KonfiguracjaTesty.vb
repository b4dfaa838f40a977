''' <summary>
''' Tests Konfiguracja_RALSAZA against the GT_Firma and GT_Demo databases. It covers a first use
''' that creates the ralsaza_konfiguracja table and its ins_ident counter, the widening of an older
''' table, the SprawdzNip check, and two trial-period checks that keep their state in VStr7. Wykonaj
''' and UsunTabele run raw SQL so each table test starts from a known schema. Stan builds trial
''' state strings in the coded pair form that the checks write. Each test wraps its calls in an
''' Okna, which answers modal windows and collects their texts for the assertions. The trial tests
''' first write a state, then call the check with a fresh configuration object that reads that state
''' back.
''' </summary>
Public Class KonfiguracjaTesty

    ''' <summary>
    ''' Runs each statement as its own command, in the given order, on a connection that is already
    ''' open, so a later statement can rely on an earlier one.
    ''' </summary>
    Private Shared Sub Wykonaj(Polaczenie As SqlConnection, ParamArray Polecenia() As String)
        For Each polecenie As String In Polecenia
            Using komenda As New SqlCommand(polecenie, Polaczenie)
                komenda.ExecuteNonQuery()
            End Using
        Next
    End Sub

    Private Shared Sub UsunTabele(Polaczenie As SqlConnection)
        ' Drops the table and removes its ins_ident row together, so the next Konfiguracja_RALSAZA
        ' constructor meets a true first use; dropping only the table would leave the old counter
        ' row in place.
        Wykonaj(Polaczenie, "IF EXISTS (SELECT * FROM sysobjects WHERE name = 'ralsaza_konfiguracja') DROP TABLE ralsaza_konfiguracja",
                "DELETE FROM ins_ident WHERE ido_nazwa = 'ralsaza_konfiguracja'")
    End Sub

    <Fact>
    Public Sub Konfiguracja_PierwszeUzycieTworzyTabele_ZapisAktualizacjaOdczyt()
        Using firma As SqlConnection = Polacz("GT_Firma"), okna As New Okna
            UsunTabele(firma)
            Dim pierwsza As New Konfiguracja_RALSAZA(firma, 1, 901)
            ' The constructor alone has created the table and registered its counter at 1, before
            ' anything is written.
            Assert.Equal(1, CInt(Wartosc(firma, "SELECT ido_wartosc FROM ins_ident WHERE ido_nazwa = 'ralsaza_konfiguracja'")))
            Assert.False(pierwsza.ConfigurationExists())
            pierwsza.VStr1 = "pierwsza"
            pierwsza.ConfigNumber1 = 42
            pierwsza.VMoney1 = 12.34D
            pierwsza.VBool1 = True
            pierwsza.VDate1 = New Date(2026, 12, 1, 10, 30, 0)
            Assert.True(pierwsza.WriteConfig())
            ' A second configuration number under the same program is written before config 1 is
            ' rewritten, so the update must leave its neighbour's row intact.
            Dim druga As New Konfiguracja_RALSAZA(firma, 2, 901) With {.VStr1 = "druga"}
            Assert.True(druga.WriteConfig())
            pierwsza.VStr1 = "zmieniona"
            Assert.True(pierwsza.WriteConfig())

            Dim odczyt As New Konfiguracja_RALSAZA(firma, 1, 901)
            Assert.True(odczyt.ConfigurationExists())
            Assert.Equal("zmieniona", odczyt.VStr1)
            Assert.Equal(42, odczyt.ConfigNumber1)
            Assert.Equal(12.34D, odczyt.VMoney1)
            Assert.True(odczyt.VBool1)
            Assert.Equal(New Date(2026, 12, 1, 10, 30, 0), odczyt.VDate1)
            ' Fields that were never set read back as the defaults the class fills in for unset
            ' int and date columns.
            Assert.Equal(-65535, odczyt.ConfigNumber2)
            Assert.Equal(New Date(1800, 1, 1), odczyt.VDate2)
            Assert.Equal("druga", New Konfiguracja_RALSAZA(firma, 2, 901).VStr1)
            ' Two ids, one per configuration number: rewriting config 1 reused its konf_id instead
            ' of taking a new one from the counter.
            Assert.Equal(2L, CLng(Wartosc(firma, "SELECT COUNT(DISTINCT konf_id) FROM ralsaza_konfiguracja WHERE konf_prgId = 901")))
            Assert.Empty(okna.Teksty)
        End Using
    End Sub

    <Fact>
    Public Sub Konfiguracja_StaraTabelaBezDat_DostajeKolumnyDat()
        Using firma As SqlConnection = Polacz("GT_Firma"), okna As New Okna
            UsunTabele(firma)
            ' Builds the older schema by hand, with int, money, bit and string columns but no date
            ' columns, plus one row for program 902 and a counter at 2, so the constructor must
            ' add the date columns to an existing table.
            Wykonaj(firma, "CREATE TABLE ralsaza_konfiguracja (konf_id int NOT NULL, konf_prgId int NOT NULL, konf_konfId int NOT NULL, konf_int1 int NULL, konf_int2 int NULL, konf_int3 int NULL, konf_int4 int NULL, konf_int5 int NULL, konf_int6 int NULL, konf_int7 int NULL, konf_int8 int NULL, konf_int9 int NULL, konf_int10 int NULL, konf_money1 money NULL, konf_money2 money NULL, konf_money3 money NULL, konf_money4 money NULL, konf_money5 money NULL, konf_bool1 bit NULL, konf_bool2 bit NULL, konf_bool3 bit NULL, konf_bool4 bit NULL, konf_bool5 bit NULL, konf_bool6 bit NULL, konf_bool7 bit NULL, konf_bool8 bit NULL, konf_bool9 bit NULL, konf_bool10 bit NULL, konf_str1 varchar(255) NULL, konf_str2 varchar(255) NULL, konf_str3 varchar(255) NULL, konf_str4 varchar(255) NULL, konf_str5 varchar(255) NULL, konf_str6 varchar(255) NULL, konf_str7 varchar(255) NULL, konf_strL8 varchar(5000) NULL, konf_strL9 varchar(5000) NULL, konf_strL10 varchar(5000) NULL)",
                    "INSERT INTO ralsaza_konfiguracja (konf_id, konf_prgId, konf_konfId, konf_str1) VALUES (1, 902, 1, 'stara')",
                    "INSERT INTO ins_ident (ido_wartosc, ido_nazwa, ido_minIdValue) VALUES (2, 'ralsaza_konfiguracja', 0)")
            Dim stara As New Konfiguracja_RALSAZA(firma, 1, 902)
            Assert.Equal("stara", stara.VStr1)
            ' The newly added column is empty, so the date reads back as the same default as an
            ' unset one.
            Assert.Equal(New Date(1800, 1, 1), stara.VDate5)
            stara.VDate5 = New Date(2026, 12, 16)
            Assert.True(stara.WriteConfig())
            Assert.Equal(New Date(2026, 12, 16), New Konfiguracja_RALSAZA(firma, 1, 902).VDate5)
            Assert.Empty(okna.Teksty)
        End Using
    End Sub

    <Fact>
    Public Sub SprawdzNip_BezSpacjiKresekIPL_ZTabeliWedlugFlagi()
        Using firma As SqlConnection = Polacz("GT_Firma"), okna As New Okna
            Assert.True(SprawdzNip(firma, "PL 526 000 12 46", False, Nothing))
            Assert.False(SprawdzNip(firma, "526-000-12-47", False, Nothing))
            Dim transakcja As SqlTransaction = firma.BeginTransaction()
            ' The update runs inside a transaction on the same connection, and SqlClient then
            ' requires every command on that connection to carry the transaction, which is why
            ' SprawdzNip receives it.
            Using zmiana As New SqlCommand("UPDATE pd__Podmiot SET pd_LicNIP = 'PL-999 999 99 99'", firma, transakcja)
                zmiana.ExecuteNonQuery()
            End Using
            ' With the flag set, the digits match the altered pd_LicNIP despite its PL prefix,
            ' dash and spaces; without the flag the same digits fail.
            Assert.True(SprawdzNip(firma, "9999999999", True, transakcja))
            Assert.False(SprawdzNip(firma, "9999999999", False, transakcja))
            ' Rollback restores the original pd_LicNIP, so the later call and other tests see
            ' unchanged company data.
            transakcja.Rollback()
            Assert.True(SprawdzNip(firma, "526-000-12-46", True, Nothing))
            Assert.Empty(okna.Teksty)
        End Using
    End Sub

    ''' <summary>
    ''' Builds a trial state: PassCode of the formatted end date, then Chr(253), then PassCode of
    ''' the formatted last-run date, which is the layout the checks write and the tests split on
    ''' Chr(253).
    ''' </summary>
    Private Shared Function Stan(Koniec As Date, Ostatnio As Date, Format As Func(Of Date, String)) As String
        Return PassCode(Format(Koniec)) & Chr(253) & PassCode(Format(Ostatnio))
    End Function

    Private Shared Function Demo10dni(Polaczenie As SqlConnection, StanProby As String) As Boolean
        ' Stores the prepared state in VStr7 of configuration 7 for program 903, the slot the
        ' 10-day check reads.
        Dim konfiguracja As New Konfiguracja_RALSAZA(Polaczenie, 7, 903) With {.VStr7 = StanProby}
        Assert.True(konfiguracja.WriteConfig())
        Dim demo As Boolean = True
        Dim uprawnienia As Integer = 0
        ' A fresh configuration object is passed, so the check reads the state just written to the
        ' database.
        Return Konfiguracja_RALSAZA.SprawdzWersjaDemo10dni(demo, False, uprawnienia, Polaczenie, "Test", New Konfiguracja_RALSAZA(Polaczenie, 7, 903), 7, Nothing)
    End Function

    <Fact>
    Public Sub Demo10dni_StanWKonfiguracji_KoniecCofnietaDataIPodmiotDemo()
        Dim dzien As Func(Of Date, String) = Function(d) Str2Date(d, Str2DateEnum.yyyymmdd)
        Using firma As SqlConnection = Polacz("GT_Firma"), demo As SqlConnection = Polacz("GT_Demo"), okna As New Okna
            ' An empty state starts the trial and stores an end ten days ahead with today as the
            ' last run.
            Assert.True(Demo10dni(firma, ""))
            Dim zapisany() As String = New Konfiguracja_RALSAZA(firma, 7, 903).VStr7.Split(Chr(253))
            Assert.Equal({dzien(Date.Today.AddDays(10)), dzien(Date.Today)}, zapisany.Select(Function(s) PassDeCode(s)))
            Assert.True(Demo10dni(firma, New Konfiguracja_RALSAZA(firma, 7, 903).VStr7))
            ' An end in the past fails; an end still ahead but with a last run after today also
            ' fails, and that case raises the date-change notice.
            Assert.False(Demo10dni(firma, Stan(Date.Today.AddDays(-1), Date.Today, dzien)))
            Assert.False(Demo10dni(firma, Stan(Date.Today.AddDays(5), Date.Today.AddDays(1), dzien)))
            ' On the GT_Demo company the expired state still passes, and the stored end stays at
            ' yesterday instead of being renewed.
            Assert.True(Demo10dni(demo, Stan(Date.Today.AddDays(-1), Date.Today, dzien)))
            Assert.StartsWith("Aktywowano próbną 10 dniową wersję testową programu Test", okna.Teksty(0))
            Assert.Equal(2, okna.Teksty.Where(Function(t) t.StartsWith("Uruchomiono wersję testową programu.")).Count())
            ' Across the five calls there are two started-trial notices and three windows that
            ' mention the ended test period.
            Assert.Equal(3, okna.Teksty.Where(Function(t) t.Contains("Minął 10 dniowy czas testowy")).Count())
            Assert.Single(okna.Teksty, Function(t) t.StartsWith("Wykryto zmianę daty systemowej na wcześniejszą."))
            Assert.Equal(dzien(Date.Today.AddDays(-1)), PassDeCode(New Konfiguracja_RALSAZA(demo, 7, 903).VStr7.Split(Chr(253))(0)))
        End Using
    End Sub

    ''' <summary>
    ''' The time-limited check keeps its state in VStr7 of configuration 6 for program 904, with the
    ''' end written in the Polish date format rather than yyyymmdd.
    ''' </summary>
    Private Shared Function DemoCzasowa(Polaczenie As SqlConnection, StanProby As String, ByRef Koniec As Date) As Boolean
        Dim konfiguracja As New Konfiguracja_RALSAZA(Polaczenie, 6, 904) With {.VStr7 = StanProby}
        Assert.True(konfiguracja.WriteConfig())
        Dim demo As Boolean = True
        Dim uprawnienia As Integer = 0
        ' Koniec is passed ByRef and receives the end date the check settled on.
        Return Konfiguracja_RALSAZA.SprawdzWersjaDemoCzasowa(904, demo, False, uprawnienia, Polaczenie, "Test", Koniec, 0, Nothing, "")
    End Function

    <Fact>
    Public Sub DemoCzasowa_StanWKonfiguracji_KoniecIPodmiotDemo()
        Dim polski As Func(Of Date, String) = Function(d) dt2str(d, Daty2StrEnum.Dt2StrPolska)
        Dim koniec As Date
        Using firma As SqlConnection = Polacz("GT_Firma"), demo As SqlConnection = Polacz("GT_Demo")
            ' Every window is answered by clicking its bt_OK button rather than by setting
            ' DialogResult.
            Using okna As New Okna(Sub(o) Okna.Kliknij(o, "bt_OK"))
                Assert.True(DemoCzasowa(firma, "", koniec))
                ' An empty state gives a period ending 15 days from today.
                Assert.Equal(Date.Today.AddDays(15), koniec)
                Assert.Equal(polski(Date.Today.AddDays(15)), PassDeCode(New Konfiguracja_RALSAZA(firma, 6, 904).VStr7.Split(Chr(253))(0)))
                Assert.True(DemoCzasowa(firma, New Konfiguracja_RALSAZA(firma, 6, 904).VStr7, koniec))
                Assert.Equal(Date.Today.AddDays(15), koniec)
                Assert.False(DemoCzasowa(firma, Stan(Date.Today.AddDays(-1), Date.Today, polski), koniec))
                ' An expired state fails and reports the stored end unchanged.
                Assert.Equal(Date.Today.AddDays(-1), koniec)
                Assert.True(DemoCzasowa(demo, Stan(Date.Today.AddDays(-1), Date.Today, polski), koniec))
                ' Mono's RichTextBox turns the Polish letters of the dialog's text into other characters.
                Assert.Contains("DEMO aktywna do dnia: " & polski(Date.Today.AddDays(15)), okna.Teksty(0))
                ' Skip(1).Take(2) selects the second and third window texts.
                Assert.All(okna.Teksty.Skip(1).Take(2), Sub(t) Assert.Contains("bez ogranicze", t))
                Assert.All(okna.Teksty.Skip(1).Take(2), Sub(t) Assert.Contains("do dnia: " & polski(Date.Today.AddDays(15)), t))
                Assert.Equal(2, okna.Teksty.Where(Function(t) t.Contains("czas testowy.")).Count())
            End Using
        End Using
    End Sub

End Class
