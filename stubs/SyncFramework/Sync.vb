' Stand-in for the Microsoft Sync Framework 2.x for ADO.NET (Microsoft.Synchronization.Data,
' .Server, .SqlServerCe; not served by any registry). Only what ModDBSync calls: the agent pulls
' each table's rows through its server adapter's filter and the client provider keeps them in the
' local file through the SqlServerCe stand-in: a table the file has is used as it is and gets
' the pulled rows in place of its own, a missing one is made from the pulled columns. Uploads are
' not carried.
Imports System.Data.Common

Namespace Microsoft.Synchronization
    Public Class SessionProgressEventArgs
        Inherits EventArgs
        Public Property TableName As String
    End Class

    Public Class SyncAgent
        Public Property RemoteProvider As Data.Server.DbServerSyncProvider
        Public Property LocalProvider As Data.SqlServerCe.SqlCeClientSyncProvider
        Public Property Configuration As New Data.SyncConfiguration
        Public Event SessionProgress As EventHandler(Of SessionProgressEventArgs)

        Public Sub Synchronize()
            For Each t In Configuration.SyncTables
                Dim adapter = RemoteProvider.SyncAdapters.First(Function(a) a.TableName = t.TableName)
                Dim cmd = RemoteProvider.Connection.CreateCommand()
                cmd.CommandText = "SELECT * FROM " & t.TableName & If(String.IsNullOrEmpty(adapter.FilterClause), "", " WHERE " & adapter.FilterClause)
                For Each p In Configuration.SyncParameters.Where(Function(x) cmd.CommandText.Contains(x.Name))
                    Dim dp = cmd.CreateParameter()
                    dp.ParameterName = p.Name
                    dp.Value = p.Value
                    cmd.Parameters.Add(dp)
                Next
                Dim table As New DataTable(t.TableName)
                If RemoteProvider.Connection.State <> ConnectionState.Open Then RemoteProvider.Connection.Open()
                Using r = cmd.ExecuteReader()
                    table.Load(r)
                End Using
                LocalProvider.Write(table)
                RaiseEvent SessionProgress(Me, New SessionProgressEventArgs With {.TableName = t.TableName})
            Next
        End Sub
    End Class
End Namespace

Namespace Microsoft.Synchronization.Data
    Public Enum SyncDirection
        DownloadOnly
        UploadOnly
        Bidirectional
        Snapshot
    End Enum

    Public Enum TableCreationOption
        CreateNewTableOrFail
        DropExistingOrCreateNewTable
        TruncateExistingOrCreateNewTable
        UploadExistingOrCreateNewTable
        UseExistingTableOrFail
    End Enum

    Public Class SyncGroup
        Public Property GroupName As String
        Public Sub New(name As String)
            GroupName = name
        End Sub
    End Class

    Public Class SyncTable
        Public Property TableName As String
        Public Property SyncDirection As SyncDirection
        Public Property CreationOption As TableCreationOption
        Public Property SyncGroup As SyncGroup
        Public Sub New(name As String)
            TableName = name
        End Sub
    End Class

    Public Class SyncParameter
        Public Property Name As String
        Public Property Value As Object
        Public Sub New(name As String, value As Object)
            Me.Name = name
            Me.Value = value
        End Sub
    End Class

    Public Class SyncConfiguration
        Public Property SyncTables As New List(Of SyncTable)
        Public Property SyncParameters As New List(Of SyncParameter)
    End Class

    Public Class SyncSchema
        Public Property SchemaDataSet As DataSet
        Public Sub New(ds As DataSet)
            SchemaDataSet = ds
        End Sub
    End Class
End Namespace

