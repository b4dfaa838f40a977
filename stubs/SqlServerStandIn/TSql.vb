' Stand-in for Microsoft SQL Server: splits T-SQL batches into statements and rewrites the T-SQL
' that the program sends into SQLite's dialect. Only what the program's SQL needs, no general T-SQL.
Module TSql

    Private ReadOnly StatementStart As New Regex("^\s*(IF|CREATE|DROP|ALTER|INSERT|UPDATE|DELETE|USE|SELECT)\b", RegexOptions.IgnoreCase)
    Private ReadOnly ModuleBatch As New Regex("^\s*(CREATE|ALTER)\s+(PROCEDURE|PROC|VIEW|FUNCTION)\b", RegexOptions.IgnoreCase)
    Private ReadOnly IfExists As New Regex("^IF\s+(NOT\s+)?EXISTS\s*", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' Calls part(text, isLiteral) for each run of the text: code, or a string literal with its quotes.
    ''' </summary>
    Private Sub Walk(text As String, part As Action(Of String, Boolean))
        Dim start As Integer = 0
        Dim i As Integer = 0
        While i < text.Length
            If text(i) = "'"c Then
                If i > start Then part(text.Substring(start, i - start), False)
                Dim e As Integer = i + 1
                While e < text.Length AndAlso Not (text(e) = "'"c AndAlso (e + 1 >= text.Length OrElse text(e + 1) <> "'"c))
                    e += If(text(e) = "'"c, 2, 1)
                End While
                part(text.Substring(i, Math.Min(e + 1, text.Length) - i), True)
                i = e + 1
                start = i
            Else
                i += 1
            End If
        End While
        If start < text.Length Then part(text.Substring(start), False)
    End Sub

    Private Function StripComments(text As String) As String
        Dim result As New StringBuilder
        Walk(text, Sub(s, literal) result.Append(If(literal, s, Regex.Replace(s, "--[^\n]*|/\*.*?\*/", " ", RegexOptions.Singleline))))
        Return result.ToString()
    End Function

    ''' <summary>
    ''' The statements of a batch: a procedure, view or function is the whole batch; otherwise a
    ''' statement ends at ";" or before a line that starts another statement, outside parentheses
    ''' and literals. "IF EXISTS (...)" keeps the statement that follows it.
    ''' </summary>
    Public Function Split(batch As String) As List(Of String)
        Dim text As String = StripComments(batch)
        Dim pieces As New List(Of String)
        If ModuleBatch.IsMatch(text) Then
            pieces.Add(batch.Trim())
            Return pieces
        End If
        Dim current As New StringBuilder
        Dim depth As Integer = 0
        Walk(text, Sub(s, literal)
                       If literal Then current.Append(s) : Return
                       For i As Integer = 0 To s.Length - 1
                           Dim c As Char = s(i)
                           If c = "("c Then depth += 1
                           If c = ")"c Then depth -= 1
                           If depth = 0 AndAlso (c = ";"c OrElse (c = vbLf AndAlso StatementStart.IsMatch(s.Substring(i + 1)))) Then
                               pieces.Add(current.ToString())
                               current.Clear()
                           Else
                               current.Append(c)
                           End If
                       Next
                   End Sub)
        pieces.Add(current.ToString())
        Dim statements As New List(Of String)
        For Each piece As String In pieces.Select(Function(p) p.Trim()).Where(Function(p) p.Length > 0)
            Dim last As Integer = statements.Count - 1
            If last >= 0 AndAlso IfExists.IsMatch(statements(last)) AndAlso ClosingParen(statements(last), IfExists.Match(statements(last)).Length) = statements(last).Length - 1 Then
                statements(last) &= vbLf & piece
            Else
                statements.Add(piece)
            End If
        Next
        Return statements
    End Function

    ''' <summary>The index of the parenthesis that closes the one at open.</summary>
    Public Function ClosingParen(text As String, open As Integer) As Integer
        Dim depth As Integer = 0
        Dim position As Integer = 0
        Dim found As Integer = -1
        Walk(text, Sub(s, literal)
                       If Not literal AndAlso found < 0 Then
                           For i As Integer = 0 To s.Length - 1
                               If position + i < open Then Continue For
                               If s(i) = "("c Then depth += 1
                               If s(i) = ")"c Then depth -= 1
                               If depth = 0 Then found = position + i : Exit For
                           Next
                       End If
                       position += s.Length
                   End Sub)
        Return found
    End Function

    Public Function BareName(name As String) As String
        Return name.Substring(name.LastIndexOf("."c) + 1)
    End Function

    ''' <summary>
    ''' One statement in SQLite's words: [names] and dbo. dropped, object_id(), GETDATE(), ISNULL,
    ''' ON [PRIMARY], N'' literals, master's sysdatabases and a leading SELECT TOP n as LIMIT n.
    ''' </summary>
    Public Function Translate(statement As String) As String
        Dim text As String = StripComments(statement).Trim().TrimEnd(";"c)
        text = Regex.Replace(text, "object_id\s*\(\s*N?'([^']*)'\s*\)", Function(m) "(SELECT id FROM sysobjects WHERE name = '" & BareName(m.Groups(1).Value.Replace("[", "").Replace("]", "")) & "')", RegexOptions.IgnoreCase)
        Dim result As New StringBuilder
        Walk(text, Sub(s, literal)
                       If Not literal Then
                           s = Regex.Replace(s, "\[([^\]]*)\]", "$1")
                           s = Regex.Replace(s, "(?<![\w.])N$", "")
                           s = Regex.Replace(s, "(master\s*\.\s*(dbo)?\s*\.\s*|sys\s*\.\s*)(sysdatabases|databases)\b", "temp.sysdatabases", RegexOptions.IgnoreCase)
                           s = Regex.Replace(s, "\bdbo\s*\.\s*", "", RegexOptions.IgnoreCase)
                           s = Regex.Replace(s, "\bGETDATE\s*\(\s*\)", "strftime('%Y-%m-%d %H:%M:%f','now','localtime')", RegexOptions.IgnoreCase)
                           s = Regex.Replace(s, "\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase)
                           s = Regex.Replace(s, "\bON\s+PRIMARY\b", "", RegexOptions.IgnoreCase)
                       End If
                       result.Append(s)
                   End Sub)
        text = result.ToString().Trim()
        Dim top As Match = Regex.Match(text, "^(SELECT\s+(DISTINCT\s+)?)TOP\s*\(?\s*(\d+)\s*\)?\s", RegexOptions.IgnoreCase)
        If top.Success Then text = top.Groups(1).Value & text.Substring(top.Length) & " LIMIT " & top.Groups(3).Value
        Return text
    End Function

End Module
