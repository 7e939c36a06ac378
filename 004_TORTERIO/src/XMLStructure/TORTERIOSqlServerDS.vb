Imports System.Configuration
Imports System.Data.Common
Imports System.Data.SqlClient

Namespace XMLStructure

    ''' <summary>
    ''' SQL Server through System.Data.SqlClient. Server, database, user and password given by the
    ''' caller are replaced by settings where these are present: appSettings
    ''' "TORTERIO.SqlServer.Server", ".Database", ".User", ".Password", or else the environment
    ''' variables TORTERIO_SQLSERVER_SERVER, _DATABASE, _USER, _PASSWORD. Without a user the
    ''' connection uses Windows authentication.
    ''' </summary>
    Public Class TORTERIOSqlServerDS
        Inherits TORTERIODataSource

        Public Sub New(server As String, database As String)
            Me.New(server, database, Nothing, Nothing)
        End Sub

        Public Sub New(server As String, database As String, user As String, password As String)
            Dim builder As New SqlConnectionStringBuilder()
            builder.DataSource = Setting("Server", server)
            builder.InitialCatalog = Setting("Database", database)
            user = Setting("User", user)
            If String.IsNullOrEmpty(user) Then
                builder.IntegratedSecurity = True
            Else
                builder.UserID = user
                builder.Password = Setting("Password", password)
            End If
            ConnectionString = builder.ConnectionString
        End Sub

        Protected Overrides ReadOnly Property ProviderFactory As DbProviderFactory
            Get
                Return SqlClientFactory.Instance
            End Get
        End Property

        Private Shared Function Setting(name As String, given As String) As String
            Dim value As String = ConfigurationManager.AppSettings("TORTERIO.SqlServer." & name)
            If value Is Nothing Then value = Environment.GetEnvironmentVariable("TORTERIO_SQLSERVER_" & name.ToUpperInvariant())
            Return If(value, given)
        End Function

    End Class

End Namespace
