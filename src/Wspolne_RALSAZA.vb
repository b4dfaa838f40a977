Namespace Global.Wspolne_RALSAZA

    ''' <summary>
    ''' Procedures shared by the program's forms and classes: the SQL connection and its commands,
    ''' the company NIP check, message boxes, text encodings and date texts.
    ''' </summary>
    Public Module Wspolne_RALSAZA

        ''' <summary>
        ''' The connection to the company database and what the start of the program learns about
        ''' the company and the logged-in GT user.
        ''' </summary>
        Public Structure StructBazaSQL_NonCOM
            Dim SqlConn As SqlConnection
            Dim SqlSrv As String
            Dim SqlBaza As String
            Dim SqlLogin As String
            Dim SqlHaslo As String
            Dim WinAuth As Boolean
            Dim GTNazwaPodmiotu As String
            Dim GTPodmiotIdx As Integer
            Dim GTWersja As Integer
            Dim GTUserId As Integer
            Dim GTUserNazwiskoImie As String
            Dim GTUserHaslo As String
            Dim GTMagazynId As Integer
            Dim GTKasaId As Integer
            Dim InitOK As Boolean
        End Structure

        Public Enum Str2DateEnum
            ddmmyyyy
            yyyymmdd
            BrakWyboru
        End Enum

        Public Enum Daty2StrEnum
            Dt2StrPolska
        End Enum

        ''' <summary>
        ''' Opens Polaczenie.SqlConn on SqlSrv and SqlBaza, with SqlLogin and SqlHaslo or with
        ''' Windows authentication. A failure is shown and gives False.
        ''' </summary>
        Public Function UstawSQL(ByRef Polaczenie As StructBazaSQL_NonCOM, NazwaAplikacji As String, Optional Wlasciciel As IWin32Window = Nothing) As Boolean
            Dim budowa As New SqlConnectionStringBuilder
            budowa.DataSource = Polaczenie.SqlSrv
            budowa.InitialCatalog = Polaczenie.SqlBaza
            If Polaczenie.WinAuth Then
                budowa.IntegratedSecurity = True
            Else
                budowa.UserID = Polaczenie.SqlLogin
                budowa.Password = Polaczenie.SqlHaslo
            End If
            budowa.ApplicationName = NazwaAplikacji
            Try
                Polaczenie.SqlConn = New SqlConnection(budowa.ConnectionString)
                Polaczenie.SqlConn.Open()
                Return True
            Catch ex As Exception
                blad("Błąd połączenia z serwerem SQL: " & Polaczenie.SqlSrv, ex, Nothing, Wlasciciel)
                Return False
            End Try
        End Function

        Private Function NowePolecenie(Polaczenie As SqlConnection, OtworzPolaczenie As Boolean, Zapytanie As String, Transakcja As SqlTransaction, Parametry() As SqlParameter, Timeout As Integer) As SqlCommand
            If OtworzPolaczenie AndAlso Polaczenie.State <> ConnectionState.Open Then Polaczenie.Open()
            Dim polecenie As New SqlCommand(Zapytanie, Polaczenie, Transakcja)
            polecenie.CommandTimeout = Timeout
            If Parametry IsNot Nothing Then polecenie.Parameters.AddRange(Parametry)
            Return polecenie
        End Function

        ''' <summary>
        ''' Runs one statement or an array of them, in the caller's transaction, and stops at the
        ''' first failure. The failure is shown with TekstBledu when that is given. Empty statements, such as
        ''' the one after a script's last GO, are passed over.
        ''' </summary>
        Public Function sql_Exec(Polaczenie As SqlConnection, OtworzPolaczenie As Boolean, Polecenia As Object, TekstBledu As String, Optional Transakcja As SqlTransaction = Nothing,
                                 Optional Parametry() As SqlParameter = Nothing, Optional Timeout As Integer = 30) As Boolean
            Dim lista() As String = If(TypeOf Polecenia Is String(), Polecenia, New String() {Polecenia})
            Try
                For Each zapytanie As String In lista.Where(Function(z) z.Trim.Length > 0)
                    Using polecenie As SqlCommand = NowePolecenie(Polaczenie, OtworzPolaczenie, zapytanie, Transakcja, Parametry, Timeout)
                        Try
                            polecenie.ExecuteNonQuery()
                        Finally
                            polecenie.Parameters.Clear()
                        End Try
                    End Using
                Next
                Return True
            Catch ex As Exception
                If TekstBledu IsNot Nothing Then blad(TekstBledu, ex, Nothing, Nothing)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Fills Tabela with the result of Zapytanie. A failure gives False, shown only when
        ''' TekstBledu is given.
        ''' </summary>
        Public Function sql_Select(Polaczenie As SqlConnection, OtworzPolaczenie As Boolean, Tabela As DataTable, Zapytanie As String, TekstBledu As String,
                                   Optional Transakcja As SqlTransaction = Nothing, Optional Timeout As Integer = 30, Optional Parametry() As SqlParameter = Nothing) As Boolean
            Try
                Using polecenie As SqlCommand = NowePolecenie(Polaczenie, OtworzPolaczenie, Zapytanie, Transakcja, Parametry, Timeout)
                    Try
                        Using adapter As New SqlDataAdapter(polecenie)
                            adapter.Fill(Tabela)
                        End Using
                    Finally
                        polecenie.Parameters.Clear()
                    End Try
                End Using
                Return True
            Catch ex As Exception
                If TekstBledu IsNot Nothing Then blad(TekstBledu, ex, Nothing, Nothing)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Gives column Kolumna of the first row in Wartosc; False when the query fails or returns
        ''' no row.
        ''' </summary>
        Public Function sql_Select_Value(Polaczenie As SqlConnection, OtworzPolaczenie As Boolean, ByRef Wartosc As Object, Zapytanie As String, Kolumna As String,
                                         Optional Transakcja As SqlTransaction = Nothing, Optional Parametry() As SqlParameter = Nothing, Optional Timeout As Integer = 30) As Boolean
            Dim tabela As New DataTable
            If Not sql_Select(Polaczenie, OtworzPolaczenie, tabela, Zapytanie, Nothing, Transakcja, Timeout, Parametry) OrElse tabela.Rows.Count = 0 Then Return False
            Wartosc = tabela.Rows(0)(Kolumna)
            Return True
        End Function

        ''' <summary>
        ''' Reserves Ile new ids from the row of NazwaTabeli in ins_ident, whose ido_wartosc is the
        ''' next free id, and returns the first of them; 0 when the row is missing or a query fails.
        ''' </summary>
        Public Function tbl_insIdent_max_id(Polaczenie As SqlConnection, NazwaTabeli As String, Ile As Integer, Transakcja As SqlTransaction) As Integer
            Dim wartosc As Object = Nothing
            Dim parIle As New SqlParameter("@ile", SqlDbType.Int) With {.Value = Ile}
            Dim parNazwa As New SqlParameter("@nazwa", SqlDbType.VarChar) With {.Value = NazwaTabeli}
            If sql_Exec(Polaczenie, True, "UPDATE dbo.ins_ident SET ido_wartosc = ido_wartosc + @ile WHERE ido_nazwa = @nazwa", "Błąd pobrania identyfikatora", Transakcja, {parIle, parNazwa}, 1500) AndAlso
                sql_Select_Value(Polaczenie, True, wartosc, "SELECT ido_wartosc FROM dbo.ins_ident WHERE ido_nazwa = @nazwa", "ido_wartosc", Transakcja, {parNazwa}, 1500) Then
                Return CInt(wartosc) - Ile
            End If
            Return 0
        End Function

        ''' <summary>
        ''' True when NIP is the company's NIP: pd__Podmiot.pd_LicNIP when NIPzPodmiotu is set,
        ''' otherwise the NIP of the adr__Ewid address of type 8. Spaces, dashes and "PL" do not count.
        ''' </summary>
        Public Function SprawdzNip(Polaczenie As SqlConnection, NIP As String, NIPzPodmiotu As Boolean, Transakcja As SqlTransaction) As Boolean
            Dim tabela As New DataTable
            If Not sql_Select(Polaczenie, True, tabela, If(NIPzPodmiotu, "SELECT TOP 1 ISNULL (pd_LicNIP,'') as adr_NIP FROM dbo.pd__Podmiot ORDER BY p_Id", "SELECT TOP 1 adr_NIP FROM dbo.adr__Ewid WHERE adr_typAdresu=8 ORDER BY adr_Id"),
                              Nothing, Transakcja, 1500) OrElse tabela.Rows.Count = 0 Then Return False
            Return OczyscNip(tabela.Rows(0)("adr_NIP").ToString) = OczyscNip(NIP)
        End Function

        Private Function OczyscNip(NIP As String) As String
            Return NIP.Replace(" ", "").Replace("-", "").Replace("PL", "")
        End Function

        ''' <summary>
        ''' The error message box; the exception's message follows the text when one is given.
        ''' </summary>
        Public Sub blad(Tekst As String, Optional ex As Exception = Nothing, Optional Tytul As String = Nothing, Optional Wlasciciel As IWin32Window = Nothing)
            If ex IsNot Nothing Then Tekst &= NewLine(1) & ex.Message
            MessageBox.Show(Wlasciciel, Tekst, If(Tytul, "Błąd"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Sub

        Public Sub info(Tekst As String)
            MessageBox.Show(Tekst, "Informacja", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Sub

        Public Sub MeTopMost(Okno As Form)
            Okno.TopMost = True
            Okno.BringToFront()
            Okno.Activate()
        End Sub

        ''' <summary>
        ''' Ile line breaks, each CR LF whatever the system's own line end is.
        ''' </summary>
        Public Function NewLine(Ile As Integer) As String
            Dim wynik As String = ""
            For i As Integer = 1 To Ile
                wynik &= vbCrLf
            Next
            Return wynik
        End Function

        Public Function str2sqlQuot(Tekst As String, Unicode As Boolean) As String
            Return If(Unicode, "N'", "'") & Tekst.Replace("'", "''") & "'"
        End Function

        ''' <summary>
        ''' Each character as its code page value in IleCyfr hex digits.
        ''' </summary>
        Public Function Str2Hex(Tekst As String, IleCyfr As Integer) As String
            Dim wynik As New System.Text.StringBuilder
            For Each znak As Char In Tekst
                wynik.Append(Asc(znak).ToString("X" & IleCyfr.ToString))
            Next
            Return wynik.ToString
        End Function

        ''' <summary>
        ''' Reverses Str2Hex with two digits a character; text that is not such hex gives "".
        ''' </summary>
        Public Function Hex2Str(Hex As String) As String
            Return HexNaTekst(Hex, 2, AddressOf Chr)
        End Function

        Private Function HexNaTekst(Hex As String, IleCyfr As Integer, Znak As Func(Of Integer, Char)) As String
            Dim wynik As New System.Text.StringBuilder
            Dim kod As Integer
            If Hex.Length Mod IleCyfr <> 0 Then Return ""
            For i As Integer = 0 To Hex.Length - IleCyfr Step IleCyfr
                If Not Integer.TryParse(Hex.Substring(i, IleCyfr), Globalization.NumberStyles.AllowHexSpecifier, Globalization.CultureInfo.InvariantCulture, kod) Then Return ""
                wynik.Append(Znak(kod))
            Next
            Return wynik.ToString
        End Function

        ''' <summary>
        ''' Each character's UTF-16 code mixed with a key that depends on its position and Ziarno,
        ''' written as four hex digits, so the result is plain ASCII and never holds Chr(253).
        ''' </summary>
        Private Function Zakoduj(Tekst As String, Ziarno As Integer) As String
            Dim wynik As New System.Text.StringBuilder
            For i As Integer = 0 To Tekst.Length - 1
                wynik.Append((AscW(Tekst(i)) Xor Klucz(i, Ziarno)).ToString("X4"))
            Next
            Return wynik.ToString
        End Function

        Private Function Odkoduj(Kod As String, Ziarno As Integer) As String
            Dim tekst As String = HexNaTekst(Kod.Trim, 4, AddressOf ChrW)
            Dim wynik As New System.Text.StringBuilder
            For i As Integer = 0 To tekst.Length - 1
                wynik.Append(ChrW(AscW(tekst(i)) Xor Klucz(i, Ziarno)))
            Next
            Return wynik.ToString
        End Function

        Private Function Klucz(Pozycja As Integer, Ziarno As Integer) As Integer
            Return (Ziarno + Pozycja * 37) And 255
        End Function

        Public Function PassCode(Tekst As String) As String
            Return Zakoduj(Tekst, 91)
        End Function

        Public Function PassDeCode(Kod As String) As String
            Return Odkoduj(Kod, 91)
        End Function

        ''' <summary>
        ''' Decodes one line of a licence file; a line that is not in the format gives "".
        ''' </summary>
        Public Function PassDeCodeLic(Linia As String) As String
            Return Odkoduj(Linia, 173)
        End Function

        ''' <summary>
        ''' A date from "dd/mm/yyyy" text (ddmmyyyy), from "yyyy-mm-dd" text (yyyymmdd) or from any
        ''' text the current culture reads (BrakWyboru).
        ''' </summary>
        Public Function Str2Date(Tekst As String, Format As Str2DateEnum) As Date
            Select Case Format
                Case Str2DateEnum.ddmmyyyy : Return Date.ParseExact(Tekst, "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
                Case Str2DateEnum.yyyymmdd : Return Date.ParseExact(Tekst, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
                Case Else : Return Date.Parse(Tekst)
            End Select
        End Function

        ''' <summary>
        ''' The date as 10-character text: "yyyy-mm-dd" for yyyymmdd, otherwise "dd/mm/yyyy".
        ''' </summary>
        Public Function Str2Date(Data As Date, Format As Str2DateEnum) As String
            Return Data.ToString(If(Format = Str2DateEnum.yyyymmdd, "yyyy-MM-dd", "dd/MM/yyyy"), Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' The Polish date text "dd.mm.yyyy".
        ''' </summary>
        Public Function dt2str(Data As Date, Format As Daty2StrEnum) As String
            Return Data.ToString("dd.MM.yyyy", Globalization.CultureInfo.InvariantCulture)
        End Function

    End Module

End Namespace
