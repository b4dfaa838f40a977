' Stand-in for Microsoft SQL Server: builds the TDS tokens of a reply and sends it in packets.
Public Class TdsWriter

    Public Shared ReadOnly Ansi As Encoding = Encoding.GetEncoding(1250)
    ' Polish_CI_AS: LCID 0x0415 with case, kana and width ignored; varchar travels in code page 1250.
    Public Shared ReadOnly Collation As Byte() = {&H15, &H4, &HD0, &H0, &H0}

    Private ReadOnly buffer As New MemoryStream
    Public ReadOnly W As New BinaryWriter(buffer)

    Public Sub BVarchar(text As String)
        W.Write(CByte(text.Length))
        W.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Public Sub UsVarchar(text As String)
        W.Write(CUShort(text.Length))
        W.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    ''' <summary>A token whose body starts with its own ushort length.</summary>
    Private Sub Sized(token As Byte, body As Action(Of TdsWriter))
        Dim inner As New TdsWriter
        body(inner)
        Dim bytes As Byte() = inner.ToArray()
        W.Write(token)
        W.Write(CUShort(bytes.Length))
        W.Write(bytes)
    End Sub

    Public Sub EnvChange(type As Byte, newValue As String, oldValue As String)
        Sized(&HE3, Sub(t)
                        t.W.Write(type)
                        t.BVarchar(newValue)
                        t.BVarchar(oldValue)
                    End Sub)
    End Sub

    Public Sub EnvChangeBytes(type As Byte, newValue As Byte(), oldValue As Byte())
        Sized(&HE3, Sub(t)
                        t.W.Write(type)
                        t.W.Write(CByte(newValue.Length))
                        t.W.Write(newValue)
                        t.W.Write(CByte(oldValue.Length))
                        t.W.Write(oldValue)
                    End Sub)
    End Sub

    Public Sub LoginAck()
        Sized(&HAD, Sub(t)
                        t.W.Write(CByte(1))
                        t.W.Write(New Byte() {&H74, 0, 0, 4})
                        t.BVarchar("Microsoft SQL Server")
                        t.W.Write(New Byte() {16, 0, 0, 0})
                    End Sub)
    End Sub

    Public Sub ErrorToken(number As Integer, message As String)
        Sized(&HAA, Sub(t)
                        t.W.Write(number)
                        t.W.Write(CByte(1))
                        t.W.Write(CByte(16))
                        t.UsVarchar(message)
                        t.BVarchar("STANDIN")
                        t.BVarchar("")
                        t.W.Write(1)
                    End Sub)
    End Sub

    ''' <summary>DONE (0xFD), DONEPROC (0xFE) or DONEINPROC (0xFF).</summary>
    Public Sub Done(token As Byte, status As Integer, count As Long)
        W.Write(token)
        W.Write(CUShort(status Or If(count >= 0, &H10, 0)))
        ' The current-command field is always zero here, whereas SQL Server fills in the code of
        ' the statement that just finished.
        W.Write(CUShort(0))
        W.Write(Math.Max(count, 0L))
    End Sub

    Public Function ToArray() As Byte()
        W.Flush()
        Return buffer.ToArray()
    End Function

    ''' <summary>Sends the reply as packets of type 4 no larger than packetSize.</summary>
    Public Sub Send(stream As Stream, packetSize As Integer)
        Dim data As Byte() = ToArray()
        Dim offset As Integer = 0
        Dim packetId As Byte = 1
        Do
            Dim length As Integer = Math.Min(packetSize - 8, data.Length - offset)
            Dim last As Boolean = offset + length >= data.Length
            ' Bytes 4 and 5 of the header hold the session id and are always zero here, whereas
            ' SQL Server puts the connection's SPID there.
            Dim header As Byte() = {4, If(last, 1, 0), CByte((length + 8) >> 8), CByte((length + 8) And 255), 0, 0, packetId, 0}
            stream.Write(header, 0, 8)
            stream.Write(data, offset, length)
            offset += length
            packetId = CByte((packetId + 1) And 255)
            If last Then Exit Do
        Loop
        stream.Flush()
    End Sub

    ' Column types of a result set, chosen from the declared type of the column or, for an
    ' expression, from the values it holds.
    Public Enum ColumnType
        Int
        BigInt
        Bit
        Money
        DateTime
        Float
        VarChar
        NVarChar
        Binary
    End Enum

    Public Shared Function ColumnTypeOf(declared As String, values As IEnumerable(Of Object)) As ColumnType
        Select Case declared.Trim().ToLowerInvariant()
            Case "int", "smallint", "tinyint" : Return ColumnType.Int
            Case "bigint" : Return ColumnType.BigInt
            Case "bit" : Return ColumnType.Bit
            Case "money", "smallmoney", "decimal", "numeric" : Return ColumnType.Money
            Case "datetime", "smalldatetime", "date" : Return ColumnType.DateTime
            Case "float", "real" : If declared = declared.ToLowerInvariant() Then Return ColumnType.Float
            Case "varchar", "char", "text" : If declared = declared.ToLowerInvariant() Then Return ColumnType.VarChar
            Case "nvarchar", "nchar", "ntext" : Return ColumnType.NVarChar
        End Select
        ' An expression: SQLite names only the storage class of its value.
        Dim present = values.Where(Function(v) v IsNot Nothing AndAlso Not IsDBNull(v)).ToList()
        If present.Count = 0 Then Return ColumnType.NVarChar
        If present.All(Function(v) TypeOf v Is Long) Then Return If(present.All(Function(v) CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue), ColumnType.Int, ColumnType.BigInt)
        If present.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double) Then Return ColumnType.Float
        If present.All(Function(v) TypeOf v Is Byte()) Then Return ColumnType.Binary
        If present.All(Function(v) TypeOf v Is String AndAlso Regex.IsMatch(CStr(v), "^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d(\.\d+)?$")) Then Return ColumnType.DateTime
        Return If(present.All(Function(v) v.ToString().Length <= 4000), ColumnType.NVarChar, ColumnType.VarChar)
    End Function

    Public Sub ColumnMetadata(names As String(), types As ColumnType())
        W.Write(CByte(&H81))
        W.Write(CUShort(names.Length))
        For i As Integer = 0 To names.Length - 1
            ' Every column is sent here with user type 0 and flags 1 (nullable), and every text or
            ' binary column with a maximum length of 8000, whereas SQL Server sends each column's
            ' real nullability, flags and declared length.
            W.Write(0)
            W.Write(CUShort(1))
            Select Case types(i)
                Case ColumnType.Int : W.Write(New Byte() {&H26, 4})
                Case ColumnType.BigInt : W.Write(New Byte() {&H26, 8})
                Case ColumnType.Bit : W.Write(New Byte() {&H68, 1})
                Case ColumnType.Money : W.Write(New Byte() {&H6E, 8})
                Case ColumnType.DateTime : W.Write(New Byte() {&H6F, 8})
                Case ColumnType.Float : W.Write(New Byte() {&H6D, 8})
                Case ColumnType.VarChar, ColumnType.NVarChar
                    W.Write(CByte(If(types(i) = ColumnType.VarChar, &HA7, &HE7)))
                    W.Write(CUShort(8000))
                    W.Write(Collation)
                Case ColumnType.Binary
                    W.Write(CByte(&HA5))
                    W.Write(CUShort(8000))
            End Select
            BVarchar(names(i))
        Next
    End Sub

    Public Sub Row(values As Object(), types As ColumnType())
        W.Write(CByte(&HD1))
        For i As Integer = 0 To values.Length - 1
            Dim v As Object = values(i)
            Dim isNull As Boolean = v Is Nothing OrElse IsDBNull(v)
            Select Case types(i)
                Case ColumnType.VarChar, ColumnType.NVarChar, ColumnType.Binary
                    If isNull Then
                        W.Write(CUShort(&HFFFF))
                    Else
                        Dim bytes As Byte() = If(types(i) = ColumnType.Binary, CType(v, Byte()), If(types(i) = ColumnType.VarChar, Ansi, Encoding.Unicode).GetBytes(v.ToString()))
                        W.Write(CUShort(bytes.Length))
                        W.Write(bytes)
                    End If
                Case Else
                    If isNull Then
                        W.Write(CByte(0))
                        Continue For
                    End If
                    Select Case types(i)
                        Case ColumnType.Int : W.Write(CByte(4)) : W.Write(CInt(v))
                        Case ColumnType.BigInt : W.Write(CByte(8)) : W.Write(CLng(v))
                        Case ColumnType.Bit : W.Write(CByte(1)) : W.Write(CByte(If(CDbl(v) <> 0, 1, 0)))
                        Case ColumnType.Float : W.Write(CByte(8)) : W.Write(CDbl(v))
                        Case ColumnType.Money
                            Dim units As Long = CLng(Math.Round(CDec(v) * 10000D))
                            W.Write(CByte(8)) : W.Write(CInt(units >> 32)) : W.Write(CUInt(units And &HFFFFFFFFL))
                        Case ColumnType.DateTime
                            Dim d As Date = ToDate(v)
                            Dim days As Integer = CInt((d.Date - New Date(1900, 1, 1)).TotalDays)
                            W.Write(CByte(8)) : W.Write(days) : W.Write(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
                    End Select
            End Select
        Next
    End Sub

    Public Shared Function ToDate(v As Object) As Date
        If TypeOf v Is Date Then Return CDate(v)
        Return Date.Parse(v.ToString(), Globalization.CultureInfo.InvariantCulture)
    End Function

End Class
