' Stand-in for SQL Server: a server that speaks TDS on a loopback port and hands the SQL on to
' SQLite, which does the real work. Each database is an SQLite file at its .mdf path.
'
'   mono SqlServerStandIn.exe <port> <data folder>
'
' Port 0 takes a free port. The first line printed is the port it listens on.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program

    Sub Main(ByVal args As String())
        Catalog.Open(Path.GetFullPath(args(1)))
        Dim Listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        Listener.Start()
        Console.WriteLine(CType(Listener.LocalEndpoint, IPEndPoint).Port)
        Console.Out.Flush()
        Do
            Dim Client As TcpClient = Listener.AcceptTcpClient()
            Dim Worker As New Thread(AddressOf New Session(Client).Run) With {.IsBackground = True}
            Worker.Start()
        Loop
    End Sub

End Module
