''' <summary>
''' Chooses the SQL Server, its login and the GT company database, and keeps the choice in an XML
''' file under CommonApplicationData\GET IT\&lt;program&gt; for the next start.
''' </summary>
Public Class fm_konfiguracja_bazy

    Public Enum RodzajUzyciaEnum
        Execute
    End Enum

    Public Enum RodzajBazLoginEnum
        BazyGT
    End Enum

    Public Enum ZapiszWybranaBazeEnum
        ZapiszWybranaBaze
    End Enum

    ''' <summary>
    ''' True once a company database has been read, either by Init from the saved file or by OK;
    ''' Cancel sets it back to False.
    ''' </summary>
    Public fmResult As Boolean = False
    ''' <summary>
    ''' This field and the ones down to SQLWersjaBazy are set only by CzytajPodmiot, after the
    ''' company row was read, so they always describe one database that was reached.
    ''' </summary>
    Public SQLServerNazwa As String = ""
    Public SQLServerWinAuth As Boolean = False
    Public SQLServerLogin As String = ""
    Public SQLServerHaslo As String = ""
    Public SQLWybranaBaza As String = ""
    Public SQLWybranyPodmiot As String = ""
    Public SQLIntWybranyPodmiot As Integer = 0
    Public SQLWersjaBazy As Integer = 0
    ' No COM caller hands in a GT user here, so com_dll stays False.
    Public com_dll As Boolean = False
    Public com_GTUserID As Integer = 0
    Public com_GTUserNazwiskoImie As String = ""
    Public com_GTUserPasswd As String = ""

    ''' <summary>
    ''' Passed to UstawSQL as the application name of every connection this dialog opens.
    ''' </summary>
    Private PRegProj As String = ""
    Private PPlikKonfiguracji As String = ""
    Private PZapiszBaze As Boolean = False
    ''' <summary>
    ''' Runs in step with lb_Bazy: item i of the list box shows database PListaBaz(i), so both are
    ''' cleared and filled together and the list box index picks the name.
    ''' </summary>
    Private ReadOnly PListaBaz As New List(Of String)

    ''' <summary>
    ''' Loads the saved choice. With a saved database whose company can be read again, fmResult is
    ''' True and SQLWybranaBaza names it; otherwise SQLWybranaBaza stays empty and the dialog,
    ''' filled with the saved or the given server and login, is to be shown.
    ''' </summary>
    Public Function Init(Wlasciciel As Form, RodzajUzycia As RodzajUzyciaEnum, RegProj As String, RegProjXML As String, RodzajBaz As RodzajBazLoginEnum,
                         DomyslnySerwer As String, DomyslnyLogin As String, DomyslneHaslo As String, DomyslnieWinAuth As Boolean, ZapiszBaze As ZapiszWybranaBazeEnum) As Boolean
        Dim zapisanaBaza As String = ""
        PRegProj = RegProj
        ' Only the enum's single member exists, so this is True unless a caller passes some other
        ' integer value.
        PZapiszBaze = (ZapiszBaze = ZapiszWybranaBazeEnum.ZapiszWybranaBaze)
        PPlikKonfiguracji = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "GET IT", RegProjXML, "konfiguracja_bazy.xml")
        Me.Text = "Konfiguracja bazy danych - " & RegProj
        ' The defaults go in first, so a saved file overrides them; if reading the file fails
        ' partway, the values read before the failure stay.
        tb_Serwer.Text = DomyslnySerwer
        tb_Login.Text = DomyslnyLogin
        tb_Haslo.Text = DomyslneHaslo
        cb_WinAuth.Checked = DomyslnieWinAuth
        If IO.File.Exists(PPlikKonfiguracji) Then
            Try
                Dim dokument As New Xml.XmlDocument
                dokument.Load(PPlikKonfiguracji)
                Dim korzen As Xml.XmlElement = dokument.DocumentElement
                ' The XmlElement indexer gives Nothing for a missing element, so a file without
                ' one of these elements throws here and ends in the Catch below with zapisanaBaza
                ' still empty.
                tb_Serwer.Text = korzen("serwer").InnerText
                cb_WinAuth.Checked = (korzen("winauth").InnerText = "1")
                tb_Login.Text = korzen("login").InnerText
                ' The password is kept encoded with PassCode by Zapisz; PassDeCode turns it back
                ' into the text typed.
                tb_Haslo.Text = PassDeCode(korzen("haslo").InnerText)
                zapisanaBaza = korzen("baza").InnerText
            Catch ex As Exception
                blad("Błąd odczytu zapisanej konfiguracji bazy danych", ex, Nothing, Wlasciciel)
            End Try
        End If
        ' CzytajPodmiot connects with the fields just filled from the file and shows its own
        ' error; Init still returns True, so callers read fmResult and SQLWybranaBaza to learn
        ' whether the dialog must be shown.
        If zapisanaBaza.Length > 0 Then fmResult = CzytajPodmiot(zapisanaBaza)
        Return True
    End Function

    ''' <summary>
    ''' Connection settings from the dialog's current fields: server and login are trimmed, the
    ''' password is used as typed. SqlConn stays Nothing until UstawSQL opens it.
    ''' </summary>
    Private Function Polaczenie(Baza As String) As StructBazaSQL_NonCOM
        Dim wynik As New StructBazaSQL_NonCOM
        wynik.SqlSrv = tb_Serwer.Text.Trim
        wynik.WinAuth = cb_WinAuth.Checked
        wynik.SqlLogin = tb_Login.Text.Trim
        wynik.SqlHaslo = tb_Haslo.Text
        wynik.SqlBaza = Baza
        Return wynik
    End Function

    Private Function PolaUzupelnione() As Boolean
        If tb_Serwer.Text.Trim.Length = 0 Then
            blad("Podaj nazwę serwera SQL", Nothing, Nothing, Me)
            Return False
        End If
        ' A login is required only without Windows authentication; an empty password is accepted.
        If Not cb_WinAuth.Checked AndAlso tb_Login.Text.Trim.Length = 0 Then
            blad("Podaj login do serwera SQL", Nothing, Nothing, Me)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Reads the company's name, id and GT version from Baza; on success the connection fields and
    ''' SQLWybranaBaza take the values in use.
    ''' </summary>
    Private Function CzytajPodmiot(Baza As String) As Boolean
        Dim bazaSQL As StructBazaSQL_NonCOM = Polaczenie(Baza)
        Dim tabela As New DataTable
        ' UstawSQL shows its own error, so nothing more is reported here.
        If Not UstawSQL(bazaSQL, PRegProj, Me) Then Return False
        Try
            ' With TOP 1 ordered by p_Id, the company with the lowest id is the one taken.
            If Not sql_Select(bazaSQL.SqlConn, True, tabela, "SELECT TOP 1 p_Id, pd_Nazwa, pd_WersjaGT FROM dbo.pd__Podmiot ORDER BY p_Id", "Błąd odczytu podmiotu z bazy: " & Baza, Nothing, 1500) Then Return False
            If tabela.Rows.Count = 0 Then
                blad("Brak podmiotu w bazie: " & Baza, Nothing, Nothing, Me)
                Return False
            End If
            SQLIntWybranyPodmiot = CInt(tabela.Rows(0)("p_Id"))
            SQLWybranyPodmiot = tabela.Rows(0)("pd_Nazwa").ToString
            SQLWersjaBazy = CInt(tabela.Rows(0)("pd_WersjaGT"))
            ' The public fields change only after every read succeeded, so a failed attempt leaves
            ' the previously chosen database untouched.
            SQLServerNazwa = bazaSQL.SqlSrv
            SQLServerWinAuth = bazaSQL.WinAuth
            SQLServerLogin = bazaSQL.SqlLogin
            SQLServerHaslo = bazaSQL.SqlHaslo
            SQLWybranaBaza = Baza
            Return True
        Finally
            ' Runs on every path after UstawSQL opened the connection, the early Return False
            ' paths included.
            bazaSQL.SqlConn.Close()
        End Try
    End Function

    Private Sub Zapisz()
        Dim dokument As New Xml.XmlDocument
        Dim korzen As Xml.XmlElement = dokument.AppendChild(dokument.CreateElement("konfiguracja"))
        ' Init finds the elements by name, so the order in which they are written does not matter.
        Dim dodaj = Sub(Nazwa As String, Wartosc As String) korzen.AppendChild(dokument.CreateElement(Nazwa)).InnerText = Wartosc
        dodaj("serwer", SQLServerNazwa)
        dodaj("winauth", If(SQLServerWinAuth, "1", "0"))
        dodaj("login", SQLServerLogin)
        dodaj("haslo", PassCode(SQLServerHaslo))
        dodaj("baza", SQLWybranaBaza)
        ' Creates the missing folders of the path and does nothing when they exist; Save then
        ' overwrites any earlier file.
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(PPlikKonfiguracji))
        dokument.Save(PPlikKonfiguracji)
    End Sub

    ''' <summary>
    ''' Lists the databases of the server that hold a GT company, with the company's name.
    ''' </summary>
    Private Sub bt_Polacz_Click(sender As Object, e As EventArgs) Handles bt_Polacz.Click
        ' With an empty database name the connection opens in the login's default database; each
        ' database is then reached through ChangeDatabase.
        Dim bazaSQL As StructBazaSQL_NonCOM = Polaczenie("")
        Dim bazy As New DataTable
        If Not PolaUzupelnione() OrElse Not UstawSQL(bazaSQL, PRegProj, Me) Then Exit Sub
        lb_Bazy.Items.Clear()
        PListaBaz.Clear()
        Try
            If sql_Select(bazaSQL.SqlConn, True, bazy, "SELECT name FROM master.dbo.sysdatabases ORDER BY name", "Błąd odczytu listy baz danych", Nothing, 1500) Then
                For Each wiersz As DataRow In bazy.Rows
                    Dim podmiot As New DataTable
                    bazaSQL.SqlConn.ChangeDatabase(wiersz("name").ToString)
                    ' No error text is given, so a database without pd__Podmiot, or with no
                    ' company row, is passed over silently instead of being listed.
                    If sql_Select(bazaSQL.SqlConn, True, podmiot, "SELECT TOP 1 pd_Nazwa FROM dbo.pd__Podmiot ORDER BY p_Id", Nothing, Nothing, 1500) AndAlso podmiot.Rows.Count > 0 Then
                        PListaBaz.Add(wiersz("name").ToString)
                        lb_Bazy.Items.Add(wiersz("name").ToString & " - " & podmiot.Rows(0)("pd_Nazwa").ToString)
                    End If
                Next
            End If
        Catch ex As Exception
            blad("Błąd odczytu listy baz danych", ex, Nothing, Me)
        Finally
            bazaSQL.SqlConn.Close()
        End Try
    End Sub

    Private Sub bt_OK_Click(sender As Object, e As EventArgs) Handles bt_OK.Click
        If lb_Bazy.SelectedIndex < 0 Then
            blad("Wybierz bazę danych podmiotu GT", Nothing, Nothing, Me)
            Exit Sub
        End If
        ' CzytajPodmiot connects again with the fields as they are now, so the server and login
        ' used are the current ones, not necessarily those used when the list was read.
        If Not PolaUzupelnione() OrElse Not CzytajPodmiot(PListaBaz(lb_Bazy.SelectedIndex)) Then Exit Sub
        ' A failed save is only reported: the dialog still closes with fmResult True, and the next
        ' start asks again.
        If PZapiszBaze Then
            Try
                Zapisz()
            Catch ex As Exception
                blad("Błąd zapisu konfiguracji bazy danych", ex, Nothing, Me)
            End Try
        End If
        fmResult = True
        Me.Close()
    End Sub

    Private Sub bt_Anuluj_Click(sender As Object, e As EventArgs) Handles bt_Anuluj.Click
        fmResult = False
        Me.Close()
    End Sub

End Class
