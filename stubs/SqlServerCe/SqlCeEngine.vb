' Stand-in for SQL Server Compact (System.Data.SqlServerCe, a native Windows engine that no
' registry serves): SqlCeEngine.CreateDatabase makes the local file, here an empty SQLite database
' (see SqlCeProviderFactory.vb).
Namespace System.Data.SqlServerCe
    Public Class SqlCeEngine
        Implements IDisposable
        Private ReadOnly m_ConnectionString As String

        Public Sub New(connectionString As String)
            m_ConnectionString = connectionString
        End Sub

        Public Sub CreateDatabase()
            Dim file = New SqlCeConnection(m_ConnectionString).DataSource
            If IO.File.Exists(file) Then Throw New InvalidOperationException("The database file already exists: " & file)
            Using c As New SqlCeConnection(m_ConnectionString)
                c.Open()
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
