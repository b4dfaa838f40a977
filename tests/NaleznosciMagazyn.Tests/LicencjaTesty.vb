''' <summary>
''' Tests RALSAZALicense.ReadLicenseDB and the RALSAZADemoInfo licence dialog with Form1's program
''' number. With no licence present, reading succeeds on both databases, and only the GT_Demo
''' company matches Form1.AllowedTaxId. A malformed licence is rejected with one message per source,
''' whether it comes as license.lic beside the running executable or hex-encoded in VStrL8 of
''' configuration 6. The dialog test drives every button through an Okna handler that tells windows
''' apart by their controls, and checks that the failed attempts leave no licence data stored.
''' </summary>
Public Class LicencjaTesty

    <Fact>
    Public Sub Licencja_BezPliku_DzialaTylkoPodmiotDemo()
        Using demo As SqlConnection = Polacz("GT_Demo"), firma As SqlConnection = Polacz("GT_Firma"), okna As New Okna
            Assert.True(New RALSAZALicense(Form1.ProgramNumer, Form1.MinWersjaUprawenien).ReadLicenseDB(demo, False, "", False))
            Assert.True(SprawdzNip(demo, Form1.AllowedTaxId, False, Nothing))
            Assert.True(New RALSAZALicense(Form1.ProgramNumer, Form1.MinWersjaUprawenien).ReadLicenseDB(firma, False, "", False))
            Assert.False(SprawdzNip(firma, Form1.AllowedTaxId, False, Nothing))
            Assert.Empty(okna.Teksty)
        End Using
    End Sub

    <Fact>
    Public Sub Licencja_BlednyPlikLubDaneWKonfiguracji_Odrzucone()
        ' Environment.GetCommandLineArgs()(0) is the running executable, so the file lands in that
        ' executable's directory.
        Dim lic As String = IO.Path.Combine(IO.Path.GetDirectoryName(IO.Path.GetFullPath(Environment.GetCommandLineArgs()(0))), "license.lic")
        Dim linie() As String = {"TRGTv2000823030", "to nie jest", "plik licencji", "tego programu", "ani żadnego innego", "00000000SERWIS", "0001HASLO"}
        Using demo As SqlConnection = Polacz("GT_Demo"), okna As New Okna
            Try
                IO.File.WriteAllLines(lic, linie)
                Assert.False(New RALSAZALicense(Form1.ProgramNumer, Form1.MinWersjaUprawenien).ReadLicenseDB(demo, False, "", False))
            Finally
                ' The file is deleted in Finally so that a failed assertion does not leave it
                ' behind for later tests.
                IO.File.Delete(lic)
            End Try
            Dim konfiguracja As New Konfiguracja_RALSAZA(demo, 6, Form1.ProgramNumer)
            Try
                ' The same lines, joined with Chr(253) and passed through Str2Hex, together with
                ' VDate1 form the licence record kept in the configuration.
                konfiguracja.VStrL8 = Str2Hex(String.Join(Chr(253), linie), 2)
                konfiguracja.VDate1 = Date.Now
                Assert.True(konfiguracja.WriteConfig())
                Assert.False(New RALSAZALicense(Form1.ProgramNumer, Form1.MinWersjaUprawenien).ReadLicenseDB(demo, False, "", False))
            Finally
                ' Clears the record again so other licence tests start without stored data.
                konfiguracja.VStrL8 = ""
                konfiguracja.VDate1 = New Date(1800, 1, 1)
                konfiguracja.WriteConfig()
            End Try
            ' One rejection message comes from the file and one from the stored record.
            Assert.Equal(2, okna.Teksty.Count)
            Assert.All(okna.Teksty, Sub(t) Assert.Equal("Błędny plik licencji: nie od tego programu lub nie dla tej firmy", t))
        End Using
    End Sub

    ''' <summary>
    ''' The licence dialog as the licence code opens it: each button that fails leaves it open,
    ''' then OK closes it.
    ''' </summary>
    <Fact>
    Public Sub OknoLicencji_PrzyciskiOdrzucajaBledneDane_OKZamyka()
        Dim zlyPlik As String = IO.Path.Combine(IO.Path.GetTempPath(), "zla_licencja.lic")
        IO.File.WriteAllLines(zlyPlik, {"to", "nie", "jest", "licencja", "programu"})
        ' Each text-input prompt takes the next code in the queue, so two such prompts are
        ' expected.
        Dim kody As New Queue(Of String)({"123456", "4142434445464748494A7F"})
        Using demo As SqlConnection = Polacz("GT_Demo"), okna As New Okna
            okna.Obsluz = Sub(o)
                              If TypeOf o Is RALSAZADemoInfo Then
                                  For Each przycisk As String In {"bt_SerialNet", "bt_PrzedluzenieDEMO", "bt_SerialFile", "bt_OK"}
                                      Okna.Kliknij(o, przycisk)
                                  Next
                              ElseIf Okna.Kontrolki(o).Any(Function(k) k.GetType().Name = "DirComboBox") Then
                                  ' The exact-type check skips the DirComboBox subclass and finds
                                  ' the editable path box.
                                  Okna.Kontrolki(o).OfType(Of ComboBox).First(Function(k) k.GetType() Is GetType(ComboBox) AndAlso k.DropDownStyle = ComboBoxStyle.DropDown).Text = zlyPlik
                                  Okna.Kliknij(o, "Open")
                              ElseIf Okna.Kontrolki(o).OfType(Of TextBox).Any() Then
                                  Okna.Kontrolki(o).OfType(Of TextBox).First().Text = kody.Dequeue()
                                  Okna.Kliknij(o, "OK")
                              Else
                                  Okna.Zamknij(o, DialogResult.OK)
                              End If
                          End Sub
            Assert.Equal(0, RALSAZADemoInfo.DemoInfoMsgBox(demo, Form1.ProgramNumer, "<c><b>Wybierz jak chcesz wczytać licencję</b></c><r>Serwis", True, True, False, True))
            Assert.Contains("Serwis", okna.Teksty(0))
            ' Okna.Tekst includes button captions, so dropping texts that contain Cancel leaves
            ' only the message boxes.
            Dim komunikaty As List(Of String) = okna.Teksty.Skip(1).Where(Function(t) Not t.Contains("Cancel")).ToList()
            Assert.StartsWith("Bład odczytu danych z serwera WWW", komunikaty(0))
            Assert.Equal({"Błąd pobrania licencji do programu", "Nie udało się przedłużyć wersji DEMO", "Błąd wczytania licencji"}, komunikaty.Skip(1))
            ' None of the failed attempts stored any licence data.
            Assert.Equal("", New Konfiguracja_RALSAZA(demo, 6, Form1.ProgramNumer).VStrL8)
        End Using
    End Sub

End Class
