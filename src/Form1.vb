' Connects to a chosen SQL database and installs or restores SQL scripts that match the database's
' GT version. On load, a database configuration dialog supplies the server, credentials, database
' and entity into MyConn. The connection is then opened, and Init_Form runs these checks in order:
' login, license, tax id, version permission, and loading the script table from a file. Any failed
' step closes the connection and ends the process with End, so MyConn.InitOK becomes True only
' after all of them succeed. The install and restore buttons call skrypt, which relies on the open
' MyConn.SqlConn and on SQLSkryptyTabele already being loaded by Init_Form.
Imports System.Data.SqlClient
Imports Wspolne_RALSAZA.Wspolne_RALSAZA


Public Class Form1
    ''' <summary>
    ''' Init_Form compares WersjaUprawenien with this value and refuses to run when it is lower.
    ''' With the initial values shown, both are 2303 and the check passes.
    ''' </summary>
    Public Const Reg_Proj_Wersja_Int As Integer = 2303


    Public Shared WersjaUprawenien As Integer = 2303
    Public Shared MinWersjaUprawenien As Integer = 2303

    ''' <summary>
    ''' ProgramNumer is Shared, so it is initialised before any instance field even though it is
    ''' declared further down; LicInfo therefore receives 8.
    ''' </summary>
    Public LicInfo As New RALSAZALicense(ProgramNumer, MinWersjaUprawenien, Nothing, Nothing, -1)
    Public Const Reg_Proj As String = "Należność Magazyn GT"
    Public Const Reg_proj_wersje As String = "GT 1.66-1.75"
    Public Const Reg_Proj_XML As String = "NaleznosciMagazynGT"


    ''' <summary>
    ''' Holds both the connection settings copied from the configuration dialog and the open SqlConn
    ''' that every later method uses.
    ''' </summary>
    Public MyConn As New StructBazaSQL_NonCOM
    Public xml_konfig_dir As String = ""
    Public SQLSkryptFile As String = ""

    ''' <summary>
    ''' Stays unloaded until Init_Skrypty_SQL_Tabele runs in Init_Form, so skrypt must not be called
    ''' before then.
    ''' </summary>
    Public Shared SQLSkryptyTabele As New Skrypty_SQL(Nothing, -1, False, Nothing)
    Public Shared ProgramNumer As Byte = 8

    ''' <summary>
    ''' oryginalna True restores the original procedures and False installs them; pytajsie controls
    ''' both the confirmation question and the success message. Returns True only when the script
    ''' ran and its transaction was committed.
    ''' </summary>
    Public Function skrypt(ByVal oryginalna As Boolean, Optional ByVal pytajsie As Boolean = True) As Boolean
        skrypt = False
        Dim skryptFile As String
        Dim linie() As String

        If pytajsie Then
            If (MsgBox("Czy na pewno chcesz " + IIf(oryginalna, "odinstalować", "zainstalować") + " skrypty profilowania" + vbCrLf + "dla podmiotu: " + MyConn.GTNazwaPodmiotu + " ?", MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "Pytanie") = vbNo) Then Return False
        End If

        Dim wersja As Integer
        wersja = MyConn.GTWersja
        ' An empty result means no script is declared for this GT version, so the function reports
        ' it and returns False.
        skryptFile = SQLSkryptyTabele.znajdz_wersje_skryptu(oryginalna, wersja, 1)

        If String.IsNullOrEmpty(skryptFile) Then
            blad("Baza: " & MyConn.GTNazwaPodmiotu & " - brak skryptu dla tej wersji GT" & vbNewLine, Nothing, Nothing, Nothing)
            Exit Function
        Else
            'wykonanie instrukcji sql
            linie = SQLSkryptyTabele.ReadSqlScript(skryptFile, True)
            ' An empty array means the script is declared but has no statements; it is reported
            ' and nothing is executed.
            If linie.Length > 0 Then
                Dim Trans As SqlTransaction
                ' All statements run in one transaction, so a failure part-way rolls back the
                ' earlier ones instead of leaving a half-installed set.
                Trans = MyConn.SqlConn.BeginTransaction()
                skrypt = sql_Exec(MyConn.SqlConn, True, linie, "Błąd wykonania skryptów SQL", Trans, Nothing, 1500)
                If skrypt Then
                    Trans.Commit()
                Else
                    Trans.Rollback()
                End If
            Else
                blad("Brak skryptu, pomimo jego deklaracji dla wersji GT: " + wersja.ToString + vbNewLine + "Nazwa skryptu:" + skryptFile, Nothing, Nothing, Nothing)
            End If
        End If

        ' When called with pytajsie False, success is silent; only errors reported by blad are
        ' shown.
        If skrypt And pytajsie Then
            blad(IIf(oryginalna, "Odinstalowano procedury...", "Zainstalowano procedury..."), Nothing, Nothing, Nothing)
        End If

    End Function

    Public Shared AllowedTaxId As String = "111-11-11-111"
    Public Shared LicenseName As String = "Wersja DEMO"
    Public Shared demo As Boolean = False
    Public Shared Licencja_Numer As Integer = 0
    Public Shared SerwisInsert As Boolean = False
    Public Shared Login_Serwis As String = ""
    Public Shared demodata As Date
    Public Shared Data_Waznosci_Hasla As Date
    Public Shared Liczba_Stanowisk As Integer
    Public Shared Haslo_Serwis As String
    Public Shared Master_Haslo_Serwis As String

    ''' <summary>
    ''' Painting the form first with Activate, Refresh and DoEvents keeps it visible behind the
    ''' modal configuration dialogs that follow.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim fm_Konfig_Bazy As New fm_konfiguracja_bazy
        WersjeGT.Text = "Działa z wersjami: Insert GT 1.66-1.75"
        Me.Activate()
        Me.Refresh()
        Application.DoEvents()

        MyConn.InitOK = False
        xml_konfig_dir = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & "\GET IT\" & Reg_Proj_XML

        ' End terminates the whole process at once, so nothing after a failed Init runs.
        If Not fm_Konfig_Bazy.Init(Me, fm_konfiguracja_bazy.RodzajUzyciaEnum.Execute, Reg_Proj, Reg_Proj_XML, fm_konfiguracja_bazy.RodzajBazLoginEnum.BazyGT, "", "", "", False, fm_konfiguracja_bazy.ZapiszWybranaBazeEnum.ZapiszWybranaBaze) Then End


        ' Without com_dll, the dialog is shown only when no database was saved earlier. With
        ' com_dll, the user comes from configuration, and a positive GTUserId then skips the login
        ' in Init_Form.
        If Not fm_Konfig_Bazy.com_dll Then
            If String.IsNullOrEmpty(fm_Konfig_Bazy.SQLWybranaBaza) Then
                fm_Konfig_Bazy.ShowDialog(Me)
            End If
        Else
            MyConn.GTUserId = fm_Konfig_Bazy.com_GTUserID
            MyConn.GTUserNazwiskoImie = fm_Konfig_Bazy.com_GTUserNazwiskoImie
            MyConn.GTUserHaslo = fm_Konfig_Bazy.com_GTUserPasswd
        End If
        ' fmResult False means configuration was not completed, so the program stops before any
        ' connection is made.
        If Not fm_Konfig_Bazy.fmResult Then End

        'wybór podmiotu
        MyConn.GTNazwaPodmiotu = fm_Konfig_Bazy.SQLWybranyPodmiot
        MyConn.GTPodmiotIdx = fm_Konfig_Bazy.SQLIntWybranyPodmiot
        MyConn.SqlBaza = fm_Konfig_Bazy.SQLWybranaBaza
        MyConn.SqlLogin = fm_Konfig_Bazy.SQLServerLogin.Trim

        MyConn.SqlHaslo = fm_Konfig_Bazy.SQLServerHaslo
        MyConn.WinAuth = fm_Konfig_Bazy.SQLServerWinAuth
        MyConn.SqlSrv = fm_Konfig_Bazy.SQLServerNazwa.Trim
        MyConn.GTWersja = fm_Konfig_Bazy.SQLWersjaBazy
        ' The dialog is disposed only after every value has been copied into MyConn.
        fm_Konfig_Bazy.Dispose()
        ' połączenie z bazą
        If Not Wspolne_RALSAZA.Wspolne_RALSAZA.UstawSQL(MyConn, Reg_Proj, Me) Then
            zamknijSQL()
            End
        End If

        If Not Init_Form() Then
            zamknijSQL()
            End
        End If
        MyConn.InitOK = True
    End Sub

    ''' <summary>
    ''' Returns True, or ends the process on the first failed check; callers therefore only ever see
    ''' True.
    ''' </summary>
    Private Function Init_Form() As Object

        Init_Form = True
        ' A login is required only when configuration did not already supply a user id.
        If MyConn.GTUserId <= 0 Then
            Dim loginForm As New GT_Login
            loginForm.GTSzef = True
            If loginForm.Init(MyConn.SqlConn, Reg_Proj_XML, False, -1, "") Then
                loginForm.GTSzef = True
                loginForm.ShowDialog(Me)
                ' A negative fmResult means the login was abandoned, which closes the connection
                ' and ends the program.
                If loginForm.fmResult >= 0 Then
                    MyConn.GTUserNazwiskoImie = loginForm.GTNazwiskoImie
                    MyConn.GTUserId = loginForm.GTUserId
                    MyConn.GTUserHaslo = loginForm.GTHaslo
                    MyConn.GTMagazynId = loginForm.GTMagazynId
                    MyConn.GTKasaId = loginForm.GTKasaId
                Else
                    zamknijSQL()
                    End
                End If
            Else
                zamknijSQL()
                End
            End If
            ' GTSzef is set before the dialog and read back afterwards; the program continues only
            ' if it is still True after login.
            If Not loginForm.GTSzef Then
                blad("Program może być tylko uruchamiany przez Szefa", Nothing, Nothing, Nothing)
                zamknijSQL()
                End
            End If

        End If

        ' The license is read from the connected database.
        If Not LicInfo.ReadLicenseDB(MyConn.SqlConn, False, "", False) Then
            zamknijSQL()
            Application.DoEvents()
            End
        End If


        ' Dashes and spaces are stripped, so "111-11-11-111" becomes "1111111111". Demo mode with
        ' that id only shows a notice, while demo mode with any other id ends.
        If demo And (AllowedTaxId.Replace("-", "").Replace(" ", "") <> "1111111111") Then
            blad("Wersja DEMO działa tylko z podmiotem testowym o NIP 111-11-11-111", Nothing, Nothing, Nothing)
            End
        ElseIf demo And (AllowedTaxId.Replace("-", "").Replace(" ", "") = "1111111111") Then
            blad("Program Należności Magazyn działa w wersji DEMONSTRACYJNEJ" + vbNewLine + "Wersja demonstracyjna działa tylko z podmiotem o NIP 111-11-11-111", Nothing, Nothing, Nothing)
        End If

        ' The tax id is checked against the database in both demo and licensed modes.
        If Not SprawdzNip(MyConn.SqlConn, AllowedTaxId, False, Nothing) Then
            blad("Wersja licencjonowana jest dla innego podmiotu: " + AllowedTaxId + vbNewLine + "Wersja DEMO działa tylko z podmiotem testowym o NIP 111-11-11-111", Nothing, Nothing, Nothing)
            zamknijSQL()
            End
        End If

        Me.Text = Reg_Proj + " - " + MyConn.GTNazwaPodmiotu

        If WersjaUprawenien < Reg_Proj_Wersja_Int Then
            blad("Brak uprawnień do najnowszej wersji. Należy wykupić aktualizację programu.", Nothing, Nothing, Nothing)
            zamknijSQL()
            End
        End If

        ' If resolving the program path throws, the current directory is used instead, and
        ' Init_Skrypty_SQL_Tabele then decides whether the program continues.
        Try
            ' The script file is looked for beside the program's own file. For example,
            ' C:\Prog.1\App.exe gives C:\Prog.1\naleznosci_mag.sql.trc.
            SQLSkryptFile = IO.Path.GetDirectoryName(IO.Path.GetFullPath(System.Environment.GetCommandLineArgs(0).Replace("""", ""))) + "\naleznosci_mag.sql.trc"
            If Not IO.File.Exists(SQLSkryptFile) Then
                blad("Brak pliku ze skryptami SQL: " & SQLSkryptFile, Nothing, Nothing, Nothing)
                End
            End If
        Catch ex As Exception
            SQLSkryptFile = IO.Directory.GetCurrentDirectory + "\naleznosci_mag.sql.trc"
        End Try
        If Not SQLSkryptyTabele.Init_Skrypty_SQL_Tabele(SQLSkryptFile, ProgramNumer, False, Nothing) Then
            blad("Błąd ładowania skryptów SQL", Nothing, Nothing, Nothing)
            End
        End If

    End Function

    ''' <summary>
    ''' Each step has its own Try, so a failure to close the connection still lets the pools be
    ''' cleared before the process ends.
    ''' </summary>
    Private Sub zamknijSQL()
        Try
            MyConn.SqlConn.Close()
        Catch ex As Exception

        End Try
        Try
            ' Clearing the pools closes pooled physical connections, which a plain Close would
            ' leave open.
            SqlConnection.ClearAllPools()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ButtonInstall_Click(sender As Object, e As EventArgs) Handles ButtonInstall.Click
        ' Install passes False and, like restore, asks for confirmation first.
        skrypt(False)
    End Sub

    Private Sub ButtonRestore_Click(sender As Object, e As EventArgs) Handles ButtonRestore.Click
        skrypt(True)
    End Sub

    Private Sub Koniec_Click(sender As Object, e As EventArgs) Handles Koniec.Click
        Me.Close()
    End Sub


End Class