Namespace Microsoft.Synchronization.Data.Server
    Public Class SyncAdapter
        Public Property TableName As String
        Public Property FilterClause As String
        Public Property SelectIncrementalInsertsCommand As DbCommand
    End Class

    Public Class DbServerSyncProvider
        Public Property Connection As DbConnection
        Public Property Schema As SyncSchema
        Public Property SyncAdapters As New List(Of SyncAdapter)
        Public Property SelectNewAnchorCommand As DbCommand
        Public Property SelectClientIdCommand As DbCommand
    End Class

    ''' <summary>Builds the adapter of one table; the insert query carries the filter and the anchors.</summary>
    Public Class SqlSyncAdapterBuilder
        Public Property Connection As DbConnection
        Public Property SyncDirection As SyncDirection
        Public Property TableName As String
        Public Property DataColumns As New List(Of String)
        Public Property CreationTrackingColumn As String
        Public Property UpdateTrackingColumn As String
        Public Property FilterClause As String
        Public Property FilterParameters As New List(Of System.Data.SqlClient.SqlParameter)

        Public Function ToSyncAdapter() As SyncAdapter
            Dim cmd As New System.Data.SqlClient.SqlCommand("SELECT * FROM " & TableName & " WHERE " & CreationTrackingColumn & " > @sync_last_received_anchor AND " & CreationTrackingColumn & " <= @sync_new_received_anchor" & If(String.IsNullOrEmpty(FilterClause), "", " AND " & FilterClause))
            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@sync_last_received_anchor", SqlDbType.Timestamp))
            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@sync_new_received_anchor", SqlDbType.Timestamp))
            For Each p In FilterParameters
                cmd.Parameters.Add(p)
            Next
            Return New SyncAdapter With {.TableName = TableName, .FilterClause = FilterClause, .SelectIncrementalInsertsCommand = cmd}
        End Function
    End Class
End Namespace

Namespace Microsoft.Synchronization.Data.SqlServerCe
    ''' <summary>The local side: the tables are kept in the file of the connection string.</summary>
    Public Class SqlCeClientSyncProvider
        Private ReadOnly m_ConnectionString As String
        Public Sub New(connectionString As String)
            m_ConnectionString = connectionString
        End Sub

        Friend Sub Write(table As DataTable)
            Using c As New System.Data.SqlServerCe.SqlCeConnection(m_ConnectionString)
                c.Open()
                Using tr = c.BeginTransaction(), cmd = c.CreateCommand()
                    cmd.Transaction = tr
                    cmd.CommandText = "SELECT COUNT(*) FROM sqlite_master WHERE type = 'table' AND name = @name"
                    cmd.Parameters.Add(New System.Data.SQLite.SQLiteParameter("@name", table.TableName))
                    Dim cols = table.Columns.Cast(Of DataColumn)()
                    If CLng(cmd.ExecuteScalar()) = 0 Then
                        cmd.CommandText = "CREATE TABLE [" & table.TableName & "] (" & String.Join(", ", cols.Select(Function(col) "[" & col.ColumnName & "] " & CeType(col.DataType))) & ")"
                    Else
                        cmd.CommandText = "DELETE FROM [" & table.TableName & "]"
                    End If
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "INSERT INTO [" & table.TableName & "] (" & String.Join(", ", cols.Select(Function(col) "[" & col.ColumnName & "]")) & ") VALUES (" & String.Join(", ", cols.Select(Function(col) "@p" & col.Ordinal)) & ")"
                    For Each row As DataRow In table.Rows
                        cmd.Parameters.Clear()
                        For Each col In cols
                            cmd.Parameters.Add(New System.Data.SQLite.SQLiteParameter("@p" & col.Ordinal, row(col)))
                        Next
                        cmd.ExecuteNonQuery()
                    Next
                    tr.Commit()
                End Using
            End Using
        End Sub

        ''' <summary>The SQL Server Compact type of a column of the pulled rows.</summary>
        Private Shared Function CeType(t As Type) As String
            Select Case t
                Case GetType(Guid) : Return "uniqueidentifier"
                Case GetType(Boolean) : Return "bit"
                Case GetType(Byte) : Return "tinyint"
                Case GetType(Short) : Return "smallint"
                Case GetType(Integer) : Return "int"
                Case GetType(Long) : Return "bigint"
                Case GetType(Decimal) : Return "numeric"
                Case GetType(Single) : Return "real"
                Case GetType(Double) : Return "float"
                Case GetType(DateTime) : Return "datetime"
                Case GetType(Byte()) : Return "varbinary"
                Case Else : Return "ntext"
            End Select
        End Function
    End Class
End Namespace
