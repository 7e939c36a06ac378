' Stand-in for SQL Server Compact (System.Data.SqlServerCe, a native Windows engine that no
' registry serves): SqlCeEngine.CreateDatabase makes the local file, here an empty DataSet in XML.
Namespace System.Data.SqlServerCe
    Public Class SqlCeEngine
        Implements IDisposable
        Private ReadOnly m_File As String

        Public Sub New(connectionString As String)
            m_File = LocalFile(connectionString)
        End Sub

        ''' <summary>The file of "Data Source=...".</summary>
        Public Shared Function LocalFile(connectionString As String) As String
            Dim b As New Common.DbConnectionStringBuilder With {.ConnectionString = connectionString}
            Return CStr(b("Data Source"))
        End Function

        Public Sub CreateDatabase()
            If IO.File.Exists(m_File) Then Throw New InvalidOperationException("The database file already exists: " & m_File)
            Call New DataSet("SqlCe").WriteXml(m_File, XmlWriteMode.WriteSchema)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
