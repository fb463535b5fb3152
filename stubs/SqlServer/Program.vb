' SQL Server stand-in (stub): entry point of the SQL Server replacement in this folder. It replaces the SQL Server
' that holds the "BizSense" database: it loads the database script into an in-memory SQLite database and answers
' TDS on 127.0.0.1. Port and script come from settings.json beside it, or --port N / --script path.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.Json
Imports System.Threading

Module Program
    Function Main(args As String()) As Integer
        Dim cfg = JsonDocument.Parse(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "settings.json")), New JsonDocumentOptions With {.CommentHandling = JsonCommentHandling.Skip}).RootElement
        Dim port = cfg.GetProperty("Port").GetInt32(), script = cfg.GetProperty("Script").GetString()
        For i = 0 To args.Length - 2
            If args(i) = "--port" Then port = CInt(args(i + 1))
            If args(i) = "--script" Then script = args(i + 1)
        Next
        Dim eng As New Engine()
        If Not File.Exists(script) Then
            Console.Error.WriteLine("database script not found: " & Path.GetFullPath(script)) : Return 1
        End If
        Dim errs = eng.LoadScript(script)
        Console.WriteLine("loaded " & script & If(errs > 0, " with " & errs & " failed batch(es)", ""))
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        Try
            listener.Start()
        Catch e As SocketException
            Console.Error.WriteLine("cannot listen on 127.0.0.1:" & port & ": " & e.Message) : Return 1
        End Try
        Console.WriteLine("listening on 127.0.0.1:" & port)
        Do
            Dim client = listener.AcceptTcpClient()
            client.NoDelay = True
            Dim s As New TdsSession(client, eng)
            Dim th As New Thread(AddressOf s.Run) With {.IsBackground = True}
            th.Start()
        Loop
    End Function
End Module
