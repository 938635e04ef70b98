' Stand-in for SQL Server: speaks enough TDS for SqlClient and hands each call to MariaDB.
' Program.vb: listens on 127.0.0.1 and runs one Session thread per client.
' Usage: TdsServer [port (14330)] [MariaDB base connection string (or env TDS_MARIADB; default Server=127.0.0.1;Port=3306)]
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Program
    Public MariaBase As String

    Sub Main(args As String())
        Dim port = If(args.Length > 0, CInt(args(0)), 14330)
        MariaBase = If(args.Length > 1, args(1), If(Environment.GetEnvironmentVariable("TDS_MARIADB"), "Server=127.0.0.1;Port=3306"))
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine($"TDS stand-in listening on 127.0.0.1:{port}, MariaDB at {MariaBase}")
        Do
            Dim client = listener.AcceptTcpClient()
            client.NoDelay = True
            Dim t As New Thread(Sub() Call New Session(client).Run()) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub
End Module
