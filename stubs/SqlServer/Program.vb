' Stand-in for Microsoft SQL Server used for tests and the example: it speaks enough TDS
' (no TLS) for System.Data.SqlClient to run stored procedures, and runs each one as the
' PostgreSQL function of the same name.
' Usage: SqlServer.dll [port] ["Npgsql connection string"]
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program

    Sub Main(args As String())
        Dim port As Integer = If(args.Length > 0, Integer.Parse(args(0)), 14333)
        Dim pg As String = If(args.Length > 1, args(1), "Host=127.0.0.1;Port=5432;Username=melrilix;Password=melrilix;Database=melrilix")
        ' char/varchar/text values travel in the collation's code page, 1252.
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
        Dim backend As New PgBackend(pg)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & port)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim session As New TdsSession(client, backend)
            Dim worker As New Thread(AddressOf session.Run)
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

End Module
