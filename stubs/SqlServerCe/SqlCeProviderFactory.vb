' Stand-in for SQL Server Compact's ADO.NET provider (System.Data.SqlServerCe, registered as
' "System.Data.SqlServerCe.4.0" in the start's App.config): the .sdf file is an SQLite database
' (System.Data.SQLite) and a command's "SELECT TOP (n)" is handed on as SQLite's "LIMIT n".
Imports System.Data.Common
Imports System.Data.SQLite
Imports System.Text.RegularExpressions

Namespace System.Data.SqlServerCe
    Public NotInheritable Class SqlCeProviderFactory
        Inherits DbProviderFactory
        Public Shared ReadOnly Instance As New SqlCeProviderFactory

        Public Overrides Function CreateConnection() As DbConnection
            Return New SqlCeConnection()
        End Function

        Public Overrides Function CreateCommand() As DbCommand
            Return New SqlCeCommand()
        End Function

        Public Overrides Function CreateParameter() As DbParameter
            Return New SQLiteParameter()
        End Function

        Public Overrides Function CreateDataAdapter() As DbDataAdapter
            Return New SqlCeDataAdapter()
        End Function
    End Class

    Public Class SqlCeDataAdapter
        Inherits DbDataAdapter
    End Class

    ''' <summary>"Data Source=file": the file's backslashes are taken as the folder separator here.</summary>
    Public Class SqlCeConnection
        Inherits DbConnection
        Friend ReadOnly Inner As New SQLiteConnection

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public Overrides Property ConnectionString As String
            Get
                Return Inner.ConnectionString
            End Get
            Set(value As String)
                Dim b As New DbConnectionStringBuilder With {.ConnectionString = value}
                b("Data Source") = CStr(b("Data Source")).Replace("\"c, IO.Path.DirectorySeparatorChar)
                Inner.ConnectionString = b.ConnectionString
            End Set
        End Property

        Public Overrides ReadOnly Property DataSource As String
            Get
                Return New DbConnectionStringBuilder With {.ConnectionString = ConnectionString}.Item("Data Source")
            End Get
        End Property

        Public Overrides ReadOnly Property Database As String
            Get
                Return Inner.Database
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion As String
            Get
                Return Inner.ServerVersion
            End Get
        End Property

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return Inner.State
            End Get
        End Property

        Public Overrides Sub ChangeDatabase(databaseName As String)
            Inner.ChangeDatabase(databaseName)
        End Sub

        Public Overrides Sub Open()
            Inner.Open()
        End Sub

        Public Overrides Sub Close()
            Inner.Close()
        End Sub

        Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
            Return Inner.BeginTransaction(isolationLevel)
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New SqlCeCommand With {.Connection = Me}
        End Function
    End Class

    Public Class SqlCeCommand
        Inherits DbCommand
        Private ReadOnly m_Inner As New SQLiteCommand
        Private m_Connection As DbConnection
        Private m_Text As String

        Public Overrides Property CommandText As String
            Get
                Return m_Text
            End Get
            Set(value As String)
                m_Text = value
                Dim top = Regex.Match(If(value, ""), "^\s*SELECT\s+TOP\s*\(?\s*(\d+)\s*\)?", RegexOptions.IgnoreCase)
                m_Inner.CommandText = If(top.Success, "SELECT " & value.Substring(top.Length).TrimEnd().TrimEnd(";"c) & " LIMIT " & top.Groups(1).Value, value)
            End Set
        End Property

        Public Overrides Property CommandTimeout As Integer
            Get
                Return m_Inner.CommandTimeout
            End Get
            Set(value As Integer)
                m_Inner.CommandTimeout = value
            End Set
        End Property

        Public Overrides Property CommandType As CommandType
            Get
                Return m_Inner.CommandType
            End Get
            Set(value As CommandType)
                m_Inner.CommandType = value
            End Set
        End Property

        Public Overrides Property DesignTimeVisible As Boolean

        Public Overrides Property UpdatedRowSource As UpdateRowSource
            Get
                Return m_Inner.UpdatedRowSource
            End Get
            Set(value As UpdateRowSource)
                m_Inner.UpdatedRowSource = value
            End Set
        End Property

        Protected Overrides Property DbConnection As DbConnection
            Get
                Return m_Connection
            End Get
            Set(value As DbConnection)
                m_Connection = value
                m_Inner.Connection = If(TypeOf value Is SqlCeConnection, CType(value, SqlCeConnection).Inner, value)
            End Set
        End Property

        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return m_Inner.Parameters
            End Get
        End Property

        Protected Overrides Property DbTransaction As DbTransaction
            Get
                Return m_Inner.Transaction
            End Get
            Set(value As DbTransaction)
                m_Inner.Transaction = value
            End Set
        End Property

        Public Overrides Sub Cancel()
            m_Inner.Cancel()
        End Sub

        Public Overrides Sub Prepare()
            m_Inner.Prepare()
        End Sub

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return New SQLiteParameter()
        End Function

        Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
            Return m_Inner.ExecuteReader(behavior)
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            Return m_Inner.ExecuteNonQuery()
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Return m_Inner.ExecuteScalar()
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then m_Inner.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class
End Namespace
