' Stand-in for Microsoft SQL Server: one client connection with its own login, current database
' (a SQLite connection) and transaction.
Public Class Session
    Implements IDisposable

    Private ReadOnly client As TcpClient
    Private ReadOnly spid As Integer
    Private stream As Stream
    Private packetSize As Integer = 4096
    Private database As String = "master"
    Private loginDatabase As String = "master"
    Private resetRequested As Boolean = False
    Private db As SqliteConnection
    Private transaction As SqliteTransaction
    Public LastError As String = ""

    Public Sub New(client As TcpClient, spid As Integer)
        Me.client = client
        Me.spid = spid
    End Sub

    Public Sub Run()
        Try
            stream = client.GetStream()
            Do
                Dim type As Byte
                Dim message As Byte() = ReadMessage(type)
                If message Is Nothing Then Exit Do
                Dim reply As New TdsWriter
                If resetRequested Then ResetConnection()
                Select Case type
                    Case &H12 : PreLogin(reply)
                    Case &H10 : If Not Login7(message, reply) Then reply.Send(stream, packetSize) : Exit Do
                    Case 1 : ExecuteBatch(Encoding.Unicode.GetString(message, AllHeaders(message), message.Length - AllHeaders(message)), Nothing, reply, False)
                    Case 3 : Rpc(message, reply)
                    Case 14 : TransactionRequest(message, reply)
                    Case 6 : reply.Done(&HFD, &H20, -1)
                    Case Else : Exit Do
                End Select
                reply.Send(stream, packetSize)
            Loop
        Catch ex As IOException
        Catch ex As Exception
            Console.WriteLine("Session " & spid & ": " & ex.ToString())
        Finally
            Dispose()
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        transaction?.Dispose()
        db?.Dispose()
        client?.Close()
    End Sub

    ''' <summary>The message of one or more packets, up to the one marked end of message.</summary>
    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        resetRequested = False
        Do
            If Not ReadExactly(header) Then Return Nothing
            type = header(0)
            resetRequested = resetRequested OrElse (header(1) And 8) = 8
            Dim body((header(2) * 256 + header(3)) - 9) As Byte
            If Not ReadExactly(body) Then Return Nothing
            message.Write(body, 0, body.Length)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Function ReadExactly(buffer As Byte()) As Boolean
        Dim offset As Integer = 0
        While offset < buffer.Length
            Dim n As Integer = stream.Read(buffer, offset, buffer.Length - offset)
            If n <= 0 Then Return False
            offset += n
        End While
        Return True
    End Function

    ''' <summary>
    ''' A pooled connection taken again: its transaction is dropped and the login's database is current.
    ''' </summary>
    Private Sub ResetConnection()
        ' Only the transaction and the current database are reset here, whereas SQL Server's
        ' connection reset also drops temporary tables and restores the session's SET options.
        transaction?.Dispose()
        transaction = Nothing
        If Not String.Equals(database, loginDatabase, StringComparison.OrdinalIgnoreCase) Then UseDatabase(loginDatabase, False)
    End Sub

    Private Shared Function AllHeaders(message As Byte()) As Integer
        Return BitConverter.ToInt32(message, 0)
    End Function

    ' PRELOGIN reply: version, encryption not supported, instance valid, no MARS.
    Private Sub PreLogin(reply As TdsWriter)
        Dim options As Byte()() = {New Byte() {16, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0}}
        Dim ids As Byte() = {0, 1, 2, 4}
        Dim offset As Integer = options.Length * 5 + 1
        For i As Integer = 0 To options.Length - 1
            reply.W.Write(ids(i))
            reply.W.Write(CByte(offset >> 8)) : reply.W.Write(CByte(offset And 255))
            reply.W.Write(CByte(0)) : reply.W.Write(CByte(options(i).Length))
            offset += options(i).Length
        Next
        reply.W.Write(CByte(&HFF))
        For Each o As Byte() In options
            reply.W.Write(o)
        Next
    End Sub

    Private Shared Function LoginText(message As Byte(), at As Integer, Optional password As Boolean = False) As String
        Dim offset As Integer = BitConverter.ToUInt16(message, at)
        Dim length As Integer = BitConverter.ToUInt16(message, at + 2) * 2
        Dim bytes As Byte() = message.Skip(offset).Take(length).ToArray()
        If password Then
            For i As Integer = 0 To bytes.Length - 1
                Dim b As Integer = bytes(i) Xor &HA5
                bytes(i) = CByte(((b And 15) << 4) Or (b >> 4))
            Next
        End If
        Return Encoding.Unicode.GetString(bytes)
    End Function

    Private Function Login7(message As Byte(), reply As TdsWriter) As Boolean
        Dim user As String = LoginText(message, 40)
        Dim password As String = LoginText(message, 44, True)
        Dim requested As String = LoginText(message, 68)
        If user <> Program.Login OrElse password <> Program.Password Then
            reply.ErrorToken(18456, "Login failed for user '" & user & "'.")
            reply.Done(&HFD, 2, -1)
            Return False
        End If
        packetSize = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(message, 8)))
        Try
            UseDatabase(If(requested = "", "master", requested), False)
        Catch ex As Exception
            reply.ErrorToken(4060, "Cannot open database """ & requested & """ requested by the login. The login failed.")
            reply.Done(&HFD, 2, -1)
            Return False
        End Try
        loginDatabase = database
        reply.EnvChange(1, database, "master")
        reply.EnvChangeBytes(7, TdsWriter.Collation, New Byte() {})
        reply.LoginAck()
        reply.EnvChange(4, packetSize.ToString(), "4096")
        reply.Done(&HFD, 0, -1)
        Return True
    End Function

    ''' <summary>
    ''' Opens database name, the file name.db of the data folder; only the seed may create one.
    ''' </summary>
    Public Sub UseDatabase(name As String, create As Boolean)
        Dim file As String = Directory.GetFiles(Program.Folder, "*.db").FirstOrDefault(Function(f) String.Equals(Path.GetFileNameWithoutExtension(f), name, StringComparison.OrdinalIgnoreCase))
        If file Is Nothing AndAlso Not create Then Throw New Exception("Database '" & name & "' does not exist.")
        If file Is Nothing Then file = Path.Combine(Program.Folder, name & ".db")
        If transaction IsNot Nothing Then Throw New Exception("USE is not allowed inside a transaction.")
        db?.Dispose()
        db = New SqliteConnection("Data Source=" & file)
        db.Open()
        Execute("PRAGMA journal_mode=WAL; PRAGMA busy_timeout=10000;" &
                "CREATE TABLE IF NOT EXISTS _objects (id INTEGER PRIMARY KEY, name TEXT UNIQUE COLLATE NOCASE, xtype TEXT, text TEXT);" &
                "CREATE TEMP VIEW sysobjects AS SELECT rowid AS id, name, 'U' AS xtype, sql AS text FROM main.sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%' AND name <> '_objects'" &
                " UNION ALL SELECT id + 1000000, name, xtype, text FROM main._objects;" &
                "CREATE TEMP TABLE sysdatabases (name TEXT)", Nothing)
        database = Path.GetFileNameWithoutExtension(file)
    End Sub

    Private Function Command(sql As String, parameters As Dictionary(Of String, Object)) As SqliteCommand
        Dim c As SqliteCommand = db.CreateCommand()
        c.CommandText = sql
        c.Transaction = transaction
        If parameters IsNot Nothing Then
            For Each p In parameters
                If Regex.IsMatch(sql, Regex.Escape(p.Key) & "\b", RegexOptions.IgnoreCase) Then c.Parameters.AddWithValue(p.Key, If(p.Value, DBNull.Value))
            Next
        End If
        Return c
    End Function

    Private Function Execute(sql As String, parameters As Dictionary(Of String, Object)) As Integer
        Using c As SqliteCommand = Command(sql, parameters)
            Return c.ExecuteNonQuery()
        End Using
    End Function

    Private Function Scalar(sql As String, Optional parameters As Dictionary(Of String, Object) = Nothing) As Object
        Using c As SqliteCommand = Command(sql, parameters)
            Return c.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Runs the statements of a batch and writes their results; the first failing statement ends
    ''' the batch with an ERROR token. In an RPC the DONE tokens are DONEINPROC.
    ''' </summary>
    Public Function ExecuteBatch(batch As String, parameters As Dictionary(Of String, Object), reply As TdsWriter, inProc As Boolean) As Boolean
        Dim doneToken As Byte = If(inProc, &HFF, &HFD)
        Try
            Dim statements As List(Of String) = TSql.Split(batch)
            For Each statement As String In statements
                ExecuteStatement(statement, parameters, reply, doneToken)
            Next
            If Not inProc Then reply.Done(doneToken, 0, -1)
            Return True
        Catch ex As Exception
            LastError = ex.Message
            ' Only "no such table" and "no such column" get SQL Server's numbers 208 and 207;
            ' every other failure is reported as 50000, unlike SQL Server, which gives each error
            ' its own number.
            reply.ErrorToken(If(ex.Message.Contains("no such table"), 208, If(ex.Message.Contains("no such column"), 207, 50000)), ex.Message)
            reply.Done(doneToken, 2, -1)
            Return False
        End Try
    End Function

    Private Sub ExecuteStatement(statement As String, parameters As Dictionary(Of String, Object), reply As TdsWriter, doneToken As Byte)
        Dim m As Match
        Dim sql As String = TSql.Translate(statement)
        m = Regex.Match(sql, "^IF\s+(NOT\s+)?EXISTS\s*", RegexOptions.IgnoreCase)
        If m.Success Then
            Dim close As Integer = TSql.ClosingParen(sql, m.Length)
            Dim found As Boolean = CLng(Scalar("SELECT EXISTS " & sql.Substring(m.Length, close - m.Length + 1))) = 1
            If found Xor m.Groups(1).Success Then
                ExecuteStatement(sql.Substring(close + 1).Trim(), parameters, reply, doneToken)
            Else
                reply.Done(doneToken, 1, -1)
            End If
            Return
        End If
        m = Regex.Match(sql, "^USE\s+(\w+)$", RegexOptions.IgnoreCase)
        If m.Success Then
            Dim old As String = database
            UseDatabase(m.Groups(1).Value, False)
            reply.EnvChange(1, database, old)
            reply.Done(doneToken, 1, -1)
            Return
        End If
        ' SET statements are answered as done but take no effect, unlike SQL Server, which applies
        ' the option to the session.
        If Regex.IsMatch(sql, "^SET\s|^ALTER\s+TABLE\s+\w+\s+SET\s*\(", RegexOptions.IgnoreCase) Then
            reply.Done(doneToken, 1, -1)
            Return
        End If
        m = Regex.Match(sql, "^(CREATE|ALTER|DROP)\s+(PROCEDURE|PROC|VIEW|FUNCTION)\s+([\w.]+)", RegexOptions.IgnoreCase)
        If m.Success Then
            ' A view, procedure or function is only recorded in _objects, so a later query against
            ' a view finds no such table, unlike SQL Server.
            ModuleStatement(m.Groups(1).Value.ToUpperInvariant(), m.Groups(2).Value.ToUpperInvariant(), TSql.BareName(m.Groups(3).Value), statement.Trim())
            reply.Done(doneToken, 1, -1)
            Return
        End If
        m = Regex.Match(sql, "^ALTER\s+TABLE\s+(\w+)\s+ADD\s+CONSTRAINT\s+(\w+)\s+PRIMARY\s+KEY\s+(?:NONCLUSTERED|CLUSTERED)?\s*(\([^)]*\))", RegexOptions.IgnoreCase)
        If m.Success Then
            ' The primary key becomes a SQLite unique index, which lets the key columns hold
            ' several NULLs; SQL Server's primary key rejects NULL.
            sql = "CREATE UNIQUE INDEX " & m.Groups(2).Value & " ON " & m.Groups(1).Value & " " & m.Groups(3).Value
        Else
            sql = Regex.Replace(sql, "^(ALTER\s+TABLE\s+\w+\s+ADD)\s+(?!COLUMN\s)", "$1 COLUMN ", RegexOptions.IgnoreCase)
        End If
        If Regex.IsMatch(sql, "\btemp\.sysdatabases\b") Then
            Execute("DELETE FROM temp.sysdatabases", Nothing)
            For Each file As String In Directory.GetFiles(Program.Folder, "*.db")
                Execute("INSERT INTO temp.sysdatabases (name) VALUES (@name)", New Dictionary(Of String, Object) From {{"@name", Path.GetFileNameWithoutExtension(file)}})
            Next
        End If
        Using c As SqliteCommand = Command(sql, parameters)
            Using r As SqliteDataReader = c.ExecuteReader()
                If r.FieldCount = 0 Then
                    reply.Done(doneToken, 1, r.RecordsAffected)
                    Return
                End If
                Dim names(r.FieldCount - 1) As String
                Dim declared(r.FieldCount - 1) As String
                For i As Integer = 0 To r.FieldCount - 1
                    names(i) = r.GetName(i)
                    declared(i) = r.GetDataTypeName(i)
                Next
                Dim rows As New List(Of Object())
                While r.Read()
                    Dim values(r.FieldCount - 1) As Object
                    r.GetValues(values)
                    rows.Add(values)
                End While
                Dim types(names.Length - 1) As TdsWriter.ColumnType
                For i As Integer = 0 To names.Length - 1
                    Dim column As Integer = i
                    types(i) = TdsWriter.ColumnTypeOf(declared(i), rows.Select(Function(v) v(column)))
                Next
                reply.ColumnMetadata(names, types)
                For Each values As Object() In rows
                    reply.Row(values, types)
                Next
                reply.Done(doneToken, 1, rows.Count)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Procedures, views and functions are kept with their text in the catalog and not run.
    ''' </summary>
    Private Sub ModuleStatement(verb As String, kind As String, name As String, text As String)
        Dim parameters As New Dictionary(Of String, Object) From {{"@name", name}, {"@xtype", If(kind = "VIEW", "V", If(kind = "FUNCTION", "FN", "P"))}, {"@text", text}}
        Dim exists As Boolean = CLng(Scalar("SELECT COUNT(*) FROM sysobjects WHERE name = @name", parameters)) > 0
        Select Case verb
            Case "CREATE"
                If exists Then Throw New Exception("There is already an object named '" & name & "' in the database.")
                Execute("INSERT INTO _objects (name, xtype, text) VALUES (@name, @xtype, @text)", parameters)
            Case "ALTER"
                If Execute("UPDATE _objects SET text = @text WHERE name = @name AND xtype = @xtype", parameters) = 0 Then Throw New Exception("Invalid object name '" & name & "'.")
            Case Else
                If Execute("DELETE FROM _objects WHERE name = @name AND xtype = @xtype", parameters) = 0 Then Throw New Exception("Cannot drop the " & kind.ToLowerInvariant() & " '" & name & "', because it does not exist or you do not have permission.")
        End Select
    End Sub

    ''' <summary>
    ''' RPC: sp_executesql (by id 10 or by name) with its statement, declarations and typed values.
    ''' </summary>
    Private Sub Rpc(message As Byte(), reply As TdsWriter)
        Dim r As New BinaryReader(New MemoryStream(message))
        r.BaseStream.Position = AllHeaders(message)
        Dim nameLength As Integer = r.ReadUInt16()
        Dim proc As String = If(nameLength = &HFFFF, If(r.ReadUInt16() = 10, "sp_executesql", "?"), Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2)))
        r.ReadUInt16()
        Dim values As New List(Of KeyValuePair(Of String, Object))
        While r.BaseStream.Position < message.Length
            Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte()
            values.Add(New KeyValuePair(Of String, Object)(name, ReadValue(r)))
        End While
        ' Only sp_executesql can be called; any other procedure gets error 2812, which SQL Server
        ' gives only for a procedure that does not exist.
        If Not proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) OrElse values.Count = 0 Then
            reply.ErrorToken(2812, "Could not find stored procedure '" & proc & "'.")
            reply.Done(&HFE, 2, -1)
            Return
        End If
        Dim parameters As New Dictionary(Of String, Object)
        ' The first two values are the statement and its declaration text; the declared types are
        ' ignored and the values go to SQLite untyped, unlike SQL Server, which converts each
        ' value to its declared type.
        For Each v In values.Skip(2)
            parameters(v.Key) = v.Value
        Next
        Dim ok As Boolean = ExecuteBatch(CStr(values(0).Value), parameters, reply, True)
        reply.W.Write(CByte(&H79))
        reply.W.Write(If(ok, 0, 1))
        reply.Done(&HFE, If(ok, 0, 2), -1)
    End Sub

    ''' <summary>
    ''' One RPC parameter value, as SQLite keeps it: integers, doubles, date texts and strings.
    ''' </summary>
    Private Shared Function ReadValue(r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        Select Case type
            Case &H26, &H68, &H6E, &H6F, &H6D
                r.ReadByte()
                Dim length As Integer = r.ReadByte()
                If length = 0 Then Return Nothing
                Dim bytes As Byte() = r.ReadBytes(length)
                Select Case type
                    Case &H26 : Return If(length = 8, BitConverter.ToInt64(bytes, 0), If(length = 4, BitConverter.ToInt32(bytes, 0), If(length = 2, BitConverter.ToInt16(bytes, 0), CLng(bytes(0)))))
                    Case &H68 : Return CLng(bytes(0))
                    Case &H6D : Return If(length = 8, BitConverter.ToDouble(bytes, 0), BitConverter.ToSingle(bytes, 0))
                    Case &H6E
                        Dim units As Long = If(length = 8, (CLng(BitConverter.ToInt32(bytes, 0)) << 32) Or BitConverter.ToUInt32(bytes, 4), BitConverter.ToInt32(bytes, 0))
                        Return units / 10000.0
                    Case Else
                        ' Date and time values are passed on as text, not as dates as in SQL
                        ' Server.
                        Dim moment As Date = If(length = 8, New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(bytes, 0)).AddMilliseconds(BitConverter.ToUInt32(bytes, 4) / 0.3),
                                                New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(bytes, 0)).AddMinutes(BitConverter.ToUInt16(bytes, 2)))
                        Return moment.ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture)
                End Select
            Case &HE7, &HA7, &HEF, &HAF, &HA5, &HAD
                Dim maxLength As Integer = r.ReadUInt16()
                If type <> &HA5 AndAlso type <> &HAD Then r.ReadBytes(5)
                Dim bytes As Byte()
                If maxLength = &HFFFF Then
                    If r.ReadUInt64() = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
                    Dim chunks As New MemoryStream
                    Do
                        Dim chunk As Integer = r.ReadInt32()
                        If chunk = 0 Then Exit Do
                        chunks.Write(r.ReadBytes(chunk), 0, chunk)
                    Loop
                    bytes = chunks.ToArray()
                Else
                    Dim length As Integer = r.ReadUInt16()
                    If length = &HFFFF Then Return Nothing
                    bytes = r.ReadBytes(length)
                End If
                If type = &HA5 OrElse type = &HAD Then Return bytes
                Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode, TdsWriter.Ansi).GetString(bytes)
            Case &H6A, &H6C
                r.ReadBytes(2)
                Dim scale As Integer = r.ReadByte()
                Dim length As Integer = r.ReadByte()
                If length = 0 Then Return Nothing
                Dim sign As Byte = r.ReadByte()
                Dim magnitude As New Numerics.BigInteger(r.ReadBytes(length - 1).Concat(New Byte() {0}).ToArray())
                ' Decimal and numeric values become Double, so they lose the exact precision SQL
                ' Server keeps for them.
                Return If(sign = 1, 1, -1) * CDbl(magnitude) / Math.Pow(10, scale)
        End Select
        Throw New Exception("Unsupported parameter type 0x" & type.ToString("X2"))
    End Function

    ''' <summary>
    ''' Transaction manager requests: begin (5), commit (7) and rollback (8) of the session's own
    ''' transaction, answered with the ENVCHANGE that carries its descriptor.
    ''' </summary>
    Private Sub TransactionRequest(message As Byte(), reply As TdsWriter)
        Dim request As Integer = BitConverter.ToUInt16(message, AllHeaders(message))
        Dim descriptor As Byte() = BitConverter.GetBytes(CLng(spid))
        Select Case request
            Case 5
                transaction = db.BeginTransaction()
                reply.EnvChangeBytes(8, descriptor, New Byte() {})
            Case 7, 8
                If transaction IsNot Nothing Then
                    If request = 7 Then transaction.Commit() Else transaction.Rollback()
                    transaction.Dispose()
                    transaction = Nothing
                End If
                reply.EnvChangeBytes(CByte(If(request = 7, 9, 10)), New Byte() {}, descriptor)
        End Select
        reply.Done(&HFD, 0, -1)
    End Sub

End Class
