''' <summary>
''' Loads a catalogue of SQL scripts from a script container through ScriptFileCodec and hands out
''' script batches by name. Init_Skrypty_SQL_Tabele reads the DEKLARACJA_SKRYPTOW section into
''' tbl_wlasne_skrypty (id and name) and the DEKLARACJA_SKRYPTOW_POZYCJA section into
''' tbl_wlasne_skrypty_poz (id, version range and two section names), and remembers the source.
''' znajdz_wersje_skryptu picks a section name for a given version, and ReadSqlScript reopens the
''' source to split that section into batches, optionally adding WITH ENCRYPTION to CREATE VIEW,
''' PROCEDURE and FUNCTION statements. Both lookups give empty results until initialization has
''' succeeded.
''' </summary>
Public Class Skrypty_SQL
    ''' <summary>
    ''' One parsed "id,name" line of the DEKLARACJA_SKRYPTOW section.
    ''' </summary>
    Public Structure wlasne_skrypty
        Dim Id As Short
        Dim ScriptName As String
    End Structure
    ''' <summary>
    ''' One parsed "id,min,max,section,section" line; for example, "3,10,20,ADD_X,RESTORE_X" gives
    ''' Id 3 and the range 10 to 20.
    ''' </summary>
    Public Structure wlasne_skrypty_poz
        Dim Id As Short
        Dim min_ver As Integer
        Dim max_ver As Integer
        Dim nazwa_funkcji_SQL_w_pliku_dodaj As String
        Dim nazwa_funkcji_SQL_w_pliku_przywroc As String
    End Structure

    Dim Pinitialized As Boolean
    Dim Pfilename As String
    ''' <summary>
    ''' Stays -1 until an init succeeds; ReadSqlScript passes it to ScriptFileCodec, where it must
    ''' equal the container's header number.
    ''' </summary>
    Dim Pwersja_programu As Integer = -1
    Dim PPozwolNaNieszyfrowanyPlik As Boolean
    Dim PPlikMemStream As System.IO.MemoryStream
    Public ReadOnly Property tbl_initialized As Boolean
        Get
            Return Pinitialized
        End Get
    End Property

    ''' <summary>
    ''' Rows are only ever appended, so a second init, successful or not, adds its rows after those
    ''' of the first.
    ''' </summary>
    Public tbl_wlasne_skrypty_poz() As wlasne_skrypty_poz = {}
    Public tbl_wlasne_skrypty() As wlasne_skrypty = {}

    ''' <summary>
    ''' Initializes only for a non-Nothing name and a version above 0, so version 0 needs an
    ''' explicit Init call. Memory-stream mode needs the name "" rather than Nothing, and versions
    ''' above 255 overflow CByte.
    ''' </summary>
    Public Sub New(Optional ByVal nazwa_pliku As String = Nothing, _
                Optional ByVal wersja_programu As Short = -1, _
                Optional ByVal PozwolNaNieszyfrowanyPlik As Boolean = False, Optional ByVal PlikMemStream As System.IO.MemoryStream = Nothing)
        If nazwa_pliku IsNot Nothing And wersja_programu > 0 Then
            Init_Skrypty_SQL_Tabele(nazwa_pliku, CByte(wersja_programu), PozwolNaNieszyfrowanyPlik, PlikMemStream)
        End If
    End Sub


    ''' <summary>
    ''' Returns True only when both sections parse. A section that is absent arrives as "" with
    ''' BladNr 0, and "" parses without error into no rows, so such a source still initializes.
    ''' </summary>
    Public Function Init_Skrypty_SQL_Tabele(ByVal nazwa_pliku As String, ByVal wersja_programu As Byte, Optional ByVal PozwolNaNieszyfrowanyPlik As Boolean = False, Optional ByVal PlikMemStream As System.IO.MemoryStream = Nothing) As Boolean

        Dim deklaracja_skryptow As Boolean = False
        Dim deklaracja_skryptow_pozycje As Boolean = False
        Dim tmpstr As String = ""
        Dim DoInicjacji As Boolean = False

        ' The source must be an allowed memory stream with a blank name, or an existing file;
        ' otherwise nothing changes and False is returned.
        If (PozwolNaNieszyfrowanyPlik And PlikMemStream IsNot Nothing And nazwa_pliku.Trim.Length = 0) OrElse System.IO.File.Exists(nazwa_pliku) Then
            ' The source is stored before parsing. Pinitialized turns False here and True again only
            ' if parsing succeeds, so a failed source is ignored.
            Pinitialized = False
            PPlikMemStream = PlikMemStream
            PPozwolNaNieszyfrowanyPlik = PozwolNaNieszyfrowanyPlik
            Pfilename = nazwa_pliku
            Dim Deszyfruj As New ScriptFileCodec(nazwa_pliku, wersja_programu, PPozwolNaNieszyfrowanyPlik, PPlikMemStream)
            ' *--- Deklaracja Skryptów Poszczegolne skrypty ze numurem
            tmpstr = Deszyfruj.CzytajSekcjeDanych("DEKLARACJA_SKRYPTOW")
            ' BladNr is nonzero here only when InitReadLine failed, for example -5 for a
            ' program-number mismatch.
            If Deszyfruj.BladNr = 0 Then


                deklaracja_skryptow = Init_Deklaracja_Skryptow(tmpstr)
                '* Deklaracja Skryptow Pozycje
                tmpstr = Deszyfruj.CzytajSekcjeDanych("DEKLARACJA_SKRYPTOW_POZYCJA")

                If Deszyfruj.BladNr = 0 Then
                    deklaracja_skryptow_pozycje = Init_Deklaracja_Skryptow_Pozycje(tmpstr)
                End If

            End If

            If deklaracja_skryptow And deklaracja_skryptow_pozycje Then
                DoInicjacji = True
                Pinitialized = True
                Pwersja_programu = wersja_programu

            End If

        End If
        Return DoInicjacji

    End Function
    Private Function Init_Deklaracja_Skryptow_Pozycje(tmpstr As String) As Boolean
        Dim isinit As Boolean = True
        Dim tablica() As String
        Dim iterator_tablicy As Integer
        'Sekcja DEKLARACJA_SKRYPTOW_POZYCJA -Okresla binarnykody porzadkowe i range wersji dla skryptow na liście
        Dim linear As String
        ' Lines are split on CR only. If the joining break is CR LF, each LF opens the next piece
        ' in its first field, which Val skips. Text fields keep any spaces around the commas.
        For Each linear In tmpstr.Split(ControlChars.Cr)
            tablica = linear.Split(","c)
            ' Lines with any other field count, including blank ones, are skipped without error.
            ' Non-numeric text gives 0 through Val, while a value beyond Short range throws after
            ' the slot was already added, leaving a default row.
            If tablica.Length = 5 Then

                Try
                    iterator_tablicy = tbl_wlasne_skrypty_poz.Length
                    ReDim Preserve tbl_wlasne_skrypty_poz(iterator_tablicy)
                    tbl_wlasne_skrypty_poz(iterator_tablicy).Id = CShort(Val(tablica(0)))
                    tbl_wlasne_skrypty_poz(iterator_tablicy).min_ver = CInt(Val(tablica(1)))
                    tbl_wlasne_skrypty_poz(iterator_tablicy).max_ver = CInt(Val(tablica(2)))
                    tbl_wlasne_skrypty_poz(iterator_tablicy).nazwa_funkcji_SQL_w_pliku_dodaj = tablica(3)
                    tbl_wlasne_skrypty_poz(iterator_tablicy).nazwa_funkcji_SQL_w_pliku_przywroc = tablica(4)
                Catch ex As Exception
                    isinit = False
                    MsgBox("Błąd czytania skryptów pozycji. Linia: " + linear)
                End Try
            End If

        Next
        Return isinit

    End Function
    Private Function Init_Deklaracja_Skryptow(tmpstr As String) As Boolean
        Dim init As Boolean = True
        Dim tablica() As String
        Dim iterator_tablicy As Integer
        Dim linear As String
        For Each linear In tmpstr.Split(ControlChars.Cr)
            Try
                tablica = linear.Split(","c)
                If tablica.Length = 2 Then
                    iterator_tablicy = tbl_wlasne_skrypty.Length
                    ReDim Preserve tbl_wlasne_skrypty(iterator_tablicy)
                    ' The name is stored before the Id conversion, so a failed CShort leaves the
                    ' row with this name and Id 0.
                    tbl_wlasne_skrypty(iterator_tablicy).ScriptName = tablica(1)
                    tbl_wlasne_skrypty(iterator_tablicy).Id = CShort(Val(tablica(0)))
                End If
            Catch ex As Exception
                init = False
                MsgBox("Bład dekodowania Deklaracji Skryptów, linia: " + linear)
            End Try

        Next
        Return init
    End Function
    ''' <summary>
    ''' Scans every row without stopping, so among rows matching the id and range, the last one
    ''' wins. The -1 version matches any range. With rows (5,1,10,A1,R1) and (5,11,20,A2,R2),
    ''' version 12 or -1 gives A2, or R2 when oryginalna is True; no match gives "".
    ''' </summary>
    Public Function znajdz_wersje_skryptu(ByVal oryginalna As Boolean, ByVal wersja_gt As Integer, ByVal id_skryptu As Short) As String
        Dim s As Short, tmp As String
        tmp = ""
        'Domyslnie zwroc ostatnia wersje skryptu
        If Pinitialized Then

            For s = 0 To tbl_wlasne_skrypty_poz.Length - 1
                ' And binds tighter than Or, so this reads as (in range) Or version = -1, combined
                ' with the id test.
                If tbl_wlasne_skrypty_poz(s).Id = id_skryptu And (wersja_gt >= tbl_wlasne_skrypty_poz(s).min_ver And wersja_gt <= tbl_wlasne_skrypty_poz(s).max_ver Or wersja_gt = -1) Then
                    If oryginalna Then
                        tmp = tbl_wlasne_skrypty_poz(s).nazwa_funkcji_SQL_w_pliku_przywroc
                    Else
                        tmp = tbl_wlasne_skrypty_poz(s).nazwa_funkcji_SQL_w_pliku_dodaj
                    End If

                End If
            Next

        End If
        Return tmp

    End Function
    ''' <summary>
    ''' Opens a fresh codec on each call from the stored source. It returns {} when not initialized
    ''' or the file has vanished. A missing section returns {""}, because the empty text is split
    ''' into one trimmed empty batch.
    ''' </summary>
    Public Function ReadSqlScript(ByVal skrypt_nazwa As String, Optional ByVal DodajEncryption As Boolean = False) As String()
        Dim skrypt As String() = {}
        Dim Deszyfruj As ScriptFileCodec
        If Pinitialized Then
            Deszyfruj = New ScriptFileCodec(Pfilename, CShort(Pwersja_programu), PPozwolNaNieszyfrowanyPlik, PPlikMemStream)
            If Deszyfruj.BladNr = 0 Then
                '*--- Skrypty SQL na spakowaniu
                If DodajEncryption Then
                    skrypt = DodajSQLEncryptionCreate(Deszyfruj.ReadSqlScript(skrypt_nazwa))
                Else
                    skrypt = Deszyfruj.ReadSqlScript(skrypt_nazwa)
                End If

            End If

        End If
        Return skrypt

    End Function
    ''' <summary>
    ''' Rewrites each batch line by line, testing CREATE lines in uppercase with spaces and tabs
    ''' removed. With WITH on the following line, ", ENCRYPTION" is appended to that line. A
    ''' following line of just AS gets "WITH ENCRYPTION" inserted before it. Otherwise lines are
    ''' copied up to the next bare AS line, which gets it inserted before it.
    ''' </summary>
    Private Function DodajSQLEncryptionCreate(ByVal skrypt As String()) As String()
        Dim indeks As Integer
        For indeks = 0 To skrypt.Length - 1
            '*--- Dodajemy Encryption jesli potrzeba
            Dim Reader As New System.IO.StringReader(skrypt(indeks))
            Dim linear As String, tmpstr As String, tmpstr2 As String
            Dim skrypt_Encryption As String = ""
            linear = Reader.ReadLine

            Dim tmplinear As String  'warstwa posrednia

            Dim func As String = "" 'komenda CREATE

            While linear IsNot Nothing
                tmplinear = linear.ToUpper

                tmplinear = tmplinear.Replace(" ", "")
                tmplinear = tmplinear.Replace(vbTab, "")
                tmplinear = tmplinear.Trim

                func = ""
                ' Contains also matches these words inside comments or longer lines, since only
                ' spaces and tabs were stripped.
                If tmplinear.Contains("CREATEVIEW") Or tmplinear.Contains("CREATEPROCEDURE") Or tmplinear.Contains("CREATEFUNCTION") Then
                    ' Reads one line ahead, consuming it; at the end of the batch it becomes "" so
                    ' the checks below still run.
                    tmpstr2 = If(Reader.ReadLine, "")

                    tmpstr = tmpstr2.ToUpper

                    tmpstr = tmpstr.Replace(" ", "")
                    tmpstr = tmpstr.Replace(vbTab, "")
                    tmpstr = tmpstr.Trim
                    ' Case one: the word WITH is on the CREATE line. ENCRYPTION is appended to that
                    ' line unless it already appears on it or on the next line.
                    If Text.RegularExpressions.Regex.IsMatch(linear, "(?i)\bWITH\b") Then
                        If Not (tmplinear.Contains("ENCRYPTION") Or tmpstr.Contains("ENCRYPTION")) Then
                            linear = linear & ", ENCRYPTION"
                        End If

                    ElseIf Text.RegularExpressions.Regex.IsMatch(tmpstr2, "(?i)\bWITH\b") Then
                        If Not (tmpstr.Contains("ENCRYPTION")) Then
                            tmpstr2 = tmpstr2 & ", ENCRYPTION"
                        End If
                    ElseIf tmpstr = "AS" Then
                        func = "WITH ENCRYPTION"
                    Else
                        skrypt_Encryption = skrypt_Encryption & linear & Environment.NewLine
                        skrypt_Encryption = skrypt_Encryption & tmpstr2 & Environment.NewLine
                        func = ""
                        tmpstr2 = ""
                        '*--- Czytamy Deklaracje ALLL tego skryptnu
                        linear = Reader.ReadLine
                        While linear IsNot Nothing
                            tmplinear = linear.ToUpper

                            tmplinear = tmplinear.Replace(" ", "")
                            tmplinear = tmplinear.Replace(vbTab, "")
                            tmplinear = tmplinear.Trim
                            If tmplinear.Contains("CREATEVIEW") Or tmplinear.Contains("CREATEPROCEDURE") Or tmplinear.Contains("CREATEFUNCTION") Then
                                'Cos tu nie tak, nie powinno tego tu być
                                Wspolne_RALSAZA.blad("Do deklaracji funkcji: " & func & Environment.NewLine _
                                        & "Nie napotkano rozpoczęcia deklaracji AS", Nothing, Nothing, Nothing)
                                ' A new CREATE found before any bare AS ends the scan; that line
                                ' is then written out below without being processed itself.
                                Exit While
                            ElseIf tmplinear = "AS" Then
                                tmpstr2 = linear
                                linear = "WITH ENCRYPTION"
                                Exit While
                            End If
                            skrypt_Encryption = skrypt_Encryption & linear & Environment.NewLine
                            linear = Reader.ReadLine
                        End While
                    End If

                    ' Output order is the held line, then func, then tmpstr2. For the AS case this
                    ' gives the CREATE line, "WITH ENCRYPTION", then "AS".
                    If linear IsNot Nothing AndAlso linear.Length > 0 Then
                        skrypt_Encryption = skrypt_Encryption & linear & Environment.NewLine
                    End If
                    If func.Length > 0 Then
                        skrypt_Encryption = skrypt_Encryption & func & Environment.NewLine
                    End If
                    If tmpstr2.Length > 0 Then
                        skrypt_Encryption = skrypt_Encryption & tmpstr2 & Environment.NewLine
                    End If

                Else
                    skrypt_Encryption = skrypt_Encryption & linear & Environment.NewLine
                End If

                ' Reading continues after every line the CREATE handling consumed.
                linear = Reader.ReadLine

            End While
            ' Each rewritten batch ends with Environment.NewLine, and the input array itself is
            ' updated and returned.
            skrypt(indeks) = skrypt_Encryption
        Next
        Return skrypt
    End Function
End Class
