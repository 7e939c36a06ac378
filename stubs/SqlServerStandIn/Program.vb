' Stands in for Microsoft SQL Server: listens on 127.0.0.1 (port 1433 by default) for SqlClient
' connections and runs what they send on a local PostgreSQL server.
' Usage: SqlServerStandIn.exe [port] [Npgsql connection string without database]
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Sub Main(args As String())
        Dim port = If(args.Length > 0, CInt(args(0)), 1433)
        Session.PgBase = If(args.Length > 1, args(1), "Host=127.0.0.1;Port=5433;Username=postgres")
        Dim l As New TcpListener(IPAddress.Loopback, port)
        l.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & port)
        Do
            Dim c = l.AcceptTcpClient()
            c.NoDelay = True
            Dim t As New Thread(Sub()
                                    Using c
                                        Dim s As New Session(c)
                                        s.Run()
                                    End Using
                                End Sub) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub
End Module
