Imports System.Data.SqlClient
Imports TORTERIO.XMLStructure

''' <summary>
''' A fresh database on the SQL Server stand-in (127.0.0.1, or the server in STANDIN_SQLSERVER) with one table.
''' </summary>
Friend Module TestDatabase
    Friend ReadOnly Server As String = If(Environment.GetEnvironmentVariable("STANDIN_SQLSERVER"), "127.0.0.1")

    Friend Function Create(name As String, sql As String) As TORTERIODataSource
        Using c As New SqlConnection($"Data Source={Server};Initial Catalog=master;User ID=sa;Password=x")
            c.Open()
            Exec(c, "DROP DATABASE IF EXISTS " & name)
            Exec(c, "CREATE DATABASE " & name)
        End Using
        Using c As New SqlConnection($"Data Source={Server};Initial Catalog={name};User ID=sa;Password=x")
            c.Open()
            Exec(c, sql)
        End Using
        Return New TORTERIOSqlServerDS(Server, name, "sa", "x")
    End Function

    Private Sub Exec(c As SqlConnection, sql As String)
        Using cmd As New SqlCommand(sql, c)
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Module

''' <summary>
''' Answers the message boxes the code shows (with their default button) while a test drives it.
''' </summary>
Friend Class MessageBoxCloser
    Implements IDisposable
    Private WithEvents m_Timer As New Timer With {.Interval = 200}
    Friend ReadOnly Closed As New List(Of String)

    Friend Sub New()
        m_Timer.Start()
    End Sub

    Private Sub Tick(sender As Object, e As EventArgs) Handles m_Timer.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If f.GetType().Name.Contains("MessageBox") Then
                Closed.Add(f.Text)
                f.Close()
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Timer.Dispose()
    End Sub
End Class
