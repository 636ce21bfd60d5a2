' Part of the SQL Server stand-in: a TDS 7.4 server (the part SqlClient uses) that hands each
' call to PostgreSQL through Npgsql. Settings: --port N (or STANDIN_PORT, default 14333) and
' --pg "connection string" (or STANDIN_PG); STANDIN_TRACE=1 logs every call.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Public Trace As Boolean = Environment.GetEnvironmentVariable("STANDIN_TRACE") = "1"

    Public Sub Log(msg As String)
        Console.WriteLine($"{DateTime.Now:HH:mm:ss.fff} {msg}")
    End Sub

    Private Function Setting(args As String(), flag As String, env As String, dflt As String) As String
        Dim i = Array.IndexOf(args, flag)
        If i >= 0 AndAlso i + 1 < args.Length Then Return args(i + 1)
        Return If(Environment.GetEnvironmentVariable(env), dflt)
    End Function

    Sub Main(args As String())
        Dim port = CInt(Setting(args, "--port", "STANDIN_PORT", "14333"))
        Dim pg = Setting(args, "--pg", "STANDIN_PG", "Host=127.0.0.1;Port=54329;Username=postgres;Database=alririx")
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Log($"SQL Server stand-in listening on 127.0.0.1:{port}, PostgreSQL: {pg}")
        Do
            Dim client = listener.AcceptTcpClient()
            client.NoDelay = True
            Dim session As New Session(client, pg)
            Dim th As New Thread(AddressOf session.Run) With {.IsBackground = True}
            th.Start()
        Loop
    End Sub
End Module
