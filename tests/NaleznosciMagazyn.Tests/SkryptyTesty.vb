''' <summary>
''' Tests installing and removing the nm_NaleznosciMagazyn procedure through Form1.skrypt, and the
''' ScriptFileCodec that packs script files into .trc form. OknoGlowne gives a Form1 that is never
''' shown, wired to GT_Demo, with the Shared Form1.SQLSkryptyTabele loaded from the bundled packed
''' file. A test that replaces that shared table puts it back in Finally. Okna answers the
''' confirmation boxes with Yes or No and records each message, and the outcome is checked in
''' sysobjects.
''' </summary>
Public Class SkryptyTesty

    Private Const Procedura As String = "SELECT text FROM sysobjects WHERE name = 'nm_NaleznosciMagazyn' AND xtype = 'P'"

    ''' <summary>Form1 after the start: connected to the demo company, script file loaded.</summary>
    Private Function OknoGlowne(Optional WersjaGT As Integer = 170) As Form1
        ' The form is only constructed, never shown, so its connection fields are set by hand.
        Dim glowne As New Form1
        glowne.MyConn.SqlConn = Polacz("GT_Demo")
        glowne.MyConn.GTNazwaPodmiotu = FirmaDemo
        glowne.MyConn.GTWersja = WersjaGT
        ' Loads the packed scripts into the Shared table that the install reads, using program
        ' number 8 as the codec tests do.
        Assert.True(Form1.SQLSkryptyTabele.Init_Skrypty_SQL_Tabele(PlikSkryptow, 8, False, Nothing))
        Return glowne
    End Function

    <Fact>
    Public Sub Instalacja_PoPotwierdzeniuProceduraZSzyfrowaniem()
        Dim glowne As Form1 = OknoGlowne()
        Using okna As New Okna(Sub(o) Okna.Zamknij(o, DialogResult.Yes))
            Assert.True(glowne.skrypt(False))
            Assert.Equal({"Czy na pewno chcesz zainstalować skrypty profilowania" & vbCrLf & "dla podmiotu: " & FirmaDemo & " ?", "Zainstalowano procedury..."}, okna.Teksty)
        End Using
        ' The stored procedure text carries WITH ENCRYPTION before AS, in the form the script
        ' reader produces.
        Assert.Contains("WITH ENCRYPTION" & vbLf & "AS", CStr(Wartosc(glowne.MyConn.SqlConn, Procedura)))
        Using okna As New Okna(Sub(o) Okna.Zamknij(o, DialogResult.No))
            ' Answering No to the restore returns False and leaves the procedure installed.
            Assert.False(glowne.skrypt(True))
        End Using
        Assert.NotNull(Wartosc(glowne.MyConn.SqlConn, Procedura))
    End Sub

    <Fact>
    Public Sub Przywrocenie_UsuwaZainstalowanaProcedure()
        Dim glowne As Form1 = OknoGlowne()
        Using okna As New Okna(Sub(o) Okna.Zamknij(o, DialogResult.Yes))
            Assert.True(glowne.skrypt(False, False))
            Assert.True(glowne.skrypt(True))
            Assert.Equal("Odinstalowano procedury...", okna.Teksty.Last())
        End Using
        ' After the restore the procedure is dropped, so the lookup returns no row.
        Assert.Null(Wartosc(glowne.MyConn.SqlConn, Procedura))
    End Sub

    <Fact>
    Public Sub Instalacja_WersjaGTBezSkryptu()
        ' The bundled file has no script for version 165.
        Dim glowne As Form1 = OknoGlowne(165)
        Using okna As New Okna
            Assert.False(glowne.skrypt(False, False))
            Assert.Equal({"Baza: " & FirmaDemo & " - brak skryptu dla tej wersji GT" & vbCrLf}, okna.Teksty)
        End Using
    End Sub

    <Fact>
    Public Sub Instalacja_BlednePolecenieWycofujeCalySkrypt()
        Dim katalog As String = IO.Path.Combine(IO.Path.GetTempPath(), "skrypt_z_bledem")
        IO.Directory.CreateDirectory(katalog)
        Dim plik As String = IO.Path.Combine(katalog, "blad.sql")
        ' Removes a packed file left by an earlier run before packing again.
        IO.File.Delete(plik & ".trc")
        ' The declaration sections point position 1 at the INSTALUJ and PRZYWROC sections;
        ' INSTALUJ holds three batches split by GO, and the middle batch names a table that does
        ' not exist.
        IO.File.WriteAllText(plik, String.Join(vbCrLf, "**** BEGIN: DEKLARACJA_SKRYPTOW", "1,Test", "**** END: DEKLARACJA_SKRYPTOW",
            "**** BEGIN: DEKLARACJA_SKRYPTOW_POZYCJA", "1,166,175,INSTALUJ,PRZYWROC", "**** END: DEKLARACJA_SKRYPTOW_POZYCJA",
            "**** BEGIN: INSTALUJ", "CREATE PROCEDURE dbo.nm_Test @Withdraw int", "AS", "SELECT 1", "GO", "SELECT * FROM dbo.brak_tabeli", "GO", "CREATE VIEW dbo.v_Test AS SELECT 1", "**** END: INSTALUJ", ""))
        Assert.Equal(0, New ScriptFileCodec(plik, 8).Encrypt(plik, 8))
        Dim glowne As New Form1
        glowne.MyConn.SqlConn = Polacz("GT_Demo")
        glowne.MyConn.GTWersja = 170
        Dim programu As Skrypty_SQL = Form1.SQLSkryptyTabele
        Try
            Form1.SQLSkryptyTabele = New Skrypty_SQL(plik & ".trc", 8)
            ' The reader returns a section's batches, and the first comes back with LF line ends
            ' and WITH ENCRYPTION placed before AS.
            Assert.StartsWith("CREATE PROCEDURE dbo.nm_Test @Withdraw int" & vbLf & "WITH ENCRYPTION" & vbLf & "AS", Form1.SQLSkryptyTabele.ReadSqlScript("INSTALUJ", True)(0))
            Using okna As New Okna
                ' The failing batch stops the run with a single error message that names the
                ' missing table.
                Assert.False(glowne.skrypt(False, False))
                Assert.StartsWith("Błąd wykonania skryptów SQL", okna.Teksty.Single())
                Assert.Contains("brak_tabeli", okna.Teksty.Single())
            End Using
        Finally
            Form1.SQLSkryptyTabele = programu
        End Try
        ' nm_Test from the first batch is gone as well, so the whole script was undone together.
        Assert.Null(Wartosc(glowne.MyConn.SqlConn, "SELECT name FROM sysobjects WHERE name = 'nm_Test'"))
    End Sub

    <Fact>
    Public Sub Kodek_PakujeIOdczytujeDlaNumeruProgramu()
        Dim katalog As String = IO.Path.Combine(IO.Path.GetTempPath(), "kodek_test")
        If IO.Directory.Exists(katalog) Then IO.Directory.Delete(katalog, True)
        IO.Directory.CreateDirectory(katalog)
        Dim plik As String = IO.Path.Combine(katalog, "dane.sql")
        ' Two thousand repeated lines give content for which the packed file reports
        ' FileCompressed.
        Dim tresc As String = String.Concat(Enumerable.Repeat("SELECT 1" & vbCrLf, 2000))
        IO.File.WriteAllText(plik, tresc)
        Assert.Equal(0, New ScriptFileCodec().Encrypt(plik, 8))

        Dim spakowany As New ScriptFileCodec(plik & ".trc", 8)
        Assert.True(spakowany.FileCompressed)
        Assert.Equal(8, spakowany.FileProgramNumer)
        Dim napis As String = Nothing
        Assert.Equal(0, spakowany.DeszyfrujToString(napis))
        Assert.Equal(tresc, napis)
        ' Opening the file with FileShare.None shows that decoding released the .trc file.
        IO.File.Open(plik & ".trc", IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None).Close()
        Dim bajty() As Byte = Nothing
        Assert.Equal(0, spakowany.DeszyfrujToByte(bajty))
        Assert.Equal(IO.File.ReadAllBytes(plik), bajty)
        IO.File.Open(plik & ".trc", IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None).Close()
        ' Decrypt returns -6 while the plain file exists; Decrypt(True) overwrites it.
        Assert.Equal(-6, spakowany.Decrypt())
        IO.File.WriteAllText(plik, "stary")
        Assert.Equal(0, spakowany.Decrypt(True))
        Assert.Equal(tresc, IO.File.ReadAllText(plik))

        ' Expected codes: -1 for a missing file, -2 when a call gets the wrong kind of file, -3
        ' with no program number, and -5 for a program number other than the packed one.
        Assert.Equal(-1, New ScriptFileCodec(IO.Path.Combine(katalog, "brak.trc"), 8).BladNr)
        Assert.Equal(-2, New ScriptFileCodec(plik & ".trc", 8).Encrypt())
        Assert.Equal(-2, New ScriptFileCodec(plik, 8).Decrypt())
        Assert.Equal(-2, New ScriptFileCodec(plik, 8).DeszyfrujToString(napis))
        Assert.Equal(-3, New ScriptFileCodec(plik).Encrypt())
        Assert.Equal(-3, New ScriptFileCodec(plik & ".trc").Decrypt(True))
        Assert.Equal(-5, New ScriptFileCodec(plik & ".trc", 9).DeszyfrujToByte(bajty))
        Assert.Equal(-5, New ScriptFileCodec(plik & ".trc", 9).Decrypt(True))
    End Sub

    <Fact>
    Public Sub Kodek_DolaczonyPlikSkryptowToSpakowaneZrodlo()
        Dim bajty() As Byte = Nothing
        ' The bundled .trc decodes byte for byte to the plain naleznosci_mag.sql copied beside the
        ' tests.
        Assert.Equal(0, New ScriptFileCodec(PlikSkryptow, Form1.ProgramNumer).DeszyfrujToByte(bajty))
        Assert.Equal(IO.File.ReadAllBytes(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "naleznosci_mag.sql")), bajty)
    End Sub

End Class
