''' <summary>
''' What the tests share: the SQL Server stand-in that tests/run.sh starts, its databases and the
''' saved database choice of fm_konfiguracja_bazy.
''' </summary>
Public Module Srodowisko

    Public ReadOnly Serwer As String = If(Environment.GetEnvironmentVariable("NALEZNOSCI_SERWER"), "127.0.0.1,14331")
    Public Const SerwerLogin As String = "sa"
    Public Const SerwerHaslo As String = "GtDemo#2026"
    Public Const FirmaDemo As String = "Firma Demonstracyjna Sp. z o.o."
    Public ReadOnly PlikKonfiguracji As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "GET IT", Form1.Reg_Proj_XML, "konfiguracja_bazy.xml")
    Public ReadOnly PlikSkryptow As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "naleznosci_mag.sql.trc")

    Public Function Polacz(Baza As String) As SqlConnection
        Dim polaczenie As New SqlConnection("Data Source=" & Serwer & ";Initial Catalog=" & Baza & ";User ID=" & SerwerLogin & ";Password=" & SerwerHaslo)
        polaczenie.Open()
        Return polaczenie
    End Function

    Public Function Wartosc(Polaczenie As SqlConnection, Zapytanie As String, Optional Transakcja As SqlTransaction = Nothing) As Object
        Using polecenie As New SqlCommand(Zapytanie, Polaczenie, Transakcja)
            Return polecenie.ExecuteScalar()
        End Using
    End Function

    ''' <summary>The choice that fm_konfiguracja_bazy saves after OK, for the given database.</summary>
    Public Sub ZapiszWybor(Baza As String)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(PlikKonfiguracji))
        IO.File.WriteAllText(PlikKonfiguracji, "<konfiguracja><serwer>" & Serwer & "</serwer><winauth>0</winauth><login>" & SerwerLogin & "</login><haslo>" &
                             PassCode(SerwerHaslo) & "</haslo><baza>" & Baza & "</baza></konfiguracja>")
    End Sub

    ''' <summary>Chooses the user in GT_Login, types the password and presses OK.</summary>
    Public Sub Zaloguj(Okno As Form, Uzytkownik As String, Haslo As String)
        Okna.Kontrolki(Okno).OfType(Of ComboBox).First().SelectedItem = Uzytkownik
        Okna.Wpisz(Okno, "tb_Haslo", Haslo)
        Okna.Kliknij(Okno, "bt_OK")
    End Sub

    ''' <summary>Starts Form1 as the program does, with the demo database chosen before.</summary>
    Public Function Uruchom() As Form1
        ZapiszWybor("GT_Demo")
        Dim glowne As New Form1
        Using okna As New Okna(Sub(o) If TypeOf o Is GT_Login Then Zaloguj(o, "Szef Jan", "szef") Else Okna.Zamknij(o, DialogResult.OK))
            glowne.Show()
        End Using
        Return glowne
    End Function

End Module
