' Reads and writes script containers. A container starts with four header bytes: three fixed
' marker bytes, then a program-number byte. A Deflate-compressed body follows. When the
' constructor allows unencoded input, a plain file or a caller's MemoryStream can be read instead.
' The constructor records the source and probes it with Test_Compress, which fills the compressed
' flag, the header's program number and the output path used by Decrypt. Encrypt writes a ".trc"
' container beside a file, Decrypt restores it, and DeszyfrujToString and DeszyfrujToByte read a
' whole body at once. Line reading needs InitReadLine, then ReadCompressedLine until EOF, then
' CloseReadLine; CzytajSekcjeDanych runs that cycle to extract one named section, and each method
' both stores and returns a status code (0 success, -1 no source, -2 wrong container state, -3 no
' program number, -4 I/O failure, -5 number mismatch, -6 output exists).
Imports System.Text
Imports System.IO
Imports System.IO.Compression


Public Class ScriptFileCodec
    ''' <summary>
    ''' Shared scratch buffer of 4097 bytes (ReDim buf(4096) gives indices 0 to 4096), reused by
    ''' header probes and every copy loop, so one instance must not run two of these operations at
    ''' once.
    ''' </summary>
    Private ReadOnly buf() As Byte
    ''' <summary>
    ''' Count of bytes last read into buf; the read methods reset it to 0 once their source is open.
    ''' </summary>
    Dim buf_len As Integer
    ''' <summary>
    ''' File source; stays Nothing in memory-stream mode or when the file was missing, and the read
    ''' methods test it first to return -1.
    ''' </summary>
    Dim fi As FileInfo
    ''' <summary>
    ''' Program number supplied by the caller; every encode and decode path returns -3 while it is
    ''' negative.
    ''' </summary>
    Dim PProgramNr As Short
    ''' <summary>
    ''' Number taken from the fourth header byte, or -1 when the source is not a recognised
    ''' container; decoding requires it to equal PProgramNr.
    ''' </summary>
    Dim PFileProgramNr As Short
    Dim PCompressed As Boolean
    ''' <summary>
    ''' Path of the container with its ".trc" extension cut off; Decrypt writes here, and it is
    ''' empty for any other source.
    ''' </summary>
    Dim PDeCompFileName As String
    ''' <summary>
    ''' Kept open between InitReadLine and CloseReadLine so ReadCompressedLine can continue where
    ''' the last line ended.
    ''' </summary>
    Dim PCompressFile As FileStream = Nothing
    ''' <summary>
    ''' Caller-owned stream used in memory-stream mode; CloseReadLine leaves it open, and every read
    ''' rewinds it to position 0 first.
    ''' </summary>
    Private ReadOnly PCompressMemFile As MemoryStream = Nothing
    Dim PDecompress As DeflateStream = Nothing
    ''' <summary>
    ''' True until a read method opens a source; ReadCompressedLine then refreshes it after each
    ''' line.
    ''' </summary>
    Dim PEof As Boolean
    ''' <summary>
    ''' Last status code, mirrored by BladNr; ReadCompressedLine never changes it.
    ''' </summary>
    Dim PBlad As Short
    ''' <summary>
    ''' When False, reads of anything other than a recognised container fail with -2.
    ''' </summary>
    Private ReadOnly PPozwolNaNieszyfrowanyPlik As Boolean = False
    ''' <summary>
    ''' Memory-stream mode, fixed by the constructor and consulted by every read and by
    ''' CloseReadLine.
    ''' </summary>
    Private ReadOnly PPlikMemoryStream As Boolean = False
    Dim PStreamStrRead As StreamReader

    Public ReadOnly Property BladNr As Short
        Get
            Return PBlad
        End Get
    End Property
    Public ReadOnly Property EOF As Boolean
        Get
            Return PEof
        End Get
    End Property
    Public ReadOnly Property FileInfo As FileInfo
        Get
            Return fi
        End Get
    End Property
    Public ReadOnly Property DeCompressedFileName As String
        Get
            Return PDeCompFileName
        End Get
    End Property
    Public ReadOnly Property FileCompressed As Boolean
        Get
            Return PCompressed
        End Get
    End Property
    Public Property ProgramNumer As Short
        Get
            Return PProgramNr
        End Get
        Set(value As Short)
            PProgramNr = value
        End Set
    End Property
    ''' <summary>
    ''' Meaningful only after a container was recognised; the -1 kept for other sources is outside
    ''' Byte range, so CByte raises an OverflowException unless integer overflow checks are off.
    ''' </summary>
    Public ReadOnly Property FileProgramNumer As Byte
        Get
            Return CByte(PFileProgramNr)
        End Get
    End Property
    ''' <summary>
    ''' Memory-stream mode needs all three: a blank name, a stream and permission for unencoded
    ''' input. Anything else is treated as a file path, and a missing file sets status -1 and leaves
    ''' fi Nothing.
    ''' </summary>
    Public Sub New(Optional ByVal FileName As String = "",
                 Optional ByVal ProgramNumer As Short = -1,
                 Optional ByVal PozwolNaNieszyfrowanyPlik As Boolean = False,
                 Optional ByVal FileMemStream As MemoryStream = Nothing)
        ReDim buf(4096)
        fi = Nothing
        buf_len = 0
        PProgramNr = ProgramNumer
        PEof = True

        PPozwolNaNieszyfrowanyPlik = PozwolNaNieszyfrowanyPlik
        ' And evaluates all three operands; with a name such as "a.sql" and a stream, the stream
        ' is ignored and the file is used.
        If FileName.Trim.Length = 0 And FileMemStream IsNot Nothing And PozwolNaNieszyfrowanyPlik Then
            PPlikMemoryStream = True
            PCompressMemFile = FileMemStream
            PCompressed = False
        Else
            PPlikMemoryStream = False
            If File.Exists(FileName) Then
                Try
                    fi = New FileInfo(FileName)
                    PCompressed = Test_Compress(fi)
                Catch ex As Exception
                    ' A failure while probing leaves fi Nothing but status 0, so later reads
                    ' report -1 rather than an error here.
                    fi = Nothing
                End Try
                PBlad = 0
            Else
                PBlad = -1
            End If
        End If

    End Sub
    ''' <summary>
    ''' Resets the header results first, so a file that is not a container always ends with number
    ''' -1, an empty output path and EOF True.
    ''' </summary>
    Private Function Test_Compress(ByVal fi As FileInfo) As Boolean
        Dim result As Boolean = False
        Dim fx As FileStream = Nothing
        PFileProgramNr = -1
        PDeCompFileName = ""
        PEof = True

        '*- Test Compressed File
        If fi.Length > 4 And fi.Extension = ".trc" Then
            Try
                 fx = fi.OpenRead
                    buf_len = fx.Read(buf, 0, 4)

                    fx.Close()

            Catch ex As Exception
                If fx IsNot Nothing Then fx.Close()

                ' A file that cannot be read counts as not compressed rather than as an error.
                Return False
            End Try

            ' Only the first three bytes are compared; the fourth is taken as the program number
            ' (0 to 255). Example: "C:\s\a.sql.trc" gives output path "C:\s\a.sql".
            If buf_len = 4 And buf(0) = 247 And buf(1) = 84 And buf(2) = 82 Then
                result = True
                PFileProgramNr = buf(3)
                PDeCompFileName = fi.FullName.Remove(fi.FullName.Length - fi.Extension.Length)

            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' A non-empty FileName replaces the stored file, and a non-negative ProgramNumer replaces the
    ''' stored number; the result is fi.FullName plus ".trc", and File.Create overwrites any
    ''' existing file of that name.
    ''' </summary>
    Public Function Encrypt(Optional ByVal FileName As String = "",
                            Optional ByVal ProgramNumer As Short = -1) As Short
        Dim fx As FileStream
        Dim fo_s As DeflateStream
        Dim fo As FileStream

        'sprawdzenie poprawności preparamatów
        If Not String.IsNullOrEmpty(FileName) Then
            If Not File.Exists(FileName) Then
                PBlad = -1
                Return -1
            End If
            Try
                fi = New FileInfo(FileName)
            Catch ex As Exception
                fi = Nothing
                PBlad = -1
                Return -1
            End Try

        End If
        ' The default -1 keeps the number set earlier, so a caller can set it once in the
        ' constructor.
        If ProgramNumer >= 0 Then
            PProgramNr = ProgramNumer
        End If
        If PProgramNr < 0 Then
            PBlad = -3
            Return -3
        End If

        '*- Test Compressed File
        If Not (fi Is Nothing) Then
            ' Re-probing refuses to wrap a file that is already a container (-2) and also
            ' refreshes the header fields.
            PCompressed = Test_Compress(fi)
            If PCompressed Then
                PBlad = -2
                Return -2
            Else
                Try
                    fx = fi.OpenRead
                Catch ex As Exception
                    PBlad = -4
                    Return -4
                End Try

                fo_s = Nothing
                fo = Nothing

                Try
                    fo = File.Create(fi.FullName + ".trc")
                    fo.WriteByte(&HF7)
                    fo.WriteByte(&H54)
                    fo.WriteByte(&H52)
                    ' A number above 255 fails in CByte; the Catch below turns that into -4.
                    fo.WriteByte(CByte(PProgramNr))

                    ' The header goes straight to fo before the DeflateStream wraps it, so it
                    ' stays uncompressed; the readers skip exactly these four bytes before
                    ' decompressing.
                    fo_s = New DeflateStream(fo, CompressionMode.Compress)
                    buf_len = fx.Read(buf, 0, buf.Length)

                    While buf_len <> 0
                        ' Write the required number of bytes.
                        fo_s.Write(buf, 0, buf_len)
                        ' Read the next buffer. If zero bytes are read, the end of file has been reached.
                        buf_len = fx.Read(buf, 0, buf.Length)
                    End While

                    ' The DeflateStream must close before fo, because closing it writes the final
                    ' compressed block into fo.
                    fo_s.Close()
                    fo.Close()
                    fx.Close()


                Catch ex As Exception
                    PBlad = -4
                    Try
                        If fo_s IsNot Nothing Then fo_s.Close()
                        If fo IsNot Nothing Then fo.Close()
                        fx.Close()
                    Catch ex2 As Exception

                    End Try

                    Return -4
                End Try

                PBlad = 0
                Return 0
            End If
        End If
        ' Reached when no file was given here or in the constructor.
        PBlad = -1
        Return -1

    End Function
    ''' <summary>
    ''' Restores a container to PDeCompFileName. It requires a matching header number; for example,
    ''' header byte 3 with PProgramNr 4 gives -5. An existing output returns -6 unless nadpisz is
    ''' True, in which case the file is deleted first.
    ''' </summary>
    Public Function Decrypt(Optional ByVal nadpisz As Boolean = False) As Short

        Dim fx_s As DeflateStream = Nothing
        Dim fx As FileStream = Nothing
        Dim fo As FileStream = Nothing

        If fi Is Nothing Then
            PBlad = -1
            Return -1
        End If
        If PProgramNr < 0 Then
            PBlad = -3
            Return -3
        End If
        If Not PCompressed Then
            PBlad = -2
            Return -2
        End If
        If PFileProgramNr <> PProgramNr Then
            PBlad = -5
            Return -5
        End If

        If File.Exists(PDeCompFileName) And Not nadpisz Then
            PBlad = -6
            Return -6
        Else
            If File.Exists(PDeCompFileName) Then
                Try
                    File.Delete(PDeCompFileName)
                Catch ex As Exception
                    PBlad = -6
                    Return -6
                End Try
            End If

            Try
                'otwórz i czytaj data file
                fx = fi.OpenRead
                ' Consumes the four header bytes so the DeflateStream starts exactly at the
                ' compressed body.
                buf_len = fx.Read(buf, 0, 4)

                If buf_len < 4 Then
                    fx.Close()
                    PBlad = -2
                    Return -2
                End If

                fo = File.Create(PDeCompFileName)

                fx_s = New DeflateStream(fx, CompressionMode.Decompress)

                buf_len = fx_s.Read(buf, 0, buf.Length)

                While buf_len <> 0
                    ' Write the required number of bytes.
                    fo.Write(buf, 0, buf_len)
                    ' Read the next buffer. If zero bytes are read, the end of file has been reached.
                    buf_len = fx_s.Read(buf, 0, buf.Length)
                End While
                fo.Close()

                fx_s.Close()
                fx.Close()


            Catch ex As Exception
                PBlad = -4
                Try
                    If fo IsNot Nothing Then fo.Close()
                    If fx_s IsNot Nothing Then fx_s.Close()
                    If fx IsNot Nothing Then fx.Close()
                Catch ex2 As Exception

                End Try

                Return -4
            End Try

            PBlad = 0
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Puts the whole body into WynikStr from one of three sources: a container, or, if unencoded
    ''' input is allowed, a plain file or the caller's memory stream. StreamReader is built without
    ''' an encoding here, unlike InitReadLine. WynikStr is left untouched on any error return.
    ''' </summary>
    Public Function DeszyfrujToString(ByRef WynikStr As String) As Short
        Dim fx_s As DeflateStream = Nothing
        Dim rr As StreamReader
        Dim fx As FileStream = Nothing

        ' Fails when file mode has no file or memory mode has no stream.
        If (fi Is Nothing And Not PPlikMemoryStream) Or (PPlikMemoryStream And PCompressMemFile Is Nothing) Then
            PBlad = -1
            Return -1
        End If
        If PProgramNr < 0 Then
            PBlad = -3
            Return -3
        End If
        If Not PCompressed Then
            If PPozwolNaNieszyfrowanyPlik Then
                If Not PPlikMemoryStream Then
                    Try
                        fx = fi.OpenRead

                    Catch ex As Exception
                        If fx IsNot Nothing Then fx.Close()
                        PBlad = -4
                        Return -4
                    End Try
                Else
                    'plik nieskompresowany - MemoryStream
                    PCompressMemFile.Seek(0, SeekOrigin.Begin)

                End If
                PEof = False

            Else
                PBlad = -2
                Return -2
            End If
        Else
            ' A container is decoded only when its header number equals the caller's number.
            If PFileProgramNr <> PProgramNr Then
                PBlad = -5
                Return -5
            End If

            Try
                'otwórz i czytaj data file
                fx = fi.OpenRead
                buf_len = fx.Read(buf, 0, 4)

                If buf_len < 4 Then
                    fx.Close()
                    PBlad = -2
                    Return -2
                End If


                fx_s = New DeflateStream(fx, CompressionMode.Decompress)
                PEof = False

            Catch ex As Exception
                If fx IsNot Nothing Then fx.Close()
                PBlad = -4

                Return -4
            End Try

        End If


        buf_len = 0
        PBlad = 0
        '*- Test Opened File Compressed 
        If PCompressed Then
            ' Closing rr also closes fx_s and the file under it.
            rr = New StreamReader(fx_s)

            WynikStr = rr.ReadToEnd
            rr.Close()
        Else
            If PPlikMemoryStream Then
                ' This reader is not closed, so the caller's stream stays usable; the Seek above
                ' lets later calls read it again from the start.
                rr = New StreamReader(PCompressMemFile)
                WynikStr = rr.ReadToEnd
            Else
                'plik nieskompresowany
                rr = New StreamReader(fx)
                WynikStr = rr.ReadToEnd
                rr.Close()

            End If

        End If

        Return 0


    End Function
    ''' <summary>
    ''' Same opening rules as DeszyfrujToString, but returns bytes. ReadBytes returns at most
    ''' 1024000 bytes, so a longer body yields only its first 1024000 bytes.
    ''' </summary>
    Public Function DeszyfrujToByte(ByRef WynikBufor() As Byte) As Short

        Dim fx_s As DeflateStream = Nothing
        Dim rr As BinaryReader
        Dim fx As FileStream = Nothing

        If (fi Is Nothing And Not PPlikMemoryStream) Or (PPlikMemoryStream And PCompressMemFile Is Nothing) Then
            PBlad = -1
            Return -1
        End If
        If PProgramNr < 0 Then
            PBlad = -3
            Return -3
        End If
        If Not PCompressed Then
            If PPozwolNaNieszyfrowanyPlik Then
                If Not PPlikMemoryStream Then
                    Try
                        fx = fi.OpenRead

                    Catch ex As Exception
                        If fx IsNot Nothing Then fx.Close()
                        PBlad = -4
                        Return -4
                    End Try
                Else
                    'plik nieskompresowany - MemoryStream
                    PCompressMemFile.Seek(0, SeekOrigin.Begin)

                End If
                PEof = False

            Else
                PBlad = -2
                Return -2
            End If
        Else
            If PFileProgramNr <> PProgramNr Then
                PBlad = -5
                Return -5
            End If

            Try
                'otwórz i czytaj data file
                fx = fi.OpenRead
                buf_len = fx.Read(buf, 0, 4)

                If buf_len < 4 Then
                    fx.Close()
                    PBlad = -2
                    Return -2
                End If


                fx_s = New DeflateStream(fx, CompressionMode.Decompress)
                PEof = False

            Catch ex As Exception
                If fx IsNot Nothing Then fx.Close()
                PBlad = -4

                Return -4
            End Try

        End If


        buf_len = 0
        PBlad = 0
        '*- Test Opened File Compressed 
        If PCompressed Then
            rr = New BinaryReader(fx_s)

            WynikBufor = rr.ReadBytes(1024000)
            rr.Close()
        Else
            If PPlikMemoryStream Then
                rr = New BinaryReader(PCompressMemFile)
                WynikBufor = rr.ReadBytes(1024000)
            Else
                'plik nieskompresowany
                rr = New BinaryReader(fx)
                WynikBufor = rr.ReadBytes(1024000)
                rr.Close()

            End If

        End If

        Return 0
    End Function
    ''' <summary>
    ''' Opens the source like DeszyfrujToString but keeps the streams in fields for
    ''' ReadCompressedLine. Text is decoded with code page 1250; byte-order-mark detection is on for
    ''' file sources and off for the memory stream. Each call must be paired with CloseReadLine.
    ''' </summary>
    Public Function InitReadLine() As Short

        If (fi Is Nothing And Not PPlikMemoryStream) Or (PPlikMemoryStream And PCompressMemFile Is Nothing) Then
            PBlad = -1
            Return -1
        End If
        If PProgramNr < 0 Then
            PBlad = -3
            Return -3
        End If
        If Not PCompressed Then
            If PPozwolNaNieszyfrowanyPlik Then
                If Not PPlikMemoryStream Then
                    Try
                        PCompressFile = fi.OpenRead

                    Catch ex As Exception
                        If PCompressFile IsNot Nothing Then PCompressFile.Close()
                        PBlad = -4
                        Return -4
                    End Try

                Else
                    ' Rewinding makes every read cycle start at the beginning of the caller's
                    ' stream.
                    PCompressMemFile.Seek(0, SeekOrigin.Begin)

                End If
                PEof = False

            Else
                PBlad = -2
                Return -2
            End If
        Else
            If PFileProgramNr <> PProgramNr Then
                PBlad = -5
                Return -5
            End If

            Try
                'otwórz i czytaj data file
                PCompressFile = fi.OpenRead
                buf_len = PCompressFile.Read(buf, 0, 4)

                If buf_len < 4 Then
                    PCompressFile.Close()
                    PBlad = -2
                    Return -2
                End If


                ' Built after the four header bytes were read, so decompression begins at the
                ' body.
                PDecompress = New DeflateStream(PCompressFile, CompressionMode.Decompress)
                PEof = False

            Catch ex As Exception
                If PCompressFile IsNot Nothing Then PCompressFile.Close()
                PBlad = -4

                Return -4
            End Try
        End If

        buf_len = 0
        PBlad = 0
        '*- Test Opened File Compressed 
        If PCompressed Then
            PStreamStrRead = New StreamReader(PDecompress, Encoding.GetEncoding(1250), True)
        Else
            If PPlikMemoryStream Then
                PStreamStrRead = New StreamReader(PCompressMemFile, Encoding.GetEncoding(1250), False)
            Else
                'plik nieskompresowany
                PStreamStrRead = New StreamReader(PCompressFile, Encoding.GetEncoding(1250), True)
            End If
        End If

        Return 0

    End Function

    Public Function ReadCompressedLine() As String
        Dim tmpstr As String

        tmpstr = PStreamStrRead.ReadLine
        PEof = PStreamStrRead.EndOfStream

        Return tmpstr

    End Function

    ''' <summary>
    ''' Splits the section into batches wherever a line starts with the word GO. Example: "A" CRLF
    ''' "GO" CRLF "B" gives "A" and "B" after Trim.
    ''' </summary>
    Public Function ReadSqlScript(ByVal fn As String) As String()
        Dim table_skrypt As String()
        Dim tmpstr As String = CzytajSekcjeDanych(fn)
        ' The match is case-sensitive and needs GO right after CRLF with a word boundary behind
        ' it. A lowercase "go", an indented GO or a GO on the section's first line does not split;
        ' "GO 5" splits but leaves " 5" at the start of the next batch.
        tmpstr = Text.RegularExpressions.Regex.Replace(tmpstr, vbCrLf & "GO\b", vbCrLf & Chr(245))
        ' Text already containing the marker character would also be split at that point.
        table_skrypt = tmpstr.Split(Chr(245))

        Dim i As Integer
        For i = 0 To table_skrypt.Length - 1
            ' Trim removes the line breaks left around each former GO line.
            table_skrypt(i) = table_skrypt(i).Trim
        Next
        Return table_skrypt

    End Function
    ''' <summary>
    ''' Runs one complete InitReadLine/ReadCompressedLine/CloseReadLine cycle. It returns the lines
    ''' strictly between "**** BEGIN: fn" and "**** END: fn", compared after trimming. Each call
    ''' reopens the source from the start, so sections can be read in any order. The result is "" if
    ''' InitReadLine fails or the section is absent.
    ''' </summary>
    Public Function CzytajSekcjeDanych(ByVal fn As String) As String
        Dim tmpstr As String = ""
        Dim tmplinear As String
        Dim result As Integer = Me.InitReadLine
        Dim begin_record As Boolean = False
        Dim end_record As Boolean = False
        ' When InitReadLine fails, the streams were never opened, so returning before Try leaves
        ' its error in BladNr.
        If result <> 0 Then
            Return ""
        End If
        Try
            While Not Me.EOF And Not end_record And Me.BladNr = 0
                tmplinear = Me.ReadCompressedLine
                If Me.BladNr = 0 AndAlso tmplinear IsNot Nothing Then
                    If begin_record Then
                        If StrComp(tmplinear.Trim, "**** END: " & fn.Trim) = 0 Then
                            end_record = True
                        Else
                            ' A line read as the stream's last line is not appended, so a section
                            ' that runs to the end of the stream without an END line loses its
                            ' final line.
                            If Not Me.EOF Then
                                tmpstr = tmpstr & tmplinear & Wspolne_RALSAZA.NewLine(1)
                            End If

                        End If
                    Else
                        If StrComp(tmplinear.Trim, "**** BEGIN: " & fn.Trim) = 0 Then
                            begin_record = True
                        End If
                    End If

                End If

            End While
        Finally
            ' CloseReadLine sets status 0 on success, so a missing section still leaves BladNr 0
            ' with an empty result.
            Me.CloseReadLine()
        End Try

        Return tmpstr

    End Function

    ''' <summary>
    ''' In file mode, closes the reader, the DeflateStream and the file stream in that order. In
    ''' memory mode, none of them is closed, so the caller's stream stays open. Any failure,
    ''' including a missing stream when no read was opened, returns False with -4.
    ''' </summary>
    Public Function CloseReadLine() As Boolean
        Dim result As Boolean = True

        If PStreamStrRead IsNot Nothing And Not PPlikMemoryStream Then
            PStreamStrRead.Close()
        End If
        Try
            If PCompressed Then
                PDecompress.Close()
            End If
            If Not PPlikMemoryStream Then
                PCompressFile.Close()
            End If


            PBlad = 0
        Catch ex As Exception
            result = False
            PBlad = -4
        End Try

        Return result

    End Function
End Class
