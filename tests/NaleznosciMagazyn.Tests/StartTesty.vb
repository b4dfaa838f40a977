''' <summary>
''' Tests the program's start-up path. Form1 is started through Uruchom with a saved database choice
''' and a login, and the Koniec button is checked. The fm_konfiguracja_bazy database picker is
''' tested on a first run and with its saved choice, and also with a wrong server password. GT_Login
''' is tested with a wrong and then a right password. Each modal window is answered by an Okna
''' handler that types into named controls and clicks named buttons, and the picker tests delete the
''' saved choice first so that Init finds none.
''' </summary>
Public Class StartTesty

    <Fact>
    Public Sub Start_ZapisanaBaza_SzefWchodziDoOknaGlownego()
        Dim glowne As Form1 = Uruchom()
        ' InitOK, the title and SqlBaza show that Form1 used the saved GT_Demo choice, and
        ' start-up also loaded the script tables.
        Assert.True(glowne.MyConn.InitOK)
        Assert.Equal("Należność Magazyn GT - " & FirmaDemo, glowne.Text)
        Assert.Equal("GT_Demo", glowne.MyConn.SqlBaza)
        Assert.True(Form1.SQLSkryptyTabele.tbl_initialized)
        glowne.Close()
    End Sub

    <Fact>
    Public Sub Koniec_ZamykaProgram()
        Dim glowne As Form1 = Uruchom()
        ' The button is found by name or by caption, and clicking it disposes the form.
        Okna.Kliknij(glowne, "Koniec")
        Assert.True(glowne.IsDisposed)
    End Sub

    <Fact>
    Public Sub KonfiguracjaBazy_PierwszyStartZapisujeWybor_NastepnyGoUzywa()
        IO.File.Delete(PlikKonfiguracji)
        Dim pierwszy As New fm_konfiguracja_bazy
        Assert.True(pierwszy.Init(Nothing, fm_konfiguracja_bazy.RodzajUzyciaEnum.Execute, Form1.Reg_Proj, Form1.Reg_Proj_XML, fm_konfiguracja_bazy.RodzajBazLoginEnum.BazyGT, "", "", "", False, fm_konfiguracja_bazy.ZapiszWybranaBazeEnum.ZapiszWybranaBaze))
        ' With no saved file, Init leaves the chosen database empty, so the dialog has to be
        ' shown.
        Assert.Equal("", pierwszy.SQLWybranaBaza)
        Dim lista As New List(Of String)
        Using okna As New Okna(Sub(o)
                                   Okna.Wpisz(o, "tb_Serwer", Serwer)
                                   Okna.Wpisz(o, "tb_Login", SerwerLogin)
                                   Okna.Wpisz(o, "tb_Haslo", SerwerHaslo)
                                   Okna.Kliknij(o, "bt_Polacz")
                                   Dim bazy As ListBox = Okna.Kontrolki(o).OfType(Of ListBox).First()
                                   lista = bazy.Items.Cast(Of String).ToList()
                                   ' List entries pair the database name with the company name, so
                                   ' the selection uses the same form.
                                   bazy.SelectedItem = "GT_Demo - " & FirmaDemo
                                   Okna.Kliknij(o, "bt_OK")
                               End Sub)
            pierwszy.ShowDialog()
        End Using
        Assert.Equal({"GT_Demo - " & FirmaDemo, "GT_Firma - Hurtownia Przykładowa S.A."}, lista)
        Assert.True(pierwszy.fmResult)
        Assert.Equal(170, pierwszy.SQLWersjaBazy)
        Assert.Equal(FirmaDemo, pierwszy.SQLWybranyPodmiot)

        Dim nastepny As New fm_konfiguracja_bazy
        Using okna As New Okna
            ' With the saved file, Init applies the choice by itself; DoEvents lets the Okna timer
            ' tick, so any window that opened would be recorded.
            nastepny.Init(Nothing, fm_konfiguracja_bazy.RodzajUzyciaEnum.Execute, Form1.Reg_Proj, Form1.Reg_Proj_XML, fm_konfiguracja_bazy.RodzajBazLoginEnum.BazyGT, "", "", "", False, fm_konfiguracja_bazy.ZapiszWybranaBazeEnum.ZapiszWybranaBaze)
            Application.DoEvents()
            Assert.Empty(okna.Teksty)
        End Using
        Assert.True(nastepny.fmResult)
        Assert.Equal("GT_Demo", nastepny.SQLWybranaBaza)
        ' The password, saved in coded form, comes back as plain text.
        Assert.Equal(SerwerHaslo, nastepny.SQLServerHaslo)
    End Sub

    <Fact>
    Public Sub KonfiguracjaBazy_BledneHasloSerwera_OknoZostajeBezWyniku()
        IO.File.Delete(PlikKonfiguracji)
        Dim okno As New fm_konfiguracja_bazy
        okno.Init(Nothing, fm_konfiguracja_bazy.RodzajUzyciaEnum.Execute, Form1.Reg_Proj, Form1.Reg_Proj_XML, fm_konfiguracja_bazy.RodzajBazLoginEnum.BazyGT, Serwer, SerwerLogin, "zle", False, fm_konfiguracja_bazy.ZapiszWybranaBazeEnum.ZapiszWybranaBaze)
        Dim bazyPoBledzie As Integer = -1
        Using okna As New Okna
            okna.Obsluz = Sub(o)
                              ' Message boxes such as the login error are closed, and only the
                              ' picker itself is driven.
                              If TypeOf o IsNot fm_konfiguracja_bazy Then Okna.Zamknij(o, DialogResult.OK) : Return
                              Okna.Kliknij(o, "bt_Polacz")
                              bazyPoBledzie = Okna.Kontrolki(o).OfType(Of ListBox).First().Items.Count
                              Okna.Kliknij(o, "bt_Anuluj")
                          End Sub
            okno.ShowDialog()
            Assert.Contains(okna.Teksty, Function(t) t.Contains("Login failed for user 'sa'"))
        End Using
        ' The failed connection left the database list empty, and cancelling saved no file.
        Assert.Equal(0, bazyPoBledzie)
        Assert.False(okno.fmResult)
        Assert.False(IO.File.Exists(PlikKonfiguracji))
    End Sub

    <Fact>
    Public Sub Logowanie_BledneHasloZostaje_RolaSzefaZBazy()
        Using polaczenie As SqlConnection = Polacz("GT_Demo")
            Dim logowanie As New GT_Login
            Assert.True(logowanie.Init(polaczenie, Form1.Reg_Proj_XML, False, -1, ""))
            Dim otwartePoBledzie As Boolean = False
            Using okna As New Okna
                okna.Obsluz = Sub(o)
                                  If TypeOf o IsNot GT_Login Then Okna.Zamknij(o, DialogResult.OK) : Return
                                  Zaloguj(o, "Kowalska Anna", "zle")
                                  ' Records whether the wrong password left the login window open.
                                  otwartePoBledzie = o.Visible
                                  Zaloguj(o, "Kowalska Anna", "anna")
                              End Sub
                logowanie.ShowDialog()
                Assert.Contains("Błędne hasło użytkownika GT", okna.Teksty)
            End Using
            Assert.True(otwartePoBledzie)
            ' After the right password, fmResult is 2 and GTSzef is False for this user.
            Assert.Equal(2, logowanie.fmResult)
            Assert.False(logowanie.GTSzef)

            Dim szef As New GT_Login
            szef.Init(polaczenie, Form1.Reg_Proj_XML, False, -1, "")
            Using okna As New Okna(Sub(o) Zaloguj(o, "Szef Jan", "szef"))
                szef.ShowDialog()
            End Using
            ' The other user has GTSzef set, and the name and GTMagazynId come back from the
            ' database.
            Assert.True(szef.GTSzef)
            Assert.Equal("Szef Jan", szef.GTNazwiskoImie)
            Assert.Equal(1, szef.GTMagazynId)
        End Using
    End Sub

End Class
