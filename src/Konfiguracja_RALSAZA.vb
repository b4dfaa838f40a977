' Stores per-program settings in one SQL Server table row, and uses one text slot of that row to
' hold the state of a date-limited trial. The constructor reads the row that matches a program id
' and a setting id. Before that it creates the table, or adds missing date columns, when needed,
' and then fills the typed fields. Callers change the properties and call WriteConfig, which
' inserts the row on first use and then updates every column inside a transaction. The two shared
' trial checks decode an expiry date and a last-seen date from a string slot, compare them with
' the server's current date, write the refreshed pair back, and report through ByRef flags and the
' return value whether full use is allowed.
Imports System.Data.SqlClient

Public Class Konfiguracja_RALSAZA

    ''' <summary>
    ''' Set to True only by the constructor once the table is usable; WriteConfig refuses to run
    ''' while it is False.
    ''' </summary>
    Private ReadOnly Pinitialized As Boolean = False
    ''' <summary>
    ''' Default connection for WriteConfig when none is passed, and the only connection
    ''' ConfigurationExists uses.
    ''' </summary>
    Private ReadOnly PMyConnection As SqlConnection = Nothing
    ''' <summary>
    ''' PrgId and KonfId together select the row: they form the WHERE clause of every read and are
    ''' written into konf_prgId and konf_konfId on insert.
    ''' </summary>
    Private ReadOnly PrgId As Integer = -1
    Private ReadOnly KonfId As Integer = -1
    ''' <summary>
    ''' Holds konf_id of the loaded row, or -1 while no row exists yet; -1 makes WriteConfig insert
    ''' a row before updating it.
    ''' </summary>
    Private RKonfId As Integer = -1

    ''' <summary>
    ''' Runs a ten-day trial check against one of ten string slots of the given configuration
    ''' object, chosen by DemoStringId from 1 to 10. The check runs only when Demo is True,
    ''' WersjaDoPisania is False and SprawdzNip rejects a fixed NIP. In every other case it just
    ''' hides the label and returns True. It returns False when the trial has ended, and on an
    ''' active trial it sets Demo to False. The refreshed state is saved through konf.WriteConfig,
    ''' so konf must be initialized.
    ''' </summary>
    Public Shared Function SprawdzWersjaDemo10dni(ByRef Demo As Boolean, WersjaDoPisania As Boolean, ByRef WersjaUprawnien As Integer, MySqlConn As SqlConnection,
                           Reg_Proj As String, konf As Konfiguracja_RALSAZA, DemoStringId As Integer, ControlWersjaDemo As Label) As Boolean

        Dim CurrentDateTime As Date
        Dim aktdt, demodt As Date
        Dim DecodeStr As String
        Dim ConfStr, wart As String
        Dim Bok As Boolean = True
        ConfStr = ""
        If Demo And Not WersjaDoPisania And Not SprawdzNip(MySqlConn, "1234563218", False, Nothing) Then
            ' A DemoStringId outside 1 to 10 leaves ConfStr empty, so the first-run branch below
            ' is taken, and the write further down stores nothing into any slot.
            Select Case DemoStringId
                Case 1 : ConfStr = konf.VStr1
                Case 2 : ConfStr = konf.VStr2
                Case 3 : ConfStr = konf.VStr3
                Case 4 : ConfStr = konf.VStr4
                Case 5 : ConfStr = konf.VStr5
                Case 6 : ConfStr = konf.VStr6
                Case 7 : ConfStr = konf.VStr7
                Case 8 : ConfStr = konf.VStrL8
                Case 9 : ConfStr = konf.VStrL9
                Case 10 : ConfStr = konf.VStrL10
            End Select
            If ControlWersjaDemo IsNot Nothing Then ControlWersjaDemo.Visible = True
            WersjaUprawnien = 999
            ' The server clock is read with GETDATE, so the comparison does not depend on the
            ' workstation date; the local clock is used only when that query fails.
            If sql_Select_Value(MySqlConn, True, CurrentDateTime, "SELECT GETDATE () as DT", "DT", Nothing, Nothing, 1500) = False Then
                CurrentDateTime = Date.Now
            End If
            ' Cut to midnight so that every comparison below is made by whole days.
            aktdt = New Date(CurrentDateTime.Year, CurrentDateTime.Month, CurrentDateTime.Day)
            ' An empty slot means no trial state has been stored yet. The expiry becomes the local
            ' Date.Today plus ten days, and the last-seen date equals today, so the rollback check
            ' below cannot fire on this first run. Example: a first run on day D stores expiry
            ' D+10.
            If String.IsNullOrEmpty(ConfStr) Then
                demodt = New Date(Date.Today.Year, Date.Today.Month, Date.Today.Day)
                demodt = demodt.AddDays(10)
                CurrentDateTime = aktdt
                info("Aktywowano próbną 10 dniową wersję testową programu " & Reg_Proj & vbNewLine &
                    "Po minięciu okresu testowego funkcjonalność programu zostanie ograniczona do pracy z podmiotem DEMO o NIP 111-11-11-111")
            Else
                ' A stored slot holds two encoded parts joined by Chr(253): the expiry first, then
                ' the last-seen date. A different number of parts, or a decoded text that is not a
                ' 10-character date, forces the fixed past sentinel expiry, which ends the trial.
                Dim Tabela() As String = ConfStr.Split(Chr(253))
                If Tabela.Length = 2 Then
                    wart = PassDeCode(Tabela(0))
                    If wart.Length <> 10 OrElse IsDate(wart) = False OrElse Date.TryParse(wart, demodt) = False Then
                        demodt = New Date(1980, 1, 1)
                    End If
                    wart = PassDeCode(Tabela(1))
                    ' When the last-seen part is bad, CurrentDateTime is reset to today so the
                    ' rollback message does not appear on top of the already forced sentinel.
                    If wart.Length <> 10 OrElse IsDate(wart) = False OrElse Date.TryParse(wart, CurrentDateTime) = False Then
                        demodt = New Date(1980, 1, 1)
                        CurrentDateTime = aktdt
                    End If
                Else
                    demodt = New Date(1980, 1, 1)
                    CurrentDateTime = aktdt
                End If
            End If

            ' Rollback check: a stored last-seen date later than today's server date means the
            ' clock went back. Example: stored last-seen D and today D-1 gives aktdt <
            ' CurrentDateTime, and the expiry becomes the sentinel. Stored D with today D passes.
            If aktdt < CurrentDateTime Then
                blad("Wykryto zmianę daty systemowej na wcześniejszą." & vbNewLine &
                                    "Wersja DEMO 10 dniowa została wyłączona !!!", Nothing, Nothing, Nothing)
                demodt = New Date(1980, 1, 1)
            End If

            ' The expiry and today's date are re-encoded and stored back, so each run moves the
            ' last-seen date forward. A sentinel expiry is written back too, so later runs also
            ' see an ended trial.
            DecodeStr = PassCode(Str2Date(demodt, Str2DateEnum.yyyymmdd)) & Chr(253) & PassCode(Str2Date(aktdt, Str2DateEnum.yyyymmdd))
            Select Case DemoStringId
                Case 1 : konf.VStr1 = DecodeStr
                Case 2 : konf.VStr2 = DecodeStr
                Case 3 : konf.VStr3 = DecodeStr
                Case 4 : konf.VStr4 = DecodeStr
                Case 5 : konf.VStr5 = DecodeStr
                Case 6 : konf.VStr6 = DecodeStr
                Case 7 : konf.VStr7 = DecodeStr
                Case 8 : konf.VStrL8 = DecodeStr
                Case 9 : konf.VStrL9 = DecodeStr
                Case 10 : konf.VStrL10 = DecodeStr
            End Select

            ' A failed save also forces the sentinel, so the trial cannot continue unless its
            ' state is stored.
            If Not konf.WriteConfig() Then demodt = New Date(1980, 1, 1)

            ' The comparison is inclusive: with an expiry of D+10, runs on days D through D+10
            ' pass and a run on D+11 fails.
            If demodt >= aktdt Then
                info("Uruchomiono wersję testową programu." & vbNewLine &
                                    "Program będzie działał bez ograniczeń do dnia: " & Str2Date(demodt, Str2DateEnum.yyyymmdd))
                Demo = False
            Else
                blad("Uruchomiono wersję DEMO programu. Minął 10 dniowy czas testowy." & vbNewLine &
                                    "Program bez ograniczeń działa tylko z podmiotem DEMO o numerze NIP 111-11-11-111", Nothing, Nothing, Nothing)
                Bok = False
            End If
            ' Or evaluates both SprawdzNip calls. Either match restores True and clears Demo even
            ' after the trial has ended, which overrides the decision above.
            If SprawdzNip(MySqlConn, "111-11-11-111", False, Nothing) Or SprawdzNip(MySqlConn, "123-456-32-18", False, Nothing) Then
                Bok = True
                Demo = False
            End If
        Else
            ' Outside the trial path only the label is hidden; Demo and WersjaUprawnien keep their
            ' incoming values and True is returned.
            If ControlWersjaDemo IsNot Nothing Then ControlWersjaDemo.Visible = False
        End If
        Return Bok
    End Function

    ''' <summary>
    ''' Runs a time-limited trial check whose state lives in string slot VStr7 of setting 6 for
    ''' ProgramId, loaded here rather than passed in. Unlike the ten-day check, it uses a
    ''' fifteen-day default period and an optional licence expiry taken from LicDemoData. It also
    ''' shows replaceable message templates through RALSAZADemoInfo.DemoInfoMsgBox and hands the
    ''' effective expiry back in LicDemoData. It returns False when the trial has ended or when the
    ''' first-run message box returns 1; on an active trial Demo becomes False.
    ''' </summary>
    Public Shared Function SprawdzWersjaDemoCzasowa(ProgramId As Integer, ByRef Demo As Boolean, WersjaDoPisania As Boolean, ByRef WersjaUprawnien As Integer, MySqlConn As SqlConnection,
                           Reg_Proj As String, ByRef LicDemoData As Date, LicenseId As Integer, ControlWersjaDemo As Label, LicNip As String, Optional NieWyswietlajInfoDemo As Boolean = False,
                           Optional InfoDemo14Dni As String = "<c><b>Aktywowano czasową wersję próbną programu <RegProj></b><cr>Wersja DEMO aktywna do dnia: <DemoData><cr>Po minięciu okresu testowego funkcjonalność programu zostanie ograniczona do pracy z podmiotem DEMO o NIP 111-11-11-111",
                           Optional InfoDemoTrwa As String = "<c><b>Uruchomiono wersję testową programu.</b><cr>Program będzie działał bez ograniczeń do dnia: <DemoData>",
                           Optional InfoDemoMinelo As String = "<c><b>Uruchomiono wersję DEMO programu. Minął czas testowy.</b><cr>Program bez ograniczeń działa tylko z podmiotem DEMO o numerze NIP 111-11-11-111") As Boolean

        Dim CurrentDateTime As Date
        Dim aktdt, demodt As Date
        Dim DecodeStr As String
        Dim ConfStr, wart As String
        Dim Bok As Boolean = True
        Dim Konfiguracja As Konfiguracja_RALSAZA

        ' Server date first, with the local clock only when the query fails; aktdt keeps just the
        ' day so that comparisons are by whole days.
        If sql_Select_Value(MySqlConn, True, CurrentDateTime, "SELECT GETDATE () as DT", "DT", Nothing, Nothing, 1500) = False Then CurrentDateTime = Date.Now
        aktdt = New Date(CurrentDateTime.Year, CurrentDateTime.Month, CurrentDateTime.Day)

        ' Set independently of the trial branch, so a writable version gets 9999 even when the
        ' trial code below is skipped.
        If WersjaDoPisania OrElse SprawdzNip(MySqlConn, "123-456-32-18", False, Nothing) Then WersjaUprawnien = 9999

        If Demo AndAlso WersjaDoPisania = False AndAlso SprawdzNip(MySqlConn, "123-456-32-18", False, Nothing) = False Then
            ' If the constructor cannot prepare the table, the object stays uninitialized and the
            ' WriteConfig below returns False, which forces the sentinel expiry.
            Konfiguracja = New Konfiguracja_RALSAZA(MySqlConn, 6, ProgramId)
            ConfStr = Konfiguracja.VStr7

            If ControlWersjaDemo IsNot Nothing Then ControlWersjaDemo.Visible = True

            WersjaUprawnien = 9999

            ' First run: the expiry defaults to the local date plus fifteen days. When LicenseId
            ' is 99999 and SprawdzNip accepts LicNip, the caller's LicDemoData is used as given
            ' instead.
            If String.IsNullOrEmpty(ConfStr) Then
                demodt = New Date(Date.Today.Year, Date.Today.Month, Date.Today.Day)

                If LicenseId = 99999 AndAlso SprawdzNip(MySqlConn, LicNip, False, Nothing) Then
                    demodt = LicDemoData
                Else
                    demodt = demodt.AddDays(15)
                End If
                ' Setting the last-seen date to today keeps the rollback check from firing on the
                ' first run.
                CurrentDateTime = aktdt

                ' The placeholders <RegProj> and <DemoData> are filled in before display. A result
                ' of 1 returns False at once, before anything is written, so the slot stays empty
                ' and the next run takes the first-run branch again.
                If RALSAZADemoInfo.DemoInfoMsgBox(MySqlConn, ProgramId, InfoDemo14Dni.Replace("<RegProj>", Reg_Proj).Replace("<DemoData>", dt2str(demodt, Daty2StrEnum.Dt2StrPolska)), False, True, False, False) = 1 Then Return False

            Else
                ' Same two-part layout as the ten-day check: an encoded expiry and an encoded
                ' last-seen date joined by Chr(253). Each must decode to a 10-character date, or
                ' the sentinel expiry is forced.
                Dim Tabela() As String = ConfStr.Split(Chr(253))
                If Tabela.Length = 2 Then
                    wart = PassDeCode(Tabela(0))
                    If wart.Length <> 10 OrElse IsDate(wart) = False OrElse Date.TryParse(wart, demodt) = False Then
                        demodt = New Date(1980, 1, 1)
                    End If
                    wart = PassDeCode(Tabela(1))
                    If wart.Length <> 10 OrElse IsDate(wart) = False OrElse Date.TryParse(wart, CurrentDateTime) = False Then
                        demodt = New Date(1980, 1, 1)
                        CurrentDateTime = aktdt
                    End If

                    ' The licence expiry replaces the stored one only when the stored one decoded
                    ' to a real date, so a sentinel set by damaged or rolled-back data is not
                    ' lifted by the licence.
                    If LicenseId = 99999 AndAlso demodt > New Date(1980, 1, 1) AndAlso SprawdzNip(MySqlConn, LicNip, False, Nothing) Then
                        demodt = LicDemoData
                    End If

                Else
                    demodt = New Date(1980, 1, 1)
                    CurrentDateTime = aktdt
                End If
            End If

            ' A server date earlier than the stored last-seen date disables the trial. Because the
            ' sentinel is written back below, later runs also see an ended trial.
            If aktdt < CurrentDateTime Then
                blad("Wykryto zmianę daty systemowej na wcześniejszą." & vbNewLine &
                                    "Wersja DEMO czasowa została wyłączona !!!", Nothing, Nothing, Nothing)
                demodt = New Date(1980, 1, 1)
            End If

            ' Both dates are formatted with dt2str in the Polish format before encoding, and the
            ' stored pair is the current expiry plus today.
            DecodeStr = PassCode(dt2str(demodt, Daty2StrEnum.Dt2StrPolska)) & Chr(253) & PassCode(dt2str(aktdt, Daty2StrEnum.Dt2StrPolska))
            Konfiguracja.VStr7 = DecodeStr
            ' A failed save forces the sentinel, so an active trial is reported only when its
            ' state was stored.
            If Konfiguracja.WriteConfig() = False Then demodt = New Date(1980, 1, 1)

            ' The comparison is inclusive, so an expiry of D+15 still passes on day D+15.
            ' NieWyswietlajInfoDemo suppresses only this message; the expired message below is
            ' always shown.
            If demodt >= aktdt Then
                If NieWyswietlajInfoDemo = False Then RALSAZADemoInfo.DemoInfoMsgBox(MySqlConn, ProgramId, InfoDemoTrwa.Replace("<DemoData>", dt2str(demodt, Daty2StrEnum.Dt2StrPolska)), True, True, False, False)
                Demo = False
            Else
                RALSAZADemoInfo.DemoInfoMsgBox(MySqlConn, ProgramId, InfoDemoMinelo, True, True, False, False)
                Bok = False
            End If

            ' The caller receives the effective expiry, which is the sentinel whenever the trial
            ' was disabled.
            LicDemoData = demodt

            ' A match on this NIP restores True and clears Demo after the expiry decision.
            If SprawdzNip(MySqlConn, "111-11-11-111", False, Nothing) Then
                Bok = True
                Demo = False
            End If
        Else
            ' Without a trial, Demo is cleared and LicDemoData gets a far-future date, so any
            ' comparison against it finds no expiry.
            Demo = False
            LicDemoData = New Date(2099, 12, 31)
            If ControlWersjaDemo IsNot Nothing Then ControlWersjaDemo.Visible = False
        End If
        Return Bok
    End Function

    ''' <summary>
    ''' True until a row has been loaded by rewrite_values or saved by WriteConfig.
    ''' </summary>
    Private _DefaultData As Boolean = True
    ''' <summary>
    ''' The typed fields mirror the konf_* columns one to one. Their initializers are the values a
    ''' brand-new row receives, because the first WriteConfig inserts only the keys and then updates
    ''' every column from these fields.
    ''' </summary>
    Private _VBool1 As Boolean = False
    Private _VBool2 As Boolean = False
    Private _VBool3 As Boolean = False
    Private _VBool4 As Boolean = False
    Private _VBool5 As Boolean = False
    Private _VBool6 As Boolean = False
    Private _VBool7 As Boolean = False
    Private _VBool8 As Boolean = False
    Private _VBool9 As Boolean = False
    Private _VBool10 As Boolean = False
    Private _VStr1 As String = ""
    Private _VStr2 As String = ""
    Private _VStr3 As String = ""
    Private _VStr4 As String = ""
    Private _VStr5 As String = ""
    Private _VStr6 As String = ""
    Private _VStr7 As String = ""
    Private _VStrL8 As String = ""
    Private _VStrL9 As String = ""
    Private _VStrL10 As String = ""
    ''' <summary>
    ''' -65535 marks an unset number. rewrite_values maps NULL back to this value, while WriteConfig
    ''' writes it as an ordinary number, not as NULL.
    ''' </summary>
    Private _ConfigNumber1 As Integer = -65535
    Private _ConfigNumber2 As Integer = -65535
    Private _ConfigNumber3 As Integer = -65535
    Private _ConfigNumber4 As Integer = -65535
    Private _ConfigNumber5 As Integer = -65535
    Private _ConfigNumber6 As Integer = -65535
    Private _ConfigNumber7 As Integer = -65535
    Private _ConfigNumber8 As Integer = -65535
    Private _ConfigNumber9 As Integer = -65535
    Private _ConfigNumber10 As Integer = -65535
    ''' <summary>
    ''' The same -65535 marker is used for the money slots and is saved as a normal Money value.
    ''' </summary>
    Private _VMoney1 As Decimal = -65535
    Private _VMoney2 As Decimal = -65535
    Private _VMoney3 As Decimal = -65535
    Private _VMoney4 As Decimal = -65535
    Private _VMoney5 As Decimal = -65535
    ''' <summary>
    ''' The default date counts as unset: WriteConfig sends NULL for any date not later than it, and
    ''' rewrite_values turns NULL back into it, so an unset date survives a save and reload.
    ''' </summary>
    Private _VDate1 As Date = New Date(1800, 1, 1)
    Private _VDate2 As Date = New Date(1800, 1, 1)
    Private _VDate3 As Date = New Date(1800, 1, 1)
    Private _VDate4 As Date = New Date(1800, 1, 1)
    Private _VDate5 As Date = New Date(1800, 1, 1)

    ''' <summary>
    ''' Callers may set it, but WriteConfig after a successful save and rewrite_values after loading
    ''' both overwrite it with False.
    ''' </summary>
    Public Property DefaultData() As Boolean
        Set(ByVal value As Boolean)
            Me._DefaultData = value
        End Set
        Get
            Return _DefaultData
        End Get
    End Property
    ''' <summary>
    ''' VBool1 to VBool10 are saved into the bit columns konf_bool1 to konf_bool10 as a literal 1 or
    ''' 0 in the UPDATE text.
    ''' </summary>
    Public Property VBool1() As Boolean
        Set(ByVal value As Boolean)
            Me._VBool1 = value
        End Set
        Get
            Return _VBool1
        End Get
    End Property
    Public Property VBool2() As Boolean
        Set(ByVal value As Boolean)
            Me._VBool2 = value
        End Set
        Get
            Return _VBool2
        End Get
    End Property
    Public Property VBool3() As Boolean
        Set(ByVal value As Boolean)
            Me._VBool3 = value
        End Set
        Get
            Return _VBool3
        End Get
    End Property
    Public Property VBool4() As Boolean
        Set(ByVal value As Boolean)
            Me._VBool4 = value
        End Set
        Get
            Return _VBool4
        End Get
    End Property
    Public Property VBool5() As Boolean
        Set(ByVal value As Boolean)
            Me._VBool5 = value
        End Set
        Get
            Return _VBool5
        End Get
    End Property
    Public Property VBool6() As Boolean
        Set(ByVal value As Boolean)
            Me._VBool6 = value
        End Set
        Get
            Return _VBool6
        End Get
    End Property
    Public Property VBool7() As Boolean
        Set(ByVal value As Boolean)
            Me._VBool7 = value
        End Set
        Get
            Return _VBool7
        End Get
    End Property
    Public Property VBool8() As Boolean
        Set(ByVal value As Boolean)
            Me._VBool8 = value
        End Set
        Get
            Return _VBool8
        End Get
    End Property
    Public Property VBool9() As Boolean
        Set(ByVal value As Boolean)
            Me._VBool9 = value
        End Set
        Get
            Return _VBool9
        End Get
    End Property
    Public Property VBool10() As Boolean
        Set(ByVal value As Boolean)
            Me._VBool10 = value
        End Set
        Get
            Return _VBool10
        End Get
    End Property

    ''' <summary>
    ''' VStr1 to VStr7 are trimmed and cut to 255 characters when saved, and VStrL8 to VStrL10 to
    ''' 5000. Example: a 300-character value keeps its first 255 characters after trimming.
    ''' </summary>
    Public Property VStr1() As String
        Set(ByVal value As String)
            Me._VStr1 = value
        End Set
        Get
            Return _VStr1
        End Get
    End Property
    Public Property VStr2() As String
        Set(ByVal value As String)
            Me._VStr2 = value
        End Set
        Get
            Return _VStr2
        End Get
    End Property
    Public Property VStr3() As String
        Set(ByVal value As String)
            Me._VStr3 = value
        End Set
        Get
            Return _VStr3
        End Get
    End Property
    Public Property VStr4() As String
        Set(ByVal value As String)
            Me._VStr4 = value
        End Set
        Get
            Return _VStr4
        End Get
    End Property
    Public Property VStr5() As String
        Set(ByVal value As String)
            Me._VStr5 = value
        End Set
        Get
            Return _VStr5
        End Get
    End Property
    Public Property VStr6() As String
        Set(ByVal value As String)
            Me._VStr6 = value
        End Set
        Get
            Return _VStr6
        End Get
    End Property
    ''' <summary>
    ''' VStr7 is the slot in which SprawdzWersjaDemoCzasowa keeps its encoded trial state; the
    ''' ten-day check may use any of the ten string slots.
    ''' </summary>
    Public Property VStr7() As String
        Set(ByVal value As String)
            Me._VStr7 = value
        End Set
        Get
            Return _VStr7
        End Get
    End Property

    Public Property VStrL8() As String
        Set(ByVal value As String)
            Me._VStrL8 = value
        End Set
        Get
            Return _VStrL8
        End Get
    End Property
    Public Property VStrL9() As String
        Set(ByVal value As String)
            Me._VStrL9 = value
        End Set
        Get
            Return _VStrL9
        End Get
    End Property
    Public Property VStrL10() As String
        Set(ByVal value As String)
            Me._VStrL10 = value
        End Set
        Get
            Return _VStrL10
        End Get
    End Property

    ''' <summary>
    ''' ConfigNumber1 to ConfigNumber10 are written into konf_int1 to konf_int10 as literal numbers
    ''' in the UPDATE text.
    ''' </summary>
    Public Property ConfigNumber1() As Integer
        Set(ByVal value As Integer)
            Me._ConfigNumber1 = value
        End Set
        Get
            Return _ConfigNumber1
        End Get
    End Property
    Public Property ConfigNumber2() As Integer
        Set(ByVal value As Integer)
            Me._ConfigNumber2 = value
        End Set
        Get
            Return _ConfigNumber2
        End Get
    End Property
    Public Property ConfigNumber3() As Integer
        Set(ByVal value As Integer)
            Me._ConfigNumber3 = value
        End Set
        Get
            Return _ConfigNumber3
        End Get
    End Property
    Public Property ConfigNumber4() As Integer
        Set(ByVal value As Integer)
            Me._ConfigNumber4 = value
        End Set
        Get
            Return _ConfigNumber4
        End Get
    End Property
    Public Property ConfigNumber5() As Integer
        Set(ByVal value As Integer)
            Me._ConfigNumber5 = value
        End Set
        Get
            Return _ConfigNumber5
        End Get
    End Property
    Public Property ConfigNumber6() As Integer
        Set(ByVal value As Integer)
            Me._ConfigNumber6 = value
        End Set
        Get
            Return _ConfigNumber6
        End Get
    End Property
    Public Property ConfigNumber7() As Integer
        Set(ByVal value As Integer)
            Me._ConfigNumber7 = value
        End Set
        Get
            Return _ConfigNumber7
        End Get
    End Property
    Public Property ConfigNumber8() As Integer
        Set(ByVal value As Integer)
            Me._ConfigNumber8 = value
        End Set
        Get
            Return _ConfigNumber8
        End Get
    End Property
    Public Property ConfigNumber9() As Integer
        Set(ByVal value As Integer)
            Me._ConfigNumber9 = value
        End Set
        Get
            Return _ConfigNumber9
        End Get
    End Property
    Public Property ConfigNumber10() As Integer
        Set(ByVal value As Integer)
            Me._ConfigNumber10 = value
        End Set
        Get
            Return _ConfigNumber10
        End Get
    End Property

    ''' <summary>
    ''' Saved through SqlDbType.Money parameters into the money columns.
    ''' </summary>
    Public Property VMoney1() As Decimal
        Set(ByVal value As Decimal)
            Me._VMoney1 = value
        End Set
        Get
            Return _VMoney1
        End Get
    End Property
    Public Property VMoney2() As Decimal
        Set(ByVal value As Decimal)
            Me._VMoney2 = value
        End Set
        Get
            Return _VMoney2
        End Get
    End Property
    Public Property VMoney3() As Decimal
        Set(ByVal value As Decimal)
            Me._VMoney3 = value
        End Set
        Get
            Return _VMoney3
        End Get
    End Property
    Public Property VMoney4() As Decimal
        Set(ByVal value As Decimal)
            Me._VMoney4 = value
        End Set
        Get
            Return _VMoney4
        End Get
    End Property
    Public Property VMoney5() As Decimal
        Set(ByVal value As Decimal)
            Me._VMoney5 = value
        End Set
        Get
            Return _VMoney5
        End Get
    End Property

    ''' <summary>
    ''' Saved as DateTime parameters, or as NULL when not later than the default date.
    ''' </summary>
    Public Property VDate1() As Date
        Set(ByVal value As Date)
            Me._VDate1 = value
        End Set
        Get
            Return _VDate1
        End Get
    End Property
    Public Property VDate2() As Date
        Set(ByVal value As Date)
            Me._VDate2 = value
        End Set
        Get
            Return _VDate2
        End Get
    End Property
    Public Property VDate3() As Date
        Set(ByVal value As Date)
            Me._VDate3 = value
        End Set
        Get
            Return _VDate3
        End Get
    End Property
    Public Property VDate4() As Date
        Set(ByVal value As Date)
            Me._VDate4 = value
        End Set
        Get
            Return _VDate4
        End Get
    End Property
    Public Property VDate5() As Date
        Set(ByVal value As Date)
            Me._VDate5 = value
        End Set
        Get
            Return _VDate5
        End Get
    End Property

    ''' <summary>
    ''' Saves every field into the row for PrgId and KonfId, and returns True only when all steps
    ''' succeed. It returns False at once if the object is uninitialized. An optional connection
    ''' replaces PMyConnection. With a caller transaction, every command joins it and commit or
    ''' rollback is left to the caller; otherwise the method opens, commits or rolls back its own
    ''' transaction. On success DefaultData becomes False.
    ''' </summary>
    Public Function WriteConfig(Optional SQLConnection As SqlConnection = Nothing, Optional transSQL As SqlTransaction = Nothing) As Boolean
        Dim RetBool As Boolean = True
        Dim tmpRKonfId As Integer

        If Pinitialized = False Then Return False

        Dim mycon As SqlConnection
        If SQLConnection Is Nothing Then
            mycon = Me.PMyConnection
        Else
            mycon = SQLConnection
        End If

        ' Kept so that a failed save can restore the previous RKonfId; the next attempt then
        ' inserts again instead of updating a row that was rolled back.
        tmpRKonfId = RKonfId
        Dim tmptrans As SqlTransaction

        If transSQL Is Nothing Then
            Try
                tmptrans = mycon.BeginTransaction
            Catch ex As Exception
                blad("Błąd rozpoczęcia transakcji SQL", ex, Nothing, Nothing)
                Return False
            End Try
        Else
            tmptrans = transSQL
        End If

        ' First save: tbl_insIdent_max_id supplies the new key inside the same transaction, and a
        ' result of 0 or less counts as failure. Only the key columns are inserted; the UPDATE
        ' that follows fills every other column.
        If Me.RKonfId = -1 Then
            Dim tmpint As Integer = tbl_insIdent_max_id(mycon, "ralsaza_konfiguracja", 1, tmptrans)
            If tmpint > 0 Then
                If sql_Exec(mycon, True, "INSERT INTO ralsaza_konfiguracja (konf_id, konf_prgId, konf_konfId) VALUES (" & tmpint.ToString & "," & Me.PrgId.ToString & "," & Me.KonfId.ToString & ")",
                        "Błąd dodania konfiguracji programu", tmptrans, Nothing, 1500) Then
                    ' Set before the UPDATE because the UPDATE's WHERE clause is built from
                    ' RKonfId.
                    Me.RKonfId = tmpint
                Else
                    RetBool = False
                End If
            Else
                RetBool = False
            End If
        End If

        If RetBool Then
            Dim MySQLupdate As String
            ' Numbers and booleans are placed in the statement text, while strings, money and
            ' dates go through parameters. The WHERE clause matches both konf_id and konf_prgId.
            MySQLupdate = "UPDATE dbo.ralsaza_konfiguracja SET konf_int1=" & Me.ConfigNumber1.ToString & ", konf_int2=" & Me.ConfigNumber2.ToString & ", konf_int3=" & Me.ConfigNumber3.ToString & ", konf_int4=" & Me.ConfigNumber4.ToString & ", " &
                "konf_int5=" & Me.ConfigNumber5.ToString & ", konf_int6=" & Me.ConfigNumber6.ToString & ", konf_int7=" & Me.ConfigNumber7.ToString & ", konf_int8=" & Me.ConfigNumber8.ToString & ", " &
                "konf_int9=" & Me.ConfigNumber9.ToString & ", konf_int10=" & Me.ConfigNumber10.ToString & ", "
            MySQLupdate += " konf_bool1=" & IIf(Me.VBool1, "1", "0") & ", konf_bool2=" & IIf(Me.VBool2, "1", "0") & ", konf_bool3=" & IIf(Me.VBool3, "1", "0") & ", " &
                "konf_bool4=" & IIf(Me.VBool4, "1", "0") & ", konf_bool5=" & IIf(Me.VBool5, "1", "0") & ", "
            MySQLupdate += " konf_bool6=" & IIf(Me.VBool6, "1", "0") & ", " &
                "konf_bool7=" & IIf(Me.VBool7, "1", "0") & ", konf_bool8=" & IIf(Me.VBool8, "1", "0") & ", konf_bool9=" & IIf(Me.VBool9, "1", "0") & ", " &
                "konf_bool10=" & IIf(Me.VBool10, "1", "0") & ", "
            MySQLupdate += " konf_money1=@vm1, konf_money2=@vm2, konf_money3=@vm3, konf_money4=@vm4, konf_money5=@vm5, " &
                "konf_date1=@vd1, konf_date2=@vd2, konf_date3=@vd3, konf_date4=@vd4, konf_date5=@vd5, "
            MySQLupdate += " konf_str1=@vc1, konf_str2=@vc2, konf_str3=@vc3, konf_str4=@vc4, konf_str5=@vc5, konf_str6=@vc6, konf_str7=@vc7, " &
                "konf_strL8=@vc8, konf_strL9=@vc9, konf_strL10=@vc10 WHERE konf_id=" & RKonfId.ToString & " AND konf_prgId=" & Me.PrgId.ToString

            Try
                Dim mycom As New SqlCommand
                ' Each string is trimmed first and then cut to its column width: 255 for slots 1
                ' to 7 and 5000 for the L slots.
                mycom.Parameters.Add("@vc1", SqlDbType.VarChar).Value = Microsoft.VisualBasic.Left(Me.VStr1.Trim, 255)
                mycom.Parameters.Add("@vc2", SqlDbType.VarChar).Value = Microsoft.VisualBasic.Left(Me.VStr2.Trim, 255)
                mycom.Parameters.Add("@vc3", SqlDbType.VarChar).Value = Microsoft.VisualBasic.Left(Me.VStr3.Trim, 255)
                mycom.Parameters.Add("@vc4", SqlDbType.VarChar).Value = Microsoft.VisualBasic.Left(Me.VStr4.Trim, 255)
                mycom.Parameters.Add("@vc5", SqlDbType.VarChar).Value = Microsoft.VisualBasic.Left(Me.VStr5.Trim, 255)
                mycom.Parameters.Add("@vc6", SqlDbType.VarChar).Value = Microsoft.VisualBasic.Left(Me.VStr6.Trim, 255)
                mycom.Parameters.Add("@vc7", SqlDbType.VarChar).Value = Microsoft.VisualBasic.Left(Me.VStr7.Trim, 255)
                mycom.Parameters.Add("@vc8", SqlDbType.VarChar).Value = Microsoft.VisualBasic.Left(Me.VStrL8.Trim, 5000)
                mycom.Parameters.Add("@vc9", SqlDbType.VarChar).Value = Microsoft.VisualBasic.Left(Me.VStrL9.Trim, 5000)
                mycom.Parameters.Add("@vc10", SqlDbType.VarChar).Value = Microsoft.VisualBasic.Left(Me.VStrL10.Trim, 5000)

                mycom.Parameters.Add("@vm1", SqlDbType.Money).Value = Me.VMoney1
                mycom.Parameters.Add("@vm2", SqlDbType.Money).Value = Me.VMoney2
                mycom.Parameters.Add("@vm3", SqlDbType.Money).Value = Me.VMoney3
                mycom.Parameters.Add("@vm4", SqlDbType.Money).Value = Me.VMoney4
                mycom.Parameters.Add("@vm5", SqlDbType.Money).Value = Me.VMoney5

                ' A date not later than the default date means unset and is stored as NULL.
                mycom.Parameters.Add("@vd1", SqlDbType.DateTime).Value = If(Me.VDate1 > New Date(1800, 1, 1), Me.VDate1, DBNull.Value)
                mycom.Parameters.Add("@vd2", SqlDbType.DateTime).Value = If(Me.VDate2 > New Date(1800, 1, 1), Me.VDate2, DBNull.Value)
                mycom.Parameters.Add("@vd3", SqlDbType.DateTime).Value = If(Me.VDate3 > New Date(1800, 1, 1), Me.VDate3, DBNull.Value)
                mycom.Parameters.Add("@vd4", SqlDbType.DateTime).Value = If(Me.VDate4 > New Date(1800, 1, 1), Me.VDate4, DBNull.Value)
                mycom.Parameters.Add("@vd5", SqlDbType.DateTime).Value = If(Me.VDate5 > New Date(1800, 1, 1), Me.VDate5, DBNull.Value)

                ' ADO.NET requires a command on a connection with an open transaction to be
                ' enlisted in it, and this also keeps the UPDATE in the same unit as the insert.
                mycom.Transaction = tmptrans
                mycom.Connection = mycon
                mycom.CommandTimeout = 1800
                mycom.CommandType = CommandType.Text
                mycom.CommandText = MySQLupdate
                mycom.ExecuteNonQuery()
                mycom.Dispose()
            Catch ex As Exception
                blad("Błąd zapisu konfiguracji SQL", ex, Nothing, Nothing)
                RetBool = False
            End Try
        End If

        ' Commit or rollback happens only for a transaction opened here. On failure RKonfId is
        ' restored, so the next call retries the insert.
        Try
            If RetBool Then
                If transSQL Is Nothing Then tmptrans.Commit()
                Me.DefaultData = False
            Else
                Me.RKonfId = tmpRKonfId
                If transSQL Is Nothing Then tmptrans.Rollback()
            End If
        Catch ex As Exception
            ' An exception while committing or rolling back turns the result into False.
            RetBool = False
        End Try
        Return RetBool
    End Function

    ''' <summary>
    ''' True only when the SELECT succeeds and returns at least one row for PrgId and KonfId; a
    ''' failed query also gives False.
    ''' </summary>
    Public Function ConfigurationExists(Optional sqlTrans As SqlTransaction = Nothing) As Boolean
        Dim result As Boolean = False
        Dim tbl As New DataTable

        If sql_Select(PMyConnection, True, tbl, "SELECT *, konf_bool9 as tmp1 FROM dbo.ralsaza_konfiguracja WHERE konf_prgId=" & PrgId.ToString & " and konf_konfId=" & KonfId.ToString,
                        Nothing, sqlTrans, 1500, Nothing) Then
            If tbl.Rows.Count >= 1 Then result = True
        End If

        Return result
    End Function

    ''' <summary>
    ''' Adds the five nullable date columns, each ALTER followed by a LOCK_ESCALATION setting, as
    ''' one batch sent through sql_Exec. It returns that result; an exception rolls back and returns
    ''' False. Commit and rollback happen only when the method opened the transaction itself.
    ''' </summary>
    Private Function UpgradeTableData(pMyConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Boolean
        Dim StrTab(9) As String
        Dim BoolStr As Boolean
        Dim tmptrans As SqlTransaction

        If sqlTrans Is Nothing Then
            Try
                tmptrans = pMyConn.BeginTransaction
            Catch ex As Exception
                blad("Błąd rozpoczęcia transakcji SQL", ex, Nothing, Nothing)
                Return False
            End Try
        Else
            tmptrans = sqlTrans
        End If

        Try
            StrTab(0) = "ALTER TABLE dbo.ralsaza_konfiguracja ADD konf_date1 datetime NULL"
            StrTab(1) = "ALTER TABLE dbo.ralsaza_konfiguracja SET (LOCK_ESCALATION = TABLE)"
            StrTab(2) = "ALTER TABLE dbo.ralsaza_konfiguracja ADD konf_date2 datetime NULL"
            StrTab(3) = "ALTER TABLE dbo.ralsaza_konfiguracja SET (LOCK_ESCALATION = TABLE)"
            StrTab(4) = "ALTER TABLE dbo.ralsaza_konfiguracja ADD konf_date3 datetime NULL"
            StrTab(5) = "ALTER TABLE dbo.ralsaza_konfiguracja SET (LOCK_ESCALATION = TABLE)"
            StrTab(6) = "ALTER TABLE dbo.ralsaza_konfiguracja ADD konf_date4 datetime NULL"
            StrTab(7) = "ALTER TABLE dbo.ralsaza_konfiguracja SET (LOCK_ESCALATION = TABLE)"
            StrTab(8) = "ALTER TABLE dbo.ralsaza_konfiguracja ADD konf_date5 datetime NULL"
            StrTab(9) = "ALTER TABLE dbo.ralsaza_konfiguracja SET (LOCK_ESCALATION = TABLE)"
            BoolStr = sql_Exec(pMyConn, True, StrTab, Nothing, tmptrans, Nothing, 1500)
            If BoolStr Then
                If sqlTrans Is Nothing AndAlso tmptrans IsNot Nothing Then tmptrans.Commit()
            Else
                If sqlTrans Is Nothing AndAlso tmptrans IsNot Nothing Then tmptrans.Rollback()
            End If
        Catch ex As Exception
            ' A failure of the rollback itself is ignored, so the method still returns False.
            Try
                If sqlTrans Is Nothing AndAlso tmptrans IsNot Nothing Then tmptrans.Rollback()
            Catch ex2 As Exception
            End Try
            BoolStr = False
        End Try
        Return BoolStr
    End Function

    ''' <summary>
    ''' Loads the configuration row for IdProgram and IdParam, preparing the table first when
    ''' needed. A failed first SELECT is treated as a missing table and runs init_KonfigTable. With
    ''' no matching row, the object starts from its field defaults and RKonfId -1, so the first
    ''' WriteConfig inserts the row.
    ''' </summary>
    Public Sub New(pMyConn As SqlConnection, IdParam As Integer, IdProgram As Integer, Optional sqlTrans As SqlTransaction = Nothing)
        Dim tbl As New DataTable
        Dim tbl2 As New DataTable

        If sql_Select(pMyConn, True, tbl, "SELECT *, konf_bool9 as tmp1 FROM dbo.ralsaza_konfiguracja WHERE konf_prgId=" & IdProgram.ToString & " AND konf_konfId=" & IdParam.ToString,
                        Nothing, sqlTrans, 1500, Nothing) = True Then
            ' The probe fails when konf_date1 or konf_date5 is not a column. In that case
            ' UpgradeTableData adds the columns and the row is read again; if either step fails,
            ' the object stays uninitialized.
            If sql_Select(pMyConn, True, tbl2, "SELECT TOP 1 konf_date1, konf_date5 FROM dbo.ralsaza_konfiguracja",
                          Nothing, sqlTrans, 1500, Nothing) = False Then
                If UpgradeTableData(pMyConn, sqlTrans) = False OrElse sql_Select(pMyConn, True, tbl, "SELECT *, konf_bool9 as tmp1 FROM dbo.ralsaza_konfiguracja WHERE konf_prgId=" & IdProgram.ToString & " AND konf_konfId=" & IdParam.ToString,
                            Nothing, sqlTrans, 1500, Nothing) = False Then
                    Me.Pinitialized = False
                    Exit Sub
                End If
            End If
            ' No matching row: the field defaults stay, and RKonfId -1 makes the first WriteConfig
            ' insert the row.
            If tbl.Rows.Count < 1 Then
                Me.PMyConnection = pMyConn
                Me.Pinitialized = True
                Me.PrgId = IdProgram
                Me.KonfId = IdParam
                Me.RKonfId = -1
            Else
                Me.PrgId = IdProgram
                Me.KonfId = IdParam
                Me.PMyConnection = pMyConn
                Me.Pinitialized = True
                ' rewrite_values copies only the first returned row; any further matching rows are
                ' ignored.
                Me.rewrite_values(tbl)
            End If
        Else
            ' The table is built from scratch. If that fails, the object is left with no
            ' connection and ids of -1, and WriteConfig returns False.
            If Me.init_KonfigTable(pMyConn, sqlTrans) = True Then
                Me.PMyConnection = pMyConn
                Me.Pinitialized = True
                Me.PrgId = IdProgram
                Me.KonfId = IdParam
                Me.RKonfId = -1
            Else
                Me.PMyConnection = Nothing
                Me.Pinitialized = False
                Me.PrgId = -1
                Me.KonfId = -1
                Me.RKonfId = -1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies the first row into the properties, mapping each NULL to the field's unset value:
    ''' -65535, an empty string, False or the default date. It sets DefaultData to False and RKonfId
    ''' to the row's key, so later WriteConfig calls update instead of insert. An empty table leaves
    ''' everything unchanged.
    ''' </summary>
    Private Sub rewrite_values(ByVal dt As DataTable)
        If dt.Rows.Count <= 0 Then Exit Sub
        Dim dr As DataRow = dt.Rows(0)
        Me.DefaultData = False
        RKonfId = dr.Item("konf_id")
        ConfigNumber1 = If(IsDBNull(dr.Item("konf_int1")), -65535, dr.Item("konf_int1"))
        ConfigNumber2 = If(IsDBNull(dr.Item("konf_int2")), -65535, dr.Item("konf_int2"))
        ConfigNumber3 = If(IsDBNull(dr.Item("konf_int3")), -65535, dr.Item("konf_int3"))
        ConfigNumber4 = If(IsDBNull(dr.Item("konf_int4")), -65535, dr.Item("konf_int4"))
        ConfigNumber5 = If(IsDBNull(dr.Item("konf_int5")), -65535, dr.Item("konf_int5"))
        ConfigNumber6 = If(IsDBNull(dr.Item("konf_int6")), -65535, dr.Item("konf_int6"))
        ConfigNumber7 = If(IsDBNull(dr.Item("konf_int7")), -65535, dr.Item("konf_int7"))
        ConfigNumber8 = If(IsDBNull(dr.Item("konf_int8")), -65535, dr.Item("konf_int8"))
        ConfigNumber9 = If(IsDBNull(dr.Item("konf_int9")), -65535, dr.Item("konf_int9"))
        ConfigNumber10 = If(IsDBNull(dr.Item("konf_int10")), -65535, dr.Item("konf_int10"))

        VStr1 = If(IsDBNull(dr.Item("konf_str1")), "", dr.Item("konf_str1"))
        VStr2 = If(IsDBNull(dr.Item("konf_str2")), "", dr.Item("konf_str2"))
        VStr3 = If(IsDBNull(dr.Item("konf_str3")), "", dr.Item("konf_str3"))
        VStr4 = If(IsDBNull(dr.Item("konf_str4")), "", dr.Item("konf_str4"))
        VStr5 = If(IsDBNull(dr.Item("konf_str5")), "", dr.Item("konf_str5"))
        VStr6 = If(IsDBNull(dr.Item("konf_str6")), "", dr.Item("konf_str6"))
        VStr7 = If(IsDBNull(dr.Item("konf_str7")), "", dr.Item("konf_str7"))
        VStrL8 = If(IsDBNull(dr.Item("konf_strL8")), "", dr.Item("konf_strL8"))
        VStrL9 = If(IsDBNull(dr.Item("konf_strL9")), "", dr.Item("konf_strL9"))
        VStrL10 = If(IsDBNull(dr.Item("konf_strL10")), "", dr.Item("konf_strL10"))

        VBool1 = If(IsDBNull(dr.Item("konf_bool1")), False, dr.Item("konf_bool1"))
        VBool2 = If(IsDBNull(dr.Item("konf_bool2")), False, dr.Item("konf_bool2"))
        VBool3 = If(IsDBNull(dr.Item("konf_bool3")), False, dr.Item("konf_bool3"))
        VBool4 = If(IsDBNull(dr.Item("konf_bool4")), False, dr.Item("konf_bool4"))
        VBool5 = If(IsDBNull(dr.Item("konf_bool5")), False, dr.Item("konf_bool5"))
        VBool6 = If(IsDBNull(dr.Item("konf_bool6")), False, dr.Item("konf_bool6"))
        VBool7 = If(IsDBNull(dr.Item("konf_bool7")), False, dr.Item("konf_bool7"))
        VBool8 = If(IsDBNull(dr.Item("konf_bool8")), False, dr.Item("konf_bool8"))
        VBool9 = If(IsDBNull(dr.Item("konf_bool9")), False, dr.Item("konf_bool9"))
        VBool10 = If(IsDBNull(dr.Item("konf_bool10")), False, dr.Item("konf_bool10"))

        VMoney1 = If(IsDBNull(dr.Item("konf_money1")), -65535, dr.Item("konf_money1"))
        VMoney2 = If(IsDBNull(dr.Item("konf_money2")), -65535, dr.Item("konf_money2"))
        VMoney3 = If(IsDBNull(dr.Item("konf_money3")), -65535, dr.Item("konf_money3"))
        VMoney4 = If(IsDBNull(dr.Item("konf_money4")), -65535, dr.Item("konf_money4"))
        VMoney5 = If(IsDBNull(dr.Item("konf_money5")), -65535, dr.Item("konf_money5"))

        VDate1 = If(IsDBNull(dr.Item("konf_date1")), New Date(1800, 1, 1), dr.Item("konf_date1"))
        VDate2 = If(IsDBNull(dr.Item("konf_date2")), New Date(1800, 1, 1), dr.Item("konf_date2"))
        VDate3 = If(IsDBNull(dr.Item("konf_date3")), New Date(1800, 1, 1), dr.Item("konf_date3"))
        VDate4 = If(IsDBNull(dr.Item("konf_date4")), New Date(1800, 1, 1), dr.Item("konf_date4"))
        VDate5 = If(IsDBNull(dr.Item("konf_date5")), New Date(1800, 1, 1), dr.Item("konf_date5"))
    End Sub

    ''' <summary>
    ''' Joins the strings with the two-character separator Chr(254) &amp; Chr(251), placed only
    ''' between items. Example: {"a","b","c"} gives a, separator, b, separator, c; an empty array
    ''' gives an empty string.
    ''' </summary>
    Public Shared Function ZakodujParametry(Parametry() As String) As String
        Dim retStr As String = ""
        Dim i As Integer = 0
        For Each param As String In Parametry
            retStr += If(i > 0, Chr(254) & Chr(251), "") & param
            i += 1
        Next
        Return retStr
    End Function

    ''' <summary>
    ''' Reverses ZakodujParametry by splitting on the same separator and keeping empty items. An
    ''' empty string gives a one-element array holding an empty string, and an item that itself
    ''' contained the separator comes back as several items.
    ''' </summary>
    Public Shared Function DekodujParametry(ParamStr As String) As String()
        Return ParamStr.Split(New String() {Chr(254) & Chr(251)}, StringSplitOptions.None)
    End Function

    ''' <summary>
    ''' Creates the configuration table and its clustered primary key, and adds an ins_ident entry
    ''' for the table when none exists, all as one sql_Exec batch within a transaction. An existing
    ''' table of the same name is dropped first, so its rows are lost. Only a transaction opened
    ''' here is committed or rolled back, and a failure at that step returns False.
    ''' </summary>
    Private Function init_KonfigTable(mycon As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Boolean
        Dim SQLStr(-1) As String
        Dim mytrans As SqlTransaction
        Dim result As Boolean
        Dim tbl As New DataTable

        ' Two statements are always sent; a third is added below only when ins_ident has no row
        ' for this table.
        Array.Resize(SQLStr, 2)

        If sqlTrans IsNot Nothing Then
            mytrans = sqlTrans
        Else
            mytrans = mycon.BeginTransaction
        End If
        SQLStr(0) = "if exists (select * from sysobjects where id = object_id('[dbo].[ralsaza_konfiguracja]') and xtype = 'U')"
        SQLStr(0) += "drop table [dbo].[ralsaza_konfiguracja]" & vbNewLine
        SQLStr(0) += "CREATE TABLE [dbo].[ralsaza_konfiguracja] ("
        SQLStr(0) += "[konf_id] [int] NOT NULL , "
        SQLStr(0) += "[konf_prgId] [int] NOT NULL , "
        SQLStr(0) += "[konf_konfId] [int] NOT NULL , "
        SQLStr(0) += "[konf_int1] [int] NULL , "
        SQLStr(0) += "[konf_int2] [int] NULL , "
        SQLStr(0) += "[konf_int3] [int] NULL , "
        SQLStr(0) += "[konf_int4] [int] NULL , "
        SQLStr(0) += "[konf_int5] [int] NULL , "
        SQLStr(0) += "[konf_int6] [int] NULL , "
        SQLStr(0) += "[konf_int7] [int] NULL , "
        SQLStr(0) += "[konf_int8] [int] NULL , "
        SQLStr(0) += "[konf_int9] [int] NULL , "
        SQLStr(0) += "[konf_int10] [int] NULL , "
        SQLStr(0) += "[konf_money1] [money] NULL , "
        SQLStr(0) += "[konf_money2] [money] NULL , "
        SQLStr(0) += "[konf_money3] [money] NULL , "
        SQLStr(0) += "[konf_money4] [money] NULL , "
        SQLStr(0) += "[konf_money5] [money] NULL , "
        SQLStr(0) += "[konf_bool1] [bit] NULL , "
        SQLStr(0) += "[konf_bool2] [bit] NULL , "
        SQLStr(0) += "[konf_bool3] [bit] NULL , "
        SQLStr(0) += "[konf_bool4] [bit] NULL , "
        SQLStr(0) += "[konf_bool5] [bit] NULL , "
        SQLStr(0) += "[konf_bool6] [bit] NULL , "
        SQLStr(0) += "[konf_bool7] [bit] NULL , "
        SQLStr(0) += "[konf_bool8] [bit] NULL , "
        SQLStr(0) += "[konf_bool9] [bit] NULL , "
        SQLStr(0) += "[konf_bool10] [bit] NULL , "
        SQLStr(0) += "[konf_str1] [varchar] (255) NULL , "
        SQLStr(0) += "[konf_str2] [varchar] (255) NULL , "
        SQLStr(0) += "[konf_str3] [varchar] (255) NULL , "
        SQLStr(0) += "[konf_str4] [varchar] (255) NULL , "
        SQLStr(0) += "[konf_str5] [varchar] (255) NULL , "
        SQLStr(0) += "[konf_str6] [varchar] (255) NULL , "
        SQLStr(0) += "[konf_str7] [varchar] (255) NULL , "
        SQLStr(0) += "[konf_strL8] [varchar] (5000) NULL , "
        SQLStr(0) += "[konf_strL9] [varchar] (5000) NULL , "
        SQLStr(0) += "[konf_strL10] [varchar] (5000) NULL, "
        SQLStr(0) += "[konf_date1] [datetime] NULL , "
        SQLStr(0) += "[konf_date2] [datetime] NULL , "
        SQLStr(0) += "[konf_date3] [datetime] NULL , "
        SQLStr(0) += "[konf_date4] [datetime] NULL , "
        SQLStr(0) += "[konf_date5] [datetime] NULL "
        SQLStr(0) += ") ON [PRIMARY]" & vbNewLine

        SQLStr(1) = "ALTER TABLE [dbo].[ralsaza_konfiguracja] ADD" & vbNewLine &
                        "CONSTRAINT [PK___gkonf_id] PRIMARY KEY  CLUSTERED ([konf_id])  ON [PRIMARY]" & vbNewLine

        ' If this lookup fails, no ins_ident row is added and the batch runs with its two
        ' statements.
        If sql_Select(mycon, True, tbl, "SELECT * FROM [dbo].[ins_ident] WHERE ido_nazwa='ralsaza_konfiguracja'",
                      "Błąd sprawdzania ID", mytrans, 1500, Nothing) Then
            If tbl.Rows.Count = 0 Then
                Array.Resize(SQLStr, 3)
                SQLStr(2) = "INSERT INTO [dbo].[ins_ident] (ido_wartosc, ido_nazwa, ido_minIdValue) VALUES (1, 'ralsaza_konfiguracja', 0)"
            End If
        End If

        result = sql_Exec(mycon, True, SQLStr, "Błąd tworzenia tabel konfiguracji", mytrans, Nothing, 1500)

        Try
            If sqlTrans Is Nothing Then
                If result Then
                    mytrans.Commit()
                Else
                    mytrans.Rollback()
                End If
            End If
        Catch ex As Exception
            result = False
        End Try
        Return result
    End Function

End Class
