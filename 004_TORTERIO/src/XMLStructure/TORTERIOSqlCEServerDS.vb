Imports System.Data.Common

Namespace XMLStructure

    ''' <summary>
    ''' A SQL Server Compact database file (*.sdf). The provider is taken from the registered
    ''' ADO.NET providers under the invariant name "System.Data.SqlServerCe.4.0", which the SQL
    ''' Server Compact 4.0 setup registers on Windows. Where it is not registered, OpenConnection
    ''' returns False with LastError telling so, and every other call throws.
    ''' </summary>
    Public Class TORTERIOSqlCEServerDS
        Inherits TORTERIODataSource

        Public Sub New(file As String)
            ConnectionString = "Data Source=" & file
        End Sub

        Protected Overrides ReadOnly Property ProviderFactory As DbProviderFactory
            Get
                Return DbProviderFactories.GetFactory("System.Data.SqlServerCe.4.0")
            End Get
        End Property

    End Class

End Namespace
