''' <summary>
''' Logs a GT user in: lists the users of the company database and checks the chosen user's
''' password against it.
''' </summary>
Public Class GT_Login

    ''' <summary>
    ''' After a login: whether the user is a manager.
    ''' </summary>
    Public Property GTSzef As Boolean = False
    ''' <summary>
    ''' The user id after a login, -1 after Cancel.
    ''' </summary>
    Public fmResult As Integer = -1
    Public GTUserId As Integer = 0
    Public GTNazwiskoImie As String = ""
    Public GTHaslo As String = ""
    Public GTMagazynId As Integer = 0
    Public GTKasaId As Integer = 0

    Private PSqlConn As SqlConnection = Nothing
    Private ReadOnly PListaId As New List(Of Integer)

    ''' <summary>
    ''' Reads the GT users, only the managers when TylkoSzefowie is set, choosing WybranyUzytkownik
    ''' and filling in Haslo when they are given. False when the users cannot be read.
    ''' </summary>
    Public Function Init(SqlConn As SqlConnection, RegProjXML As String, TylkoSzefowie As Boolean, WybranyUzytkownik As Integer, Haslo As String) As Boolean
        Dim uzytkownicy As New DataTable
        PSqlConn = SqlConn
        Me.Text = "Logowanie użytkownika GT - " & RegProjXML
        If Not sql_Select(SqlConn, True, uzytkownicy, "SELECT uz_Id, uz_Nazwisko, uz_Imie FROM dbo.pd_Uzytkownik" & If(TylkoSzefowie, " WHERE uz_Szef = 1", "") & " ORDER BY uz_Nazwisko, uz_Imie",
                          "Błąd odczytu użytkowników GT", Nothing, 1500) Then Return False
        For Each wiersz As DataRow In uzytkownicy.Rows
            PListaId.Add(CInt(wiersz("uz_Id")))
            cb_Uzytkownik.Items.Add(wiersz("uz_Nazwisko").ToString & " " & wiersz("uz_Imie").ToString)
        Next
        cb_Uzytkownik.SelectedIndex = Math.Max(PListaId.IndexOf(WybranyUzytkownik), If(PListaId.Count > 0, 0, -1))
        tb_Haslo.Text = Haslo
        Return True
    End Function

    Private Sub bt_OK_Click(sender As Object, e As EventArgs) Handles bt_OK.Click
        Dim uzytkownik As New DataTable
        If cb_Uzytkownik.SelectedIndex < 0 Then
            blad("Wybierz użytkownika GT", Nothing, Nothing, Me)
            Exit Sub
        End If
        Dim parametry() As SqlParameter = {New SqlParameter("@id", SqlDbType.Int) With {.Value = PListaId(cb_Uzytkownik.SelectedIndex)},
                                           New SqlParameter("@haslo", SqlDbType.VarChar) With {.Value = tb_Haslo.Text}}
        If Not sql_Select(PSqlConn, True, uzytkownik, "SELECT uz_Id, uz_Nazwisko, uz_Imie, uz_Szef, uz_MagazynId, uz_KasaId FROM dbo.pd_Uzytkownik WHERE uz_Id = @id AND uz_Haslo = @haslo",
                          "Błąd sprawdzania hasła użytkownika GT", Nothing, 1500, parametry) Then Exit Sub
        If uzytkownik.Rows.Count = 0 Then
            blad("Błędne hasło użytkownika GT", Nothing, Nothing, Me)
            tb_Haslo.Clear()
            Exit Sub
        End If
        Dim wiersz As DataRow = uzytkownik.Rows(0)
        GTUserId = CInt(wiersz("uz_Id"))
        GTNazwiskoImie = wiersz("uz_Nazwisko").ToString & " " & wiersz("uz_Imie").ToString
        GTHaslo = tb_Haslo.Text
        GTSzef = Not IsDBNull(wiersz("uz_Szef")) AndAlso CBool(wiersz("uz_Szef"))
        GTMagazynId = If(IsDBNull(wiersz("uz_MagazynId")), 0, CInt(wiersz("uz_MagazynId")))
        GTKasaId = If(IsDBNull(wiersz("uz_KasaId")), 0, CInt(wiersz("uz_KasaId")))
        fmResult = GTUserId
        Me.Close()
    End Sub

    Private Sub bt_Anuluj_Click(sender As Object, e As EventArgs) Handles bt_Anuluj.Click
        fmResult = -1
        Me.Close()
    End Sub

End Class
