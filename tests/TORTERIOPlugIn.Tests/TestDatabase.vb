Imports System.Data.SqlClient
Imports TORTERIO.XMLStructure

''' <summary>
''' A fresh database on the SQL Server stand-in (127.0.0.1, or the server in STANDIN_SQLSERVER), made from the
''' schema script that ships with 013.
''' </summary>
Friend Module TestDatabase
    Friend ReadOnly Server As String = If(Environment.GetEnvironmentVariable("STANDIN_SQLSERVER"), "127.0.0.1")

    Friend Function Create(name As String) As TORTERIODataSource
        Using c As New SqlConnection($"Data Source={Server};Initial Catalog=master;User ID=sa;Password=x")
            c.Open()
            Exec(c, "DROP DATABASE IF EXISTS " & name)
            Exec(c, "CREATE DATABASE " & name)
        End Using
        Using c As New SqlConnection($"Data Source={Server};Initial Catalog={name};User ID=sa;Password=x")
            c.Open()
            Exec(c, IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Database", "TORTERIOPlugIn.sql")))
        End Using
        Return Open(name)
    End Function

    Friend Function Open(name As String) As TORTERIODataSource
        Return New TORTERIOSqlServerDS(Server, name, "sa", "x")
    End Function

    Friend Sub Exec(c As SqlConnection, sql As String)
        Using cmd As New SqlCommand(sql, c)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Friend Sub Exec(ds As TORTERIODataSource, sql As String)
        Using c As New SqlConnection($"Data Source={Server};Initial Catalog={CType(ds.Connection, SqlConnection).Database};User ID=sa;Password=x")
            c.Open()
            Exec(c, sql)
        End Using
    End Sub
End Module
