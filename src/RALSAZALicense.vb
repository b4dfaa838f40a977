Option Explicit On
Imports System.Data.SqlClient
Imports System.Text

''' <summary>
''' Holds the licence state of one program. The read-only properties' backing fields are written
''' only by DecodeLic and reset by CloseDBChange. ReadLicenseDB picks the freshest source among a
''' licence file, a licence stored in the database configuration and the licence already held in
''' memory. It can also push a newer one back to the database. WczytajInternetLicenseDB and
''' WybierzWczytajLicenseDB feed the same decoding path from the web service or from a file the user
''' picks.
''' </summary>
Public Class RALSAZALicense
    ''' <summary>
    ''' These initial values describe the demo state. CloseDBChange assigns the same literals again,
    ''' so a change to any default here has to be repeated there.
    ''' </summary>
    Public ReadOnly Property WersjaDemo As Boolean = True
    Public ReadOnly Property WersjaDemoData As Date = #1/1/1980#
    Public ReadOnly Property LicencjaNumer As Integer = 0
    Public ReadOnly Property WersjaUprawnien As Integer = 0
    Public ReadOnly Property WersjaUprawnienMin As Integer = 0
    ''' <summary>
    ''' Stays -1 until SprawdzCzyUruchomionoAktualnaWersjeProgramu copies the build number stored in
    ''' the shared database configuration.
    ''' </summary>
    Public ReadOnly Property WersjaProgramuUruchomiona As Integer = -1
    ''' <summary>
    ''' Initialised from the integer 0, which converts to False.
    ''' </summary>
    Public ReadOnly Property SerwisInsert As Boolean = 0
    Public ReadOnly Property SerwisLogin As String = ""
    Public ReadOnly Property SerwisHaslo As String = ""
    Public ReadOnly Property SerwisMasterPassword As String = ""
    Public ReadOnly Property SerwisDataWaznosciHasla As Date = #1/1/1980#
    Public ReadOnly Property ProgramNumer As Byte = 0
    Public ReadOnly Property LicencjaNazwa As String = "Wersja DEMO"
    Public ReadOnly Property LicencjaNIP As String = "111-111-11-11"
    Public ReadOnly Property LiczbaStanowisk As Integer = 0
    Public ReadOnly Property LicencjaWersjaData As Date = #1/1/1950#
    Public ReadOnly Property LicencjaZaktualizowanaWymaganyRestart As Boolean = False '1 po zaktualizowaniu on liniw pobiera parametr i na podsatwie którego możemy albo nie zamykać automatycznie programu albo zażądać od użytkownika restartu
    ''' <summary>
    ''' When True, both version-mismatch branches terminate the process with End once the user has
    ''' been told.
    ''' </summary>
    Public Property ZakonczOdRazuProgramJesliZlaWersja As Boolean = True
    ''' <summary>
    ''' When True, ReadLicenseDB skips the cross-workstation build comparison.
    ''' </summary>
    Public Property NieSprawdzajNowszejWersjiProgramu As Boolean = False

    ''' <summary>
    ''' The running build's number from the constructor. Values of 0 or less disable the build
    ''' comparison entirely.
    ''' </summary>
    Private LWersjaProgramuUruchomionaTeraz As Integer = -1
    ''' <summary>
    ''' Raw lines of the last licence that decoded, kept before PassDeCodeLic is applied, so
    ''' ZapiszLicBazaDanych can store them and DecodeLic can process them again later.
    ''' </summary>
    Private LicenseData() As String = New String() {}
    ''' <summary>
    ''' Becomes True once any source decodes. ReadLicenseDB then prefers this in-memory licence over
    ''' the database copy when its date is newer.
    ''' </summary>
    Private LicenseStatusOK As Boolean = False
    ''' <summary>
    ''' Kept as a field so SetUpMenu can tell by reference whether its items are already in the
    ''' menu.
    ''' </summary>
    Private LicenseStripSeparator1 As ToolStripSeparator = Nothing
    ''' <summary>
    ''' Declared WithEvents so the Click handler below is wired through Handles, even when SetUpMenu
    ''' replaces the item.
    ''' </summary>
    Private WithEvents LicenseFileToolStripMenuItem As ToolStripMenuItem = Nothing
    Private LSqlConn As SqlConnection = Nothing
    ''' <summary>
    ''' Optional callback that replaces the built-in message and web page when an older build is
    ''' detected.
    ''' </summary>
    Private ProcToRunAfterOldVersion As EventHandler = Nothing


    Public Sub New(ProgramId As Integer, MinWersjaUprawnien As Integer, Optional LicenseMenuItem As ToolStripMenuItem = Nothing, Optional SqlConn As SqlConnection = Nothing, Optional AktualnaWersjaProgramu As Integer = -1)
        ' CByte throws OverflowException for ids outside 0–255. ProgramNumer is then compared
        ' byte-for-number with the program field of every licence.
        _ProgramNumer = CByte(ProgramId)
        _WersjaUprawnienMin = MinWersjaUprawnien
        LSqlConn = SqlConn
        ' The menu is only extended when one is passed; SetUpMenu can also be called later.
        If LicenseMenuItem IsNot Nothing Then SetUpMenu(LicenseMenuItem)
        LWersjaProgramuUruchomionaTeraz = AktualnaWersjaProgramu
    End Sub

    ''' <summary>
    ''' Returns every property and private field to the demo defaults and drops the connection and
    ''' callback. ProgramNumer is kept. The minimum rights version becomes 0 and the running build
    ''' becomes -1. Until the object is set up again, the rights check passes for any licence and
    ''' the build comparison is off. Menu items that were already added stay in the menu.
    ''' </summary>
    Public Sub CloseDBChange()
        _WersjaDemo = True
        _WersjaDemoData = #1/1/1980#
        _LicencjaNumer = 0
        _WersjaUprawnien = 0
        _WersjaUprawnienMin = 0
        _WersjaProgramuUruchomiona = -1
        _SerwisInsert = 0
        _SerwisLogin = ""
        _SerwisHaslo = ""
        _SerwisMasterPassword = ""
        _SerwisDataWaznosciHasla = #1/1/1980#
        _LicencjaNazwa = "Wersja DEMO"
        _LicencjaNIP = "111-111-11-11"
        _LiczbaStanowisk = 0
        _LicencjaWersjaData = #1/1/1950#
        ' Assigning 0 to a Boolean stores False.
        _LicencjaZaktualizowanaWymaganyRestart = 0
        _ZakonczOdRazuProgramJesliZlaWersja = True
        _NieSprawdzajNowszejWersjiProgramu = False

        LicenseData = New String() {}
        LicenseStatusOK = False
        LSqlConn = Nothing
        ProcToRunAfterOldVersion = Nothing

        LWersjaProgramuUruchomionaTeraz = -1
    End Sub


    ''' <summary>
    ''' Adds a licence-loading item and a separator to the given menu. When an entry matching the
    ''' about text exists, the item goes at that entry's index and the separator right after it,
    ''' pushing the about entry down. For example, about at index 2 gives item 2, separator 3, about
    ''' 4. Otherwise both are appended. The Contains check makes a repeated call with the same menu
    ''' do nothing.
    ''' </summary>
    Public Sub SetUpMenu(LicenseMenuItem As ToolStripMenuItem)
        Dim LastAboutPosition As Integer = -1
        If Not LicenseMenuItem.DropDownItems.Contains(LicenseStripSeparator1) Then
            For ii As Integer = 0 To LicenseMenuItem.DropDownItems.Count - 1
                ' Removing the ampersand mnemonic markers and upper-casing lets captions like "&O
                ' programie" match.
                If LicenseMenuItem.DropDownItems(ii).Text.Replace("&", "").ToUpper = "O PROGRAMIE" Then
                    LastAboutPosition = ii
                    Exit For
                End If
            Next
            ' New instances are created on each accepted call. Calling with a second menu
            ' re-points both fields, so only the newest item raises the Click handler.
            LicenseStripSeparator1 = New ToolStripSeparator
            LicenseFileToolStripMenuItem = New ToolStripMenuItem
            LicenseFileToolStripMenuItem.Name = "LicenseFileToolStripMenuItem"
            LicenseFileToolStripMenuItem.Size = New Drawing.Size(195, 22)
            LicenseFileToolStripMenuItem.Text = "&Wczytaj licencję"

            If LastAboutPosition >= 0 Then
                LicenseMenuItem.DropDownItems.Insert(LastAboutPosition, LicenseFileToolStripMenuItem)
                LicenseMenuItem.DropDownItems.Insert(LastAboutPosition + 1, LicenseStripSeparator1)
            Else
                ' In the fallback order the separator comes first, so it divides the new item from
                ' the existing entries.
                LicenseMenuItem.DropDownItems.AddRange(New ToolStripItem() {LicenseStripSeparator1, LicenseFileToolStripMenuItem})
            End If
        End If
    End Sub
    Private Sub LicenseFileToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles LicenseFileToolStripMenuItem.Click
        ' A database connection is required because the dialog receives LSqlConn. SerwisInsert is
        ' passed as the last decoded licence set it.
        If LSqlConn IsNot Nothing Then
            RALSAZADemoInfo.DemoInfoMsgBox(LSqlConn, ProgramNumer, "<c><b>Wybierz jak chcesz wczytać licencję</b>", False, True, SerwisInsert, True)
        Else
            MsgBox("Brak połączenia z bazą danych", vbExclamation, "Błąd")
        End If
    End Sub

    ''' <summary>
    ''' Applies PassDeCodeLic to every line, then parses one of two layouts. Values are committed to
    ''' the backing fields only when all numeric fields parse, the program number equals
    ''' ProgramNumer and the NIP check passes or no connection exists. Only then is True returned
    ''' and the values copied into Form1's shared fields. Input with fewer than four lines returns
    ''' False without touching any state.
    ''' </summary>
    Private Function DecodeLic(srcLic() As String) As Boolean
        Dim LResult As Boolean = False
        Dim LLic() As String = New String() {}
        For ii As Integer = 0 To srcLic.Length - 1
            ' Grows the decoded array one element at a time, so it ends with the same length as
            ' the input; empty input gives an empty array.
            ReDim Preserve LLic(ii)
            LLic(ii) = PassDeCodeLic(srcLic(ii))
        Next

        If LLic.Length > 3 Then
            If LLic(0).Length >= 8 Then
                If Microsoft.VisualBasic.Left(LLic(0), 6) = "TRGTv2" AndAlso LLic.Length = 7 Then
                    If LLic(0).Length = 14 And LLic(1).Length = 13 And LLic(2).Length >= 3 And LLic(3).Length >= 5 And LLic(6).Length >= 4 Then
                        Dim lStr As String = LLic(0).Substring(10, 4)
                        Dim LProgNum As String = LLic(0).Substring(6, 4)
                        Dim LdataDL As String = LLic(1).Substring(0, 8)
                        Dim LNumerLc As String = LLic(1).Substring(8, 5)
                        Dim LDemo As String = LLic(2).Substring(0, 1)
                        Dim LInsert As String = LLic(2).Substring(1, 1)
                        Dim LIle_Stanowisk_Licz As String = LLic(6).Substring(0, 4)
                        ' Every substring has to pass IsNumeric before conversion. A value CUInt
                        ' still rejects throws inside the Try below and yields False.
                        If IsNumeric(lStr) And IsNumeric(LProgNum) And IsNumeric(LNumerLc) And IsNumeric(LDemo) And IsNumeric(LInsert) And IsNumeric(LdataDL) And IsNumeric(LIle_Stanowisk_Licz) Then
                            Try
                                Dim ILProgNumer As Integer = 0
                                Dim ILWersjaUprawnien As Integer = 0
                                Dim ILNumerLc As Integer = 0
                                Dim ILDemo As Integer = 0
                                Dim ILInsert As Integer = 0
                                Dim ILIle_Stanowisk_Licz As Integer = 0
                                ILProgNumer = CUInt(LProgNum)
                                ILWersjaUprawnien = CUInt(lStr)
                                ILNumerLc = CUInt(LNumerLc)
                                ILDemo = CUInt(LDemo)
                                ILInsert = CUInt(LInsert)
                                ILIle_Stanowisk_Licz = CUInt(LIle_Stanowisk_Licz)
                                ' The NIP is everything after the two flag characters, trimmed and
                                ' capped at 150 characters.
                                Dim LNIP As String = LLic(2).Substring(2).Trim
                                LNIP = Microsoft.VisualBasic.Left(LNIP, 150)
                                Dim LIInsert As Boolean = If(ILInsert = 0, False, True)
                                ' The eight digits are regrouped as dd/mm/yyyy for Str2Date, e.g.
                                ' "31122025" becomes "31/12/2025". The result becomes
                                ' WersjaDemoData, not the licence version date.
                                Dim iLicenseD As DateTime = Str2Date(LdataDL.Substring(0, 2) & "/" & LdataDL.Substring(2, 2) & "/" & LdataDL.Substring(4, 4), Str2DateEnum.ddmmyyyy)
                                ' A licence for another program leaves LResult False and all
                                ' properties unchanged.
                                If ILProgNumer = ProgramNumer Then
                                    ' With no connection the NIP check is skipped. Otherwise
                                    ' SprawdzNip must return True, and it is given the insert flag
                                    ' read from the file.
                                    If (LSqlConn Is Nothing) OrElse SprawdzNip(LSqlConn, LNIP, LIInsert, Nothing) Then
                                        _LicencjaNazwa = Microsoft.VisualBasic.Left(LLic(3).Trim, 100)
                                        _LicencjaNIP = LNIP
                                        _LicencjaNumer = ILNumerLc
                                        _SerwisInsert = LIInsert
                                        _SerwisLogin = Microsoft.VisualBasic.Left(LLic(5).Substring(8).Trim.ToUpper, 20)
                                        _SerwisHaslo = Microsoft.VisualBasic.Left(LLic(6).Substring(4).Trim.ToUpper, 50)
                                        _SerwisMasterPassword = Microsoft.VisualBasic.Left(LLic(4).Trim, 50)
                                        LdataDL = LLic(5).Substring(0, 8)
                                        _SerwisDataWaznosciHasla = Str2Date(LdataDL.Substring(0, 2) & "/" & LdataDL.Substring(2, 2) & "/" & LdataDL.Substring(4, 4), Str2DateEnum.ddmmyyyy)
                                        _WersjaDemo = If(ILDemo = 0, False, True)
                                        _WersjaDemoData = iLicenseD
                                        _WersjaUprawnien = ILWersjaUprawnien
                                        _LiczbaStanowisk = ILIle_Stanowisk_Licz
                                        LResult = True
                                    End If
                                End If
                            Catch ex As Exception
                                LResult = False
                            End Try
                        End If
                    End If
                Else
                    If LLic(0).Length = 8 And LLic(1).Length = 13 And LLic(2).Length > 2 And LLic(3).Length = 50 Then
                        Dim lStr As String = LLic(0).Substring(4, 4)
                        Dim LProgNum As String = LLic(0).Substring(0, 4)
                        Dim LdataDL As String = LLic(1).Substring(0, 8)
                        Dim LNumerLc As String = LLic(1).Substring(8, 5)
                        Dim LDemo As String = LLic(2).Substring(0, 1)
                        Dim LInsert As String = LLic(2).Substring(1, 1)
                        If IsNumeric(lStr) And IsNumeric(LProgNum) And IsNumeric(LNumerLc) And IsNumeric(LDemo) And IsNumeric(LInsert) And IsNumeric(LdataDL) Then
                            Try
                                Dim ILProgNumer As Integer = 0
                                Dim ILWersjaUprawnien As Integer = 0
                                Dim ILNumerLc As Integer = 0
                                Dim ILDemo As Integer = 0
                                Dim ILInsert As Integer = 0
                                ILProgNumer = CUInt(LProgNum)
                                ILWersjaUprawnien = CUInt(lStr)
                                ILNumerLc = CUInt(LNumerLc)
                                ILDemo = CUInt(LDemo)
                                ILInsert = CUInt(LInsert)
                                Dim LNIP As String = LLic(2).Substring(2).Trim
                                Dim LIInsert As Boolean = If(ILInsert = 0, False, True)
                                Dim iLicenseD As DateTime = Str2Date(LdataDL.Substring(0, 2) & "/" & LdataDL.Substring(2, 2) & "/" & LdataDL.Substring(4, 4), Str2DateEnum.ddmmyyyy)
                                If ILProgNumer = ProgramNumer Then
                                    If (LSqlConn Is Nothing) OrElse SprawdzNip(LSqlConn, LNIP, LIInsert, Nothing) Then
                                        ' This layout carries no master password, service password
                                        ' or password-expiry date, so those properties keep their
                                        ' previous values.
                                        _LicencjaNazwa = LLic(3).Substring(0, 40).Trim
                                        _LicencjaNIP = LNIP
                                        _LicencjaNumer = ILNumerLc
                                        _SerwisLogin = LLic(3).Substring(40, 10).Trim.ToUpper
                                        _SerwisInsert = LIInsert
                                        _WersjaDemo = If(ILDemo = 0, False, True)
                                        _WersjaDemoData = iLicenseD
                                        _WersjaUprawnien = ILWersjaUprawnien
                                        ' No seat count exists in this layout, so it is forced to
                                        ' 0.
                                        _LiczbaStanowisk = 0
                                        LResult = True
                                    End If
                                End If
                            Catch ex As Exception
                                LResult = False
                            End Try
                        End If
                    End If
                End If
            End If
            ' On success the values are mirrored into Form1's shared fields. The master password
            ' and the password-expiry date are not copied.
            If LResult Then
                'odczyt parametrów licencji do całości oprogramowania
                Form1.LicenseName = _LicencjaNazwa
                Form1.AllowedTaxId = _LicencjaNIP
                Form1.Licencja_Numer = _LicencjaNumer
                Form1.SerwisInsert = _SerwisInsert
                Form1.Login_Serwis = _SerwisLogin
                Form1.Haslo_Serwis = _SerwisHaslo
                Form1.demo = _WersjaDemo
                Form1.demodata = _WersjaDemoData
                Form1.Liczba_Stanowisk = _LiczbaStanowisk
                Form1.WersjaUprawenien = _WersjaUprawnien
            End If
        End If
        Return LResult
    End Function

    ''' <summary>
    ''' Returns all lines of the licence file, read with code page 1250, or an empty array when the
    ''' file is missing or reading fails. The ByRef date receives the file's last write time only
    ''' when the file exists; otherwise the caller's value is left untouched. A non-empty pthDir is
    ''' used, trimmed, as the full file path, not as a folder.
    ''' </summary>
    Private Function ReadFileLicense(ByRef DataPliku As DateTime, Optional pthDir As String = "") As String()
        Dim LRes() As String = New String() {}
        Try
            Dim strPthFile As String
            If pthDir.Trim = "" Then
                Try
                    ' By default the file is license.lic next to the executable named in
                    ' command-line argument 0, with any quotes stripped.
                    strPthFile = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(System.Environment.GetCommandLineArgs(0).Replace("""", ""))), "license.lic")
                    If strPthFile.Length > 250 Then
                        ' Paths over 250 characters, or a failure resolving the path, fall back to
                        ' license.lic in the current directory.
                        strPthFile = ".\license.lic"
                    End If
                Catch ex As Exception
                    strPthFile = ".\license.lic"
                End Try
            Else
                strPthFile = pthDir.Trim
            End If
            If System.IO.File.Exists(strPthFile) Then
                LRes = System.IO.File.ReadAllLines(strPthFile, System.Text.Encoding.GetEncoding(1250))
                Dim kor As New IO.FileInfo(strPthFile)
                DataPliku = kor.LastWriteTime
            End If
        Catch ex As Exception
            LRes = New String() {}
        End Try
        Return LRes
    End Function

    ''' <summary>
    ''' Loads a licence from the file only, with no database involved. LRes starts True, so a
    ''' missing file, or one with fewer than four lines, returns True. A file that fails to decode
    ''' shows an error and returns False. A decoded licence fails only when it is non-demo and its
    ''' rights version is below the minimum.
    ''' </summary>
    Public Function ReadLicense(Optional PthLicDir As String = "", Optional PominInfo As Boolean = False)
        Dim iLicenseD As DateTime
        Dim LLicenseData() As String = ReadFileLicense(iLicenseD, PthLicDir)
        Dim LRes As Boolean = True
        If LLicenseData.Length > 3 Then
            If DecodeLic(LLicenseData) Then
                ' The licence version date is the file's last write time.
                _LicencjaWersjaData = iLicenseD
                LicenseData = LLicenseData
                LicenseStatusOK = True
                If LicenseStatusOK OrElse WersjaDemo Then LRes = True
                ' Both checks are combined, so a non-demo licence with rights 3 against a minimum
                ' of 5 is rejected, while a demo licence passes whatever its rights number.
                If LicenseStatusOK AndAlso Not _WersjaDemo And _WersjaUprawnien < _WersjaUprawnienMin Then
                    If Not PominInfo Then blad("Wersja uprawnień zbyt niska aby uruchomić program. Należy wykupić aktualizację programu.", Nothing, Nothing, Nothing)
                    LRes = False
                ElseIf (Not LicenseStatusOK) AndAlso LLicenseData.Length > 0 Then
                    blad("Błędny plik licencji lub nie od tego programu!", Nothing, Nothing, Nothing)
                    LRes = False
                End If
            Else
                blad("Błędny plik licencji lub nie od tego programu!", Nothing, Nothing, Nothing)
                LRes = False
            End If
        End If
        Return LRes
    End Function

    ''' <summary>
    ''' Joins the raw lines with Chr(253), with no separator before the first line, and stamps
    ''' VDate1 with the current time. The text is stored as hex in VStrL8, and the result of
    ''' WriteConfig is returned. ReadLicenseDB reverses this with Hex2Str and Split on the same
    ''' character.
    ''' </summary>
    Private Function ZapiszLicBazaDanych(konfDt As Konfiguracja_RALSAZA) As Boolean
        Dim strZap As String = ""
        For ii As Integer = 0 To LicenseData.Length - 1
            strZap &= If(String.IsNullOrEmpty(strZap), "", Chr(253)) & LicenseData(ii)
        Next
        konfDt.VDate1 = Date.Now
        konfDt.VStrL8 = Str2Hex(strZap, 2)
        Return konfDt.WriteConfig(Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Compares the running build with the build number stored in the database configuration, which
    ''' every workstation shares. A stored value below 0 is initialised with the running build
    ''' first. A newer running build asks the user; Yes stores it and returns True. An older build
    ''' shows the callback or a message and can end the process. Equal numbers return True, and a
    ''' running build of 0 or less returns False.
    ''' </summary>
    Public Function SprawdzCzyUruchomionoAktualnaWersjeProgramu() As Boolean
        Dim LResult As Boolean = False
        'mechanizm sprawdza czy uruchomiono nowszą wersję programu - jeśli tak, to nic nie robi, jeśli jest uruchamiana starsza wersja niż aktualnie uruchmiona na nowych stanowiskach to blokuje uruchomienie aplikacji w starej lub nowerj wersji
        If LWersjaProgramuUruchomionaTeraz > 0 Then
            Dim LKonfDB As New Konfiguracja_RALSAZA(LSqlConn, 6, _ProgramNumer, Nothing)
            ' For example, stored -1 and running 13: the database gets 13, the numbers are then
            ' equal and the function returns True.
            If LKonfDB.ConfigNumber10 < 0 Then
                LKonfDB.ConfigNumber10 = LWersjaProgramuUruchomionaTeraz
                LKonfDB.WriteConfig(Nothing, Nothing)
            End If
            _WersjaProgramuUruchomiona = LKonfDB.ConfigNumber10
            ' For example, stored 12 and running 13 leads to the prompt. Stored 14 and running 13
            ' takes the older-build branch.
            If LKonfDB.ConfigNumber10 < LWersjaProgramuUruchomionaTeraz Then
                'Zdarzenie uruchomiono nowszą wersje programu - zapisujemy ją do bazy danych i nic nie robimy
                If MsgBox("Uwaga !!!" & Environment.NewLine & "Uruchomiono nowszą wersję programu. Wymagana jest aktualizacja programu na wszystkich stanowiskach. Czy kontynuować ?", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "Pytanie aktualizacja programu") = MsgBoxResult.Yes Then
                    LKonfDB.ConfigNumber10 = LWersjaProgramuUruchomionaTeraz
                    LKonfDB.WriteConfig(Nothing, Nothing)
                    _WersjaProgramuUruchomiona = LWersjaProgramuUruchomionaTeraz
                    LResult = True
                Else
                    If ZakonczOdRazuProgramJesliZlaWersja Then
                        ' DoEvents lets pending window messages run before End stops the process
                        ' at once. End skips form-closing events and any Finally blocks still
                        ' pending.
                        Application.DoEvents()
                        End
                    End If
                End If
            ElseIf LKonfDB.ConfigNumber10 > LWersjaProgramuUruchomionaTeraz Then
                If ProcToRunAfterOldVersion IsNot Nothing Then
                    ' The callback receives this instance as sender and Nothing as event
                    ' arguments, and the default message and web page are skipped.
                    ProcToRunAfterOldVersion(Me, Nothing)
                Else
                    MsgBox("Uwaga !!!" & Environment.NewLine & "Uruchomiono starszą wersję programu, niż ostatnio uruchamiana na innych stanowiskach  (wersja: " & LKonfDB.ConfigNumber10.ToString & ")." & Environment.NewLine & "Proszę dokonać aktualizacji programu. " & Environment.NewLine, MsgBoxStyle.Critical, "Stara wersja programu")
                    ' Opens the vendor's web page with the shell's default handler so the user can
                    ' fetch an update.
                    System.Diagnostics.Process.Start("https://www.vendor.example")
                End If
                If ZakonczOdRazuProgramJesliZlaWersja Then
                    Application.DoEvents()
                    End
                End If
            Else
                LResult = True
            End If
        End If
        Return LResult
    End Function

    ''' <summary>
    ''' Loads the licence from the web service. ReadLicenseDB first runs silently so the current
    ''' licence number and demo flag are known. The company tax id is then read and normalised. A
    ''' licensed, non-demo install queries by licence id; any other install asks the user for a
    ''' 6-character code and queries by tax id. The first returned row that validates and decodes is
    ''' saved to the database.
    ''' </summary>
    Public Function WczytajInternetLicenseDB(Optional SqlConn As SqlConnection = Nothing, Optional PokazInfo As Boolean = True) As Boolean 'pobiera dane o lizencji z serwera www
        Dim LResult As Boolean = False
        Dim sSql As String
        Dim dtNIP As New DataTable
        Dim dtLic As DataTable
        Dim TmpLicKod As String = ""
        Try
            If SqlConn IsNot Nothing Then
                LSqlConn = SqlConn
            ElseIf LSqlConn Is Nothing Then
                Return False
            End If
            ReadLicenseDB(Nothing, True)
            Dim LicCode As String = ""
            ' SerwisInsert chooses which table supplies the tax id. A missing or empty value
            ' returns False before any web request.
            If sql_Select(LSqlConn, True, dtNIP, If(SerwisInsert, "SELECT TOP 1 ISNULL (pd_LicNIP,'') as adr_NIP FROM dbo.pd__Podmiot ORDER BY p_Id", "SELECT TOP 1 adr_NIP FROM dbo.adr__Ewid WHERE adr_typAdresu=8 ORDER BY adr_Id"), "Błąd odczytu danych NIPu", Nothing, 1500, Nothing) AndAlso dtNIP.Rows.Count = 1 AndAlso Not IsDBNull(dtNIP.Rows(0)("adr_NIP")) AndAlso Not String.IsNullOrEmpty(dtNIP.Rows(0)("adr_NIP")) Then
                ' Spaces, dashes and "PL" are stripped, e.g. "PL 123-456-78-90" becomes
                ' "1234567890", so the value can match lic_NIP.
                LicCode = dtNIP.Rows(0)("adr_NIP").ToString.Replace(" ", "").Replace("-", "").Replace("PL", "")
            Else
                Return False
            End If
            dtNIP.Dispose()
            ' The query is sent as text to the web service by ReadWWWMySQLSelect, not run on
            ' LSqlConn.
            If LicencjaNumer > 0 AndAlso Not WersjaDemo Then 'jeśli nie jest to wersja DEMO
                sSql = "SELECT `lic_Id`, `lic_PrgId`, `lic_NIP`, `lic_WersjaUprawnien`, `lic_Kod`, `lic_Dane`, `lic_AboDt` FROM `Licenses` WHERE `lic_PrgId`=" & ProgramNumer.ToString & " AND lic_id =" & LicencjaNumer.ToString
            Else
                TmpLicKod = InputBox("Podaj otrzymany kod do wczytania licencji: ", "Pobranie licencji przez Internet", "")
                ' Line breaks, spaces, dashes and '>' are removed, e.g. "abc-12 3" becomes
                ' "abc123" and is accepted. Cancelling the InputBox gives an empty string, which
                ' fails the length test.
                TmpLicKod = TmpLicKod.Replace(vbLf, "").Replace(vbCr, "").Replace(" ", "").Replace("-", "").Replace(">", "").Trim
                If TmpLicKod.Length = 6 Then
                    sSql = "SELECT `lic_Id`, `lic_PrgId`, `lic_NIP`, `lic_WersjaUprawnien`, `lic_Kod`, `lic_Dane`, `lic_AboDt` FROM `Licenses` WHERE `lic_PrgId`=" & ProgramNumer.ToString & " AND lic_NIP =" & str2sqlQuot(LicCode.ToString, False)
                Else
                    blad("Błędny kod pobrania licencji", Nothing, Nothing, Nothing)
                    Return False
                End If
            End If

            dtLic = ReadWWWMySQLSelect(sSql)
            If dtLic IsNot Nothing AndAlso dtLic.Rows.Count > 0 Then
                Dim LLicDt1 As String = ""
                Dim LLicData As String = ""
                Dim LLicPrg As Integer = -1
                Dim LLicStr() As String = New String() {}
                Dim LLicNIP As String = ""
                Dim LLicDataWygas As DateTime = #1/1/1950#
                Dim LLicId As Integer = -1
                ' Built once before the loop and reused to persist whichever row is accepted.
                Dim KonfDB As New Konfiguracja_RALSAZA(LSqlConn, 6, _ProgramNumer, Nothing)
                For Each rw As DataRow In dtLic.Rows
                    ' A null or unparsable id or program number becomes -1, which fails the
                    ' greater-than-zero test below.
                    If IsDBNull(rw("lic_Id")) OrElse Not Integer.TryParse(rw("lic_Id"), LLicId) Then LLicId = -1
                    If IsDBNull(rw("lic_PrgId")) OrElse Not Integer.TryParse(rw("lic_PrgId"), LLicPrg) Then LLicPrg = -1
                    If Not IsDBNull(rw("lic_NIP")) AndAlso Not String.IsNullOrEmpty(rw("lic_NIP")) Then LLicNIP = rw("lic_NIP").ToString
                    ' lic_Dane is hex-decoded into the full licence text. lic_Kod and lic_AboDt
                    ' are hex-decoded and then passed through PassDeCodeLic.
                    If Not IsDBNull(rw("lic_Dane")) AndAlso Not String.IsNullOrEmpty(rw("lic_Dane")) Then LLicData = Hex2Str(rw("lic_Dane").ToString)
                    If Not IsDBNull(rw("lic_Kod")) AndAlso Not String.IsNullOrEmpty(rw("lic_Kod")) Then LLicDt1 = PassDeCodeLic(Hex2Str(rw("lic_Kod").ToString))
                    If Not IsDBNull(rw("lic_AboDt")) AndAlso Not String.IsNullOrEmpty(rw("lic_AboDt")) Then LLicDataWygas = Str2Date(PassDeCodeLic(Hex2Str(rw("lic_AboDt").ToString)), Str2DateEnum.BrakWyboru)
                    ' A row is considered only when every field is present and the expiry date is
                    ' later than the 1950 placeholder. The expiry date is not compared with the
                    ' current date.
                    If LLicId > 0 AndAlso LLicPrg > 0 AndAlso Not String.IsNullOrEmpty(LLicNIP) AndAlso Not String.IsNullOrEmpty(LLicData) AndAlso Not String.IsNullOrEmpty(LLicDt1) AndAlso LLicDataWygas > #1/1/1950# Then
                        LLicStr = LLicData.Split({NewLine(1)}, StringSplitOptions.None)
                        If LLicStr.Length > 3 AndAlso ProgramNumer = LLicPrg Then
                            ' Licensed installs match on licence id alone. All other installs need
                            ' both the tax id and the typed code to equal the row's values.
                            If (LicencjaNumer > 0 AndAlso Not WersjaDemo AndAlso LicencjaNumer = LLicId) OrElse (LLicNIP = LicCode AndAlso TmpLicKod = LLicDt1) Then
                                If DecodeLic(LLicStr) Then
                                    ' The version date becomes the current time because the
                                    ' licence came from no file.
                                    _LicencjaWersjaData = Date.Now
                                    LicenseData = LLicStr
                                    LicenseStatusOK = True
                                    ZapiszLicBazaDanych(KonfDB)
                                    If PokazInfo Then info("Wczytano licencję poprawnie" & NewLine(1) & "Proszę uruchomić program ponownie")
                                    LResult = True
                                    Exit For
                                End If
                            End If
                        End If
                    End If
                Next
            End If
            ' One generic message covers every case where no row was accepted, including an empty
            ' reply.
            If Not LResult AndAlso PokazInfo Then blad("Błąd pobrania licencji do programu", Nothing, Nothing, Nothing)
        Catch ex As Exception
            If PokazInfo Then blad("Błąd pobrania licencji do programu", ex, Nothing, Nothing)
            LResult = False
        End Try
        Return LResult
    End Function

    Public Sub DodajUruchomienieProceduryPoWykryciuStarejWersjiProgramu(AddressOfProcedure As EventHandler)
        ' Replaces any earlier callback; passing Nothing restores the built-in message.
        ProcToRunAfterOldVersion = AddressOfProcedure
    End Sub

    ''' <summary>
    ''' Lets the user pick a licence file, starting on the desktop. The file is passed to
    ''' ReadLicenseDB with WczytajPlikDB True, so it overrides the database copy and success depends
    ''' on that file decoding. Cancelling the dialog returns False with no message.
    ''' </summary>
    Public Function WybierzWczytajLicenseDB(Optional SqlConn As SqlConnection = Nothing) As Boolean
        Dim LResult As Boolean = False
        Dim openLic As New OpenFileDialog()
        Try
            If SqlConn IsNot Nothing Then
                LSqlConn = SqlConn
            ElseIf LSqlConn Is Nothing Then
                Return False
            End If
            openLic.InitialDirectory = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Desktop)
            openLic.Filter = "Plik licencji (*.lic)|*.lic|Wszystkie pliki (*.*)|*.*"
            openLic.FilterIndex = 1
            openLic.RestoreDirectory = True
            openLic.Title = "Wybierz plik licencji programu *.lic"
            If openLic.ShowDialog() = DialogResult.OK Then
                Dim LPliki As String = openLic.FileName
                If IO.File.Exists(LPliki) Then
                    If ReadLicenseDB(LSqlConn, True, LPliki, True) Then
                        info("Wczytano licencję poprawnie" & NewLine(1) & "Proszę uruchomić program ponownie")
                        LResult = True
                    Else
                        blad("Błąd wczytania licencji", Nothing, Nothing, Nothing)
                        LResult = False
                    End If
                Else
                    blad("Brak pliku z licencją", Nothing, Nothing, Nothing)
                    LResult = False
                End If
            End If
        Catch ex As Exception
            blad("Błąd wczytania pliku z licencją", ex, Nothing, Nothing)
            LResult = False
        End Try
        openLic.Dispose()
        Return LResult
    End Function

    ''' <summary>
    ''' Main load path, tried in order. First, when not forced, an in-memory licence newer than the
    ''' database timestamp is saved to the database. Second, a file with at least four lines that
    ''' decodes is adopted and saved, when loading is forced or the file is newer than the database
    ''' timestamp. Third, when not forced, a stored licence over 50 hex characters and dated after
    ''' 2005 is decoded. For example, a file written at 10:00 against a database at 09:00 wins.
    ''' </summary>
    Public Function ReadLicenseDB(Optional SQLConn As SqlConnection = Nothing, Optional PominInfo As Boolean = False, Optional PthLicDir As String = "", Optional WczytajPlikDB As Boolean = False) As Boolean
        Dim LResult As Boolean = False
        Dim iLicenseD As DateTime
        If SQLConn IsNot Nothing Then
            LSqlConn = SQLConn
        ElseIf LSqlConn Is Nothing Then
            Return False
        End If
        Dim LKonfDB As New Konfiguracja_RALSAZA(LSqlConn, 6, _ProgramNumer, Nothing)
        ' The build comparison runs before any licence is read and may end the process.
        If LWersjaProgramuUruchomionaTeraz > 0 AndAlso Not NieSprawdzajNowszejWersjiProgramu Then
            SprawdzCzyUruchomionoAktualnaWersjeProgramu()
        End If

        ' The file is read even when it ends up unused, because its line count feeds the final
        ' error test.
        Dim LLicenseData() As String = ReadFileLicense(iLicenseD, PthLicDir)
        Dim LLicenseDB = False
        If (Not WczytajPlikDB) AndAlso LicenseStatusOK AndAlso LicencjaWersjaData > LKonfDB.VDate1 Then
            ZapiszLicBazaDanych(LKonfDB)
        Else
            If LLicenseData.Length > 3 AndAlso (WczytajPlikDB OrElse iLicenseD > LKonfDB.VDate1) AndAlso DecodeLic(LLicenseData) Then
                _LicencjaWersjaData = iLicenseD
                LicenseData = LLicenseData
                LicenseStatusOK = True
                LLicenseDB = True
                ZapiszLicBazaDanych(LKonfDB)
            ElseIf (Not WczytajPlikDB) AndAlso Not String.IsNullOrEmpty(LKonfDB.VStrL8) AndAlso LKonfDB.VStrL8.Length > 50 AndAlso LKonfDB.VDate1 > #1/1/2005# Then
                ' Splitting on Chr(253) reverses the join done in ZapiszLicBazaDanych.
                LLicenseData = Hex2Str(LKonfDB.VStrL8).Split(Chr(253))
                If DecodeLic(LLicenseData) Then
                    ' A licence taken from the database keeps the database timestamp as its
                    ' version date and is not written back.
                    _LicencjaWersjaData = LKonfDB.VDate1
                    LicenseData = LLicenseData
                    LicenseStatusOK = True
                End If
            End If
        End If
        ' WersjaDemo defaults to True, so with no licence anywhere the result is True, meaning
        ' demo mode, unless loading was forced.
        If LicenseStatusOK OrElse WersjaDemo Then LResult = True
        If WczytajPlikDB AndAlso (Not LLicenseDB) Then LResult = False
        If LicenseStatusOK AndAlso Not _WersjaDemo And _WersjaUprawnien < _WersjaUprawnienMin Then
            ' A dialog result above 0 marks that a restart is required. The function still returns
            ' False.
            If Not PominInfo AndAlso RALSAZADemoInfo.DemoInfoMsgBox(LSqlConn, ProgramNumer, "<c>Wersja uprawnień zbyt niska aby uruchomić program.<cr><b>Należy wykupić aktualizację programu.</b>", False, True, False, False) > 0 Then
                _LicencjaZaktualizowanaWymaganyRestart = True
            End If
            LResult = False
        ElseIf (Not WczytajPlikDB) AndAlso (Not LicenseStatusOK) AndAlso LLicenseData.Length > 0 Then
            blad("Błędny plik licencji: nie od tego programu lub nie dla tej firmy", Nothing, Nothing, Nothing)
            LResult = False
        End If
        Return LResult
    End Function

    ''' <summary>
    ''' Posts the query text, cut to 2048 characters, as the SQLSel form field to the licence
    ''' service, using network credentials. The reply must be UTF-8 XML with exactly one Tabela
    ''' element holding Record elements. It becomes a DataTable of string columns named after the
    ''' first record's child elements. Nothing is returned on a network failure, a reply without the
    ''' declaration, a wrong Tabela count, a parse error or zero records.
    ''' </summary>
    Private Function ReadWWWMySQLSelect(sSql As String) As DataTable
        Dim LResult As DataTable = Nothing
        Dim Converter As New UTF8Encoding
        Dim reqparm As New System.Collections.Specialized.NameValueCollection
        Dim resultBytes As Byte()
        Dim resp As String
        Dim wbClient As System.Net.WebClient = New System.Net.WebClient

        Try
            wbClient.Credentials = New System.Net.NetworkCredential("<LICENSE_SERVICE_USER>", "<LICENSE_SERVICE_PASSWORD>")
            wbClient.Encoding = System.Text.Encoding.UTF8
            reqparm.Add("SQLSel", UTF8encode(Microsoft.VisualBasic.Left(sSql, 2048)))
            resultBytes = wbClient.UploadValues("https://lic.vendor.example/Lic/GetPrgLicRes.php", "POST", reqparm)
            resp = Converter.GetString(resultBytes)
        Catch ex As Exception
            MsgBox("Bład odczytu danych z serwera WWW. Opis błędu: " & ex.Message, vbExclamation, "Błąd")
            Return Nothing
        End Try

        ' The declaration is 38 characters long, so checking the first 39 tolerates one leading
        ' character before it. Quotes and lowercase utf-8 must match exactly.
        If Microsoft.VisualBasic.Left(resp, 39).Contains("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "utf-8" & Chr(34) & "?>") Then
            Dim xDoc As New Xml.XmlDocument
            ' With no resolver, LoadXml does not fetch external DTDs or entities.
            xDoc.XmlResolver = Nothing
            Dim iTbl As Xml.XmlNodeList
            Dim iRec As Xml.XmlNodeList
            Dim iRow As DataRow
            Try
                xDoc.LoadXml(resp)
                iTbl = xDoc.GetElementsByTagName("Tabela")
                If iTbl.Count = 1 Then
                    iRec = iTbl(0).SelectNodes("Record")
                    For Each rec As Xml.XmlNode In iRec
                        If LResult Is Nothing Then
                            LResult = New DataTable
                            ' Columns come only from the first record. A later record with an
                            ' extra element name throws when assigned, and the catch below returns
                            ' Nothing.
                            For Each vRec As Xml.XmlElement In rec.ChildNodes
                                LResult.Columns.Add(vRec.Name, Type.GetType("System.String"))
                            Next
                        End If
                        iRow = LResult.NewRow
                        For Each vRec As Xml.XmlElement In rec.ChildNodes
                            iRow(vRec.Name) = vRec.InnerText
                        Next
                        LResult.Rows.Add(iRow)
                    Next
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                MsgBox("Błąd analizy otrzymanych danych z serwera WWW. Opis Błedu: " & ex.Message, vbExclamation, "Błąd")
                Return Nothing
            End Try
        Else
            MsgBox("Błąd otrzymanych danych z serwera WWW." & Environment.NewLine & resp, vbExclamation, "Błąd")
            Return Nothing
        End If
        Return LResult
    End Function

    ''' <summary>
    ''' Encodes to UTF-8 bytes and decodes them with the same encoder. GetBytes adds no byte-order
    ''' mark, so ordinary text comes back unchanged, while unpaired surrogates come back as U+FFFD.
    ''' </summary>
    Shared Function UTF8encode(str As String) As String
        Dim Converter As New UTF8Encoding(True)
        Dim cnvBts() As Byte = Converter.GetBytes(str)
        Return Converter.GetString(cnvBts)
    End Function
End Class
