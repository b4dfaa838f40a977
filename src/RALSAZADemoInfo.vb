Imports System.Data.SqlClient

''' <summary>
''' Shows a modal demo-version notice from which the user can close it, load a licence through
''' RALSAZALicense from the network or from a file, or type a demo extension code. Callers use only
''' the shared DemoInfoMsgBox, which builds the form, fills the private fields, renders lightly
''' marked-up text into tx_info, sizes and centres the window and, after ShowDialog returns, hands
''' back LWynik. Each button handler sets LWynik before closing, so that number tells the caller
''' which path ended the dialog. An extension code is checked with CheckSum and stored through
''' Konfiguracja_RALSAZA.
''' </summary>
Public Class RALSAZADemoInfo

    ''' <summary>
    ''' Result returned by DemoInfoMsgBox: 0 for OK or closing the window, 1 when a licence was
    ''' loaded, and 2 once an extension code passed every check, even if saving it failed.
    ''' </summary>
    Private LWynik As Integer = 0
    Private LMsSql As SqlConnection = Nothing
    Private LProgramId As Integer = 0
    ''' <summary>
    ''' Passed unchanged to SprawdzNip when the NIP in an extension code is checked.
    ''' </summary>
    Private LLicencjaBR As Boolean = False

    Private Sub RALSAZADemoInfo_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Shown
        Wspolne_RALSAZA.MeTopMost(Me)
    End Sub

    Private Sub bt_OK_Click(sender As Object, e As EventArgs) Handles bt_OK.Click
        LWynik = 0
        Me.Close()
    End Sub

    Private Sub bt_SerialNet_Click(sender As Object, e As EventArgs) Handles bt_SerialNet.Click
        Dim LicencjaRALSAZA As RALSAZALicense
        LicencjaRALSAZA = New RALSAZALicense(LProgramId, 0, Nothing, Nothing, -1)
        ' The form closes only when loading succeeds; otherwise it stays open and LWynik is left
        ' as it was.
        If LicencjaRALSAZA.WczytajInternetLicenseDB(LMsSql, True) Then
            LWynik = 1
            Me.Close()
        End If
    End Sub

    Private Sub bt_SerialFile_Click(sender As Object, e As EventArgs) Handles bt_SerialFile.Click
        Dim LicencjaRALSAZA As RALSAZALicense
        LicencjaRALSAZA = New RALSAZALicense(LProgramId, 0, Nothing, Nothing, -1)
        If LicencjaRALSAZA.WybierzWczytajLicenseDB(LMsSql) Then
            LWynik = 1
            Me.Close()
        End If
    End Sub

    Private Sub bt_PrzedluzenieDEMO_Click(sender As Object, e As EventArgs) Handles bt_PrzedluzenieDEMO.Click
        Dim LPrzedluzenieDemoString As String
        Dim LCheckSume As Integer = 0
        Dim LPassDeCode() As String
        Dim LDataPrzedluzenia As String
        Dim LDataTemp As Date = New Date(1980, 1, 1)
        Dim LProgramRALSAZA As String
        Dim LProgramIdTemp As Integer = 0
        Dim LNIP As String
        Dim LBladPrzedluzenia As Boolean = False

        Try
            ' Runs at most once and ends at the final Exit Do, so each Exit Do works as an early
            ' return out of the validation steps.
            Do
                LPrzedluzenieDemoString = InputBox("Podaj otrzymany kod przedłużenia licencji: ", "Przedłużenie wersji DEMO")

                'Usuwamy niepotrzebne dane
                LPrzedluzenieDemoString = LPrzedluzenieDemoString.Replace(vbLf, "").Replace(vbCr, "").Replace(" ", "").Replace("-", "").Replace(">", "").Trim()

                ' A cancelled InputBox gives an empty string, so it leaves here with no error
                ' message because LBladPrzedluzenia is still False.
                If LPrzedluzenieDemoString.Length <= 10 Then Exit Do
                Try
                    ' The last two characters are the checksum in hex, so "83" gives 131; if they
                    ' are not hex, the exception is swallowed and LCheckSume stays 0.
                    LCheckSume = System.Convert.ToByte(Strings.Right(LPrzedluzenieDemoString, 2), 16)
                Catch ex As Exception
                End Try
                ' The checksum characters are cut off before the rest is decoded.
                LPrzedluzenieDemoString = LPrzedluzenieDemoString.Substring(0, LPrzedluzenieDemoString.Length - 2)

                If LCheckSume < 0 OrElse LCheckSume > 256 Then Exit Do

                LPrzedluzenieDemoString = Wspolne_RALSAZA.Hex2Str(LPrzedluzenieDemoString)

                If LPrzedluzenieDemoString.Trim.Length = 0 OrElse LPrzedluzenieDemoString.Length >= 255 Then Exit Do
                ' After Hex2Str and PassDeCode, the code must split on Chr(253) into exactly four
                ' fields, and the first must be "TrD".
                LPassDeCode = Wspolne_RALSAZA.PassDeCode(LPrzedluzenieDemoString).Split(Chr(253))

                If LPassDeCode.Length <> 4 OrElse LPassDeCode(0) <> "TrD" Then
                    LBladPrzedluzenia = True
                    Exit Do
                End If

                LDataPrzedluzenia = LPassDeCode(1)
                LProgramRALSAZA = LPassDeCode(2)
                LNIP = LPassDeCode(3)

                ' A date that is not exactly 10 characters or does not parse falls back to
                ' 1980-01-01, which the check against today then rejects.
                If LDataPrzedluzenia.Length <> 10 OrElse Not IsDate(LDataPrzedluzenia) OrElse Not Date.TryParse(LDataPrzedluzenia, LDataTemp) Then
                    LDataTemp = New Date(1980, 1, 1)
                End If

                ' A program id that does not parse becomes 0, so it fails the comparison with
                ' LProgramId unless that is also 0.
                If LProgramRALSAZA.Length = 0 OrElse Not IsNumeric(LProgramRALSAZA) OrElse Not Integer.TryParse(LProgramRALSAZA, LProgramIdTemp) Then
                    LProgramIdTemp = 0
                End If
                ' The checksum covers only the last three fields joined by Chr(253) and leaves out
                ' "TrD"; for the string "AB" it would be (65+66) mod 256 = 131.
                If Not CheckSum(LDataPrzedluzenia & Chr(253) & LProgramRALSAZA & Chr(253) & LNIP) = LCheckSume Then
                    LBladPrzedluzenia = True
                    Exit Do
                End If

                ' Spaces, dashes and "PL" are removed from the NIP before it is checked.
                If Not Wspolne_RALSAZA.SprawdzNip(LMsSql, LNIP.Replace(" ", "").Replace("-", "").Replace("PL", ""), LLicencjaBR, Nothing) Then
                    LBladPrzedluzenia = True
                    Exit Do
                End If

                If LProgramId <> LProgramIdTemp Then
                    LBladPrzedluzenia = True
                    Exit Do
                End If

                ' The time is dropped from today's date, so an extension date equal to today is
                ' still accepted.
                If LDataTemp < New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day) Then
                    LBladPrzedluzenia = True
                    Exit Do
                End If

                'Zapis daty przedłuzenia
                LDataPrzedluzenia = Wspolne_RALSAZA.PassCode(Wspolne_RALSAZA.dt2str(LDataTemp, Wspolne_RALSAZA.Daty2StrEnum.Dt2StrPolska)) & Chr(253) & Wspolne_RALSAZA.PassCode(Wspolne_RALSAZA.dt2str(Date.Now, Wspolne_RALSAZA.Daty2StrEnum.Dt2StrPolska))
                Dim CKonfig As Konfiguracja_RALSAZA
                CKonfig = New Konfiguracja_RALSAZA(LMsSql, 6, LProgramId, Nothing)
                CKonfig.VStr7 = LDataPrzedluzenia
                ' A failed write sets the flag, so the error message appears after the form
                ' closes.
                LBladPrzedluzenia = Not CKonfig.WriteConfig(Nothing, Nothing)

                If Not LBladPrzedluzenia Then
                    Wspolne_RALSAZA.info("Wersja DEMO Przedłużona. Proszę uruchomić program ponownie.")
                End If

                LWynik = 2
                Me.Close()
                Exit Do
            Loop
        Catch ex As Exception
            Wspolne_RALSAZA.blad("Błąd przedłużania wersji DEMO.", ex, Nothing, Nothing)
            ' Cleared so that only the exception message is shown and the generic failure message
            ' below is not.
            LBladPrzedluzenia = False
        End Try
        If LBladPrzedluzenia Then
            Wspolne_RALSAZA.blad("Nie udało się przedłużyć wersji DEMO", Nothing, Nothing, Nothing)
        End If
    End Sub

    Public Shared Function DemoInfoMsgBox(ByVal SqlCon As SqlConnection, ByVal ProgramId As Integer, Optional ByVal InfoTxt As String = "", Optional ByVal BtPrzedluzDEMO As Boolean = False, Optional ByVal BtPobierzLicencje As Boolean = False, Optional ByVal LicencjaBR As Boolean = False, Optional ByVal OpcjaPobierzLicencjeMenu As Boolean = False) As Integer
        Dim LicForm As New RALSAZADemoInfo()

        Dim LInfoTxt As String = ""
        Dim LisBold As Boolean = False

        ' Controls must exist before the fields and button properties below are set.
        LicForm.InitializeComponent()
        LicForm.LProgramId = ProgramId
        LicForm.LMsSql = SqlCon

        LicForm.bt_PrzedluzenieDEMO.Visible = BtPrzedluzDEMO
        ' The licence buttons are only ever made visible here and never hidden, so when the flag
        ' is False they keep their designer visibility.
        If BtPobierzLicencje Then
            LicForm.bt_SerialNet.Visible = BtPobierzLicencje
            LicForm.bt_SerialFile.Visible = BtPobierzLicencje
        End If
        LicForm.LLicencjaBR = LicencjaBR

        ' Markup: "<cr>" becomes a line break, and <b>, <i>, <c>, <l>, <r> and <d> are turned into
        ' RTF formatting; only <b> makes the sizing allow for bold text.
        InfoTxt = InfoTxt.Replace("<cr>", System.Environment.NewLine)
        'Bold
        If InfoTxt.Contains("<b>") Then
            LisBold = True
        End If
        'Color
        If InfoTxt.Contains("<b>") OrElse InfoTxt.Contains("<i>") OrElse InfoTxt.Contains("<c>") OrElse InfoTxt.Contains("<l>") OrElse InfoTxt.Contains("<r>") OrElse InfoTxt.Contains("<d>") Then
            ' The marked-up copy is kept for the RTF path, while InfoTxt is stripped to plain text
            ' for the fallback and for sizing.
            LInfoTxt = InfoTxt
            InfoTxt = InfoTxt.Replace("<b>", "").Replace("</b>", "").Replace("<i>", "").Replace("</i>", "").Replace("<c>", "").Replace("</c>", "").Replace("<d>", "").Replace("<l>", "").Replace("<r>", "")
        End If
        InfoTxt = InfoTxt.Replace("\>", ">").Replace("\>", ">")

        If LInfoTxt.Length > 0 Then
            LicForm.tx_info.Text = LInfoTxt
            Application.DoEvents()
            ' The tags are set as plain text, the control produces RTF with them escaped as
            ' literal text, and the tags are then swapped for RTF control words such as \b, \qc
            ' and \pard.
            LInfoTxt = LicForm.tx_info.Rtf.Replace("<b>", "\b ").Replace("</b>", "\b0 ").Replace("<i>", "\i ").Replace("</i>", "\i0 ").Replace("<c>", "\qc ").Replace("</c>", "\pard ").Replace("<l>", "\ql ").Replace("<d>", "\pard ").Replace("<r>", "\qr ")
            Try
                LicForm.tx_info.Rtf = LInfoTxt
            Catch ex As Exception
                ' If the edited RTF is rejected, the stripped plain text is shown instead.
                LicForm.tx_info.Text = InfoTxt
            End Try
        Else
            LicForm.tx_info.Text = InfoTxt
        End If

        SetDialogSizes(LicForm, LicForm.tx_info.Text, "Informacja o wersji DEMO", LisBold)
        LicForm.TopMost = True
        If OpcjaPobierzLicencjeMenu Then
            Dim LpBt_serialFile As Point = LicForm.bt_SerialFile.Location
            ' The three buttons are centred in a row with 100 px gaps: for a 700 px form and 120
            ' px buttons, SerialFile sits at x=70, SerialNet at 290 and OK at 510.
            LicForm.bt_SerialFile.Location = New Point(((LicForm.Width - 3 * LicForm.bt_SerialFile.Width - 200) / 2), LpBt_serialFile.Y)
            LicForm.bt_SerialNet.Location = New Point(LicForm.bt_SerialFile.Location.X + LicForm.bt_SerialFile.Width + 100, LpBt_serialFile.Y)
            LicForm.bt_OK.Location = New Point(LicForm.bt_SerialNet.Location.X + LicForm.bt_SerialFile.Width + 100, LpBt_serialFile.Y)
            LicForm.bt_OK.Size = LicForm.bt_SerialFile.Size
            LicForm.bt_OK.Text = "&Anuluj"
        End If
        Application.DoEvents()
        LicForm.TopMost = False
        LicForm.ShowDialog()
        ' Read before Dispose, because the handlers set it while the dialog is open.
        DemoInfoMsgBox = LicForm.LWynik
        LicForm.Close()
        LicForm.Dispose()
    End Function

    ''' <summary>
    ''' Sets width and height of form to accommodate all controls that
    ''' the form holds.
    ''' </summary>
    ''' <param name="LicForm"></param>
    Private Shared Sub SetDialogSizes(ByVal LicForm As RALSAZADemoInfo, ByVal text As String, ByVal caption As String, ByVal textWithBold As Boolean)
        Dim InfoFont As Drawing.Font = LicForm.tx_info.Font
        Dim lTextWidthPx As Integer = 0
        Dim lTextHeightPx As Double
        Dim lFormWidth As Integer = LicForm.Width
        Dim lFormHeight As Integer = LicForm.Height
        Dim lHeight As Integer
        Dim lWidth As Integer
        Dim textRows = GetStringRows(text)
        ' Empty text leaves the designer size and start position unchanged.
        If textRows Is Nothing OrElse textRows.Length = 0 Then Exit Sub
        ' Caps the form at 70% of the working area's width and 90% of its height.
        LicForm.MaximumSize = New System.Drawing.Size(Convert.ToInt32(Windows.Forms.SystemInformation.WorkingArea.Width * 0.7),
                  Convert.ToInt32(Windows.Forms.SystemInformation.WorkingArea.Height * 0.9))
        ' The height is measured on the whole text at once and enlarged by 20% when bold is used.
        lTextHeightPx = Windows.Forms.TextRenderer.MeasureText(text, InfoFont).Height * If(textWithBold, 1.2, 1)

        For Each row In textRows
            ' Each row's width gets a 10% margin, and the widest row wins.
            If Windows.Forms.TextRenderer.MeasureText(row, InfoFont).Width * 1.1 > lTextWidthPx Then
                lTextWidthPx = Windows.Forms.TextRenderer.MeasureText(row, InfoFont).Width * 1.1
            End If
        Next
        lTextWidthPx *= If(textWithBold, 1.2, 1)
        Dim captionWidthPx = Windows.Forms.TextRenderer.MeasureText(caption, Drawing.SystemFonts.CaptionFont).Width

        ' Text width plus 15, or the caption width if larger, plus the frame around tx_info: a 400
        ' px row becomes 440, then 528 with bold, and 543 before the frame is added.
        lWidth = Math.Max((lTextWidthPx + 15), captionWidthPx) + (LicForm.Width - LicForm.tx_info.Width)
        lHeight = (lTextHeightPx + (LicForm.Height - LicForm.tx_info.Height))

        'Sprawdzenie minimalnych rozmiarów
        If lWidth < lFormWidth Then lWidth = lFormWidth
        If lHeight < lFormHeight Then lHeight = lFormHeight

        LicForm.Size = New Drawing.Size(lWidth, lHeight)

        LicForm.tx_info.Size = New Drawing.Size(LicForm.tx_info.Width, lTextHeightPx)

        ' Centres the form on the screen that holds the mouse cursor, not on the primary screen.
        Dim screen = Windows.Forms.Screen.FromPoint(Windows.Forms.Cursor.Position)
        LicForm.StartPosition = Windows.Forms.FormStartPosition.Manual
        LicForm.Left = (screen.Bounds.Left + (screen.Bounds.Width / 2)) - (LicForm.Width / 2)
        LicForm.Top = (screen.Bounds.Top + (screen.Bounds.Height / 2)) - (LicForm.Height / 2)

    End Sub


    ''' <summary>
    ''' Splits message into lines by new line separator "\n". Return table of lines.
    ''' </summary>
    Private Shared Function GetStringRows(ByVal message As String) As String()
        ' Callers treat Nothing as meaning there are no rows.
        If String.IsNullOrEmpty(message) Then Return Nothing
        ' Splits only on LF, so with CRLF line breaks each row keeps a trailing CR.
        Return message.Split({ControlChars.Lf}, StringSplitOptions.None)
    End Function

    ''' <summary>
    ''' Oblicza 1 Byte CheckSumy
    ''' </summary>
    Public Shared Function CheckSum(ByVal InpString As String) As Byte
        ' The sum is taken over UTF-8 bytes, so a non-ASCII character adds more than one byte.
        Dim InpByteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(InpString)
        Dim LResult As Integer = 0

        For Each Bajt As Byte In InpByteArray
            LResult += Bajt
            ' The reduction keeps the running total within 0–255; bytes adding up to 300 give 44.
            LResult = LResult Mod 256
        Next
        Return LResult
    End Function
End Class
