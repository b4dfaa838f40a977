' Stand-in for Microsoft SQL Server, which can't be had on these machines: it speaks TDS on
' 127.0.0.1 and keeps each database in a SQLite file <name>.db of the data folder.
' Start: SqlServerStandIn [port] [data folder] [login] [password]
Imports System.Net

Module Program

    Public Port As Integer = 14330
    Public Folder As String = "data"
    Public Login As String = "sa"
    Public Password As String = "GtDemo#2026"

    Sub Main(args As String())
        If args.Length > 0 Then Port = Integer.Parse(args(0))
        If args.Length > 1 Then Folder = args(1)
        If args.Length > 2 Then Login = args(2)
        If args.Length > 3 Then Password = args(3)
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Folder = Path.GetFullPath(Folder)
        Directory.CreateDirectory(Folder)
        If Not File.Exists(Path.Combine(Folder, "master.db")) Then Seed()
        Dim listener As New TcpListener(IPAddress.Loopback, Port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & Port & ", data in " & Folder)
        Dim spid As Integer = 50
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            spid += 1
            Dim session As New Session(client, spid)
            Dim thread As New Threading.Thread(AddressOf session.Run) With {.IsBackground = True}
            thread.Start()
        Loop
    End Sub

    ''' <summary>
    ''' First start: one database for each T-SQL file of seed/, run batch by batch
    ''' through the same execution as a client's batches, then master.
    ''' </summary>
    Private Sub Seed()
        Using master As New Session(Nothing, 0)
            For Each file As String In Directory.GetFiles(Path.Combine(AppContext.BaseDirectory, "seed"), "*.sql")
                Dim name As String = Path.GetFileNameWithoutExtension(file)
                master.UseDatabase(name, True)
                For Each batch As String In Regex.Split(IO.File.ReadAllText(file), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    Dim result As New TdsWriter
                    If Not master.ExecuteBatch(batch, Nothing, result, False) Then Throw New Exception("Seed " & name & " failed: " & master.LastError)
                Next
                Console.WriteLine("Seeded database " & name)
            Next
            master.UseDatabase("master", True)
        End Using
    End Sub

End Module
