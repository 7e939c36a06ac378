' Stands in for Microsoft SQL Server: listens on 127.0.0.1 (port 1433 by default) for SqlClient
' connections and runs what they send on a local PostgreSQL server.
' Usage: SqlServerStandIn.exe [port] [Npgsql connection string without database]
' With the stand-in running, SqlServerStandIn.exe --setup <database> <script.sql>… stands in for sqlcmd: it makes the
' database anew and runs the scripts' batches (separated by GO lines) in it.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Sub Main(args As String())
        If args.Length > 1 AndAlso args(0) = "--setup" Then Setup(args(1), args.Skip(2)) : Return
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

    Private Sub Setup(db As String, scripts As IEnumerable(Of String))
        Dim cs = "Data Source=127.0.0.1;User ID=sa;Password=standin;Initial Catalog="
        Using c As New SqlClient.SqlConnection(cs & "master"), cmd As New SqlClient.SqlCommand("DROP DATABASE IF EXISTS " & db & "; CREATE DATABASE " & db, c)
            c.Open()
            cmd.ExecuteNonQuery()
        End Using
        Using c As New SqlClient.SqlConnection(cs & db)
            c.Open()
            For Each f In scripts
                For Each batch In Text.RegularExpressions.Regex.Split(IO.File.ReadAllText(f), "^GO\s*$", Text.RegularExpressions.RegexOptions.Multiline Or Text.RegularExpressions.RegexOptions.IgnoreCase)
                    If batch.Trim() = "" Then Continue For
                    Using cmd As New SqlClient.SqlCommand(batch, c)
                        cmd.ExecuteNonQuery()
                    End Using
                Next
            Next
        End Using
    End Sub
End Module
