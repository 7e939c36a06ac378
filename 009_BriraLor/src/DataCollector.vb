Imports System.Data.Common
Imports System.Data.SqlClient
Imports Autodesk.Revit.DB
Imports TORTERIO.XMLStructure

Namespace Global.DataCollector.Core

    ''' <summary>
    ''' SQL Server access from a connection string, through TORTERIOSqlServerDS: its settings
    ''' (appSettings TORTERIO.SqlServer.*, environment TORTERIO_SQLSERVER_*) take the place of
    ''' the server, database and login the string names.
    ''' </summary>
    Public Class ISHDB
        Private ReadOnly m_DataSource As TORTERIODataSource

        Public Sub New(connString As String)
            Dim b As New SqlConnectionStringBuilder(connString)
            m_DataSource = New TORTERIOSqlServerDS(b.DataSource, b.InitialCatalog, b.UserID, b.Password)
        End Sub

        Public Function RunNonQuery(sql As String, Optional params As List(Of DbParameter) = Nothing) As Integer
            Return m_DataSource.ExcecuteNonQuery(sql, If(params, New List(Of DbParameter)).ToArray())
        End Function

        Public Function RunQuery(sql As String) As DataTable
            Return m_DataSource.RunQuery(sql)
        End Function
    End Class

    Public Class RevitFunctions

        ''' <summary>Starts a new transaction of the name on the document and hands it back in tr.</summary>
        Public Shared Sub StartTransaction(doc As Document, ByRef tr As Transaction, name As String)
            tr = New Transaction(doc, name)
            tr.Start()
        End Sub

        ''' <summary>Commits or rolls back, then releases the transaction.</summary>
        Public Shared Sub FinishTransaction(tr As Transaction, commit As Boolean)
            If commit Then tr.Commit() Else tr.RollBack()
            tr.Dispose()
        End Sub
    End Class

End Namespace
