' Synchronises one Rundgang, identified by its Guid, between the server database and a local SQL
' CE file, using the Sync Framework's offline server and client providers. SyncRG builds the
' server provider, whose schema GetSchema reads from every table in the BGH schema. It then
' creates or updates the local .sdf file and has CreateSyncTablesAndAdapters add one bidirectional
' table and one filtered adapter per table. The filter parameter names used in the adapters
' (@rgid, @rgidprevious, @rkvid) must match the SyncParameters that SyncRG adds before Synchronize
' runs. Any error is caught and sent to LogHandler.ShowError rather than rethrown.
Imports Microsoft.Synchronization.Data.Server
Imports Microsoft.Synchronization.Data.SqlServerCe
Imports Microsoft.Synchronization
Imports Microsoft.Synchronization.Data
Imports System.Data
Imports System.Data.SqlClient
Imports TORTERIO
Imports TORTERIO.XMLStructure
Imports System.Data.SqlServerCe
Imports System.IO


Public Module ModDBSync
    ''' <summary>
    ''' Synchronisiert einen Rundgang
    ''' </summary>
    ''' <param name="ds">Datasource vom Server</param>
    ''' <param name="rgId">Rundgangs-Guid</param>
    ''' <remarks></remarks>
    Public Sub SyncRG(ds As TORTERIODataSource, rgId As Guid, localPath As String, Optional RKV_ID As String = "")
        ' Every exception, including one raised inside Synchronize, ends in this Catch, so the
        ' caller gets neither an exception nor a result telling it the sync failed.
        Try
            'Setup server
            Dim serverSyncProvider As New DbServerSyncProvider
            serverSyncProvider.Connection = ds.Connection
            ' The schema covers every BGH table, including the _Tmp and filestream tables that
            ' CreateSyncTablesAndAdapters later leaves out of the sync.
            serverSyncProvider.Schema = GetSchema(ds)

            Dim agent As New SyncAgent
            agent.RemoteProvider = serverSyncProvider

            'Setup client
            Dim Dateiname As String = localPath & "\BGH__" & rgId.ToString & ".sdf"
            ' There is one local file per Rundgang: a localPath of "C:\data" gives
            ' "C:\data\BGH__<guid>.sdf". A localPath that already ends in a backslash yields a
            ' doubled backslash.
            Dim localConnectionString As String = "Data Source=" & Dateiname

            'SQLCE-DB moppeln!
            If System.IO.File.Exists(Dateiname) Then
                Dim dsCE As TORTERIOSqlCEServerDS = New TORTERIOSqlCEServerDS(Dateiname)
                ' TOP(0) returns the column list without any rows. A local file that already
                ' exists but lacks RG_ID in this history table gets the column added before the
                ' sync runs.
                If Not dsCE.RunQuery("SELECT top(0) * from [BGH.RG_ELEMENTE_HISTORIE_DATEN]").Columns.Contains("RG_ID") Then
                    dsCE.ExcecuteNonQuery("ALTER TABLE [BGH.RG_ELEMENTE_HISTORIE_DATEN] ADD COLUMN RG_ID uniqueidentifier NULL")
                End If
            End If
            ' This is checked after the upgrade block, so only a missing file is created, and it
            ' starts empty. Its tables come from the server schema through
            ' UploadExistingOrCreateNewTable.
            If Not System.IO.File.Exists(Dateiname) Then
                Dim ceEngine As SqlCeEngine = New SqlCeEngine(localConnectionString)
                ceEngine.CreateDatabase()
                ceEngine.Dispose()
            End If
            Dim clientSyncProvider As New SqlCeClientSyncProvider(localConnectionString)
            agent.LocalProvider = clientSyncProvider

            'Setup sync group and tables 
            Dim tables As List(Of SyncTable) = New List(Of SyncTable)
            Dim adapters As New List(Of Microsoft.Synchronization.Data.Server.SyncAdapter)
            Dim allChangesSyncGroup As New SyncGroup("AllChanges")
            ' The call fills both lists. The adapters go to the server provider and the tables to
            ' the agent configuration, matched by table name.
            CreateSyncTablesAndAdapters(ds, rgId, SyncDirection.Bidirectional, allChangesSyncGroup, tables, adapters, RKV_ID)
            For Each adapter As Microsoft.Synchronization.Data.Server.SyncAdapter In adapters
                serverSyncProvider.SyncAdapters.Add(adapter)
            Next
            For Each table As SyncTable In tables
                agent.Configuration.SyncTables.Add(table)
            Next

            'This needs to be added to avoid an excexption.  In practice you should get the native type by querying the schema of
            'the source database and then mapping that type to the DbType
            Dim newAnchorCommand As New SqlClient.SqlCommand()
            newAnchorCommand.CommandType = CommandType.Text
            ' The new anchor sits just below the lowest rowversion that is still active. Rows
            ' written by transactions open at this moment therefore fall into the next sync's
            ' range instead of being skipped. Binary(8) matches the size of a rowversion.
            newAnchorCommand.CommandText = "Select @sync_new_received_anchor = min_active_rowversion() - 1"
            Dim syncNewReceivedAnchorParam As New SqlParameter("@sync_new_received_anchor", SqlDbType.Binary, 8)
            syncNewReceivedAnchorParam.Direction = ParameterDirection.Output
            newAnchorCommand.Parameters.Add(syncNewReceivedAnchorParam)
            serverSyncProvider.SelectNewAnchorCommand = newAnchorCommand

            '// ClientIdCommand is not used, but a dummy SqlCommand has to be provided or an exected is raised
            ' Der Client Command wird anscheinend nicht gebraucht, den Parameter muss man aber angeben.
            Dim dummyCommand As New SqlClient.SqlCommand()
            dummyCommand.CommandType = CommandType.Text
            dummyCommand.CommandText = "SELECT @sync_originator_id = 1"
            dummyCommand.Parameters.Add("@sync_originator_id", SqlDbType.Int).Direction = ParameterDirection.Output
            serverSyncProvider.SelectClientIdCommand = dummyCommand

            ' The previous Rundgang's id is only used by the filters for the RG_ELEMENTE*, RG and
            ' QRR_AUFTRAG tables.
            Dim rgIdPrevious As Guid = DBLayer.SelectPreviousRundgangID(ds, rgId)
            ' Add parameter to holds our filter value
            ' parameter verknüpfung mit dem Server
            agent.Configuration.SyncParameters.Add(New SyncParameter("@rgid", rgId))
            agent.Configuration.SyncParameters.Add(New SyncParameter("@rgidprevious", rgIdPrevious))
            ' The appended "%" turns the LIKE filter into a prefix match: "123" matches "123" and
            ' "1234". The parameter is added under the same non-empty condition that adds the
            ' RKV_ID filter in the adapters.
            If RKV_ID <> String.Empty Then agent.Configuration.SyncParameters.Add(New SyncParameter("@rkvid", RKV_ID & "%"))

            ' The handler is empty, so progress is received but not reported anywhere.
            AddHandler agent.SessionProgress, AddressOf SessionProgress

            'Synchronize
            agent.Synchronize()

        Catch ex As Exception
            LogHandler.ShowError(GetType(ModDBSync), "Fehler beim Synchronisieren der Daten." & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    Private Sub SessionProgress(sender As Object, e As SessionProgressEventArgs)
    End Sub

    ''' <summary>
    ''' Gibt alle Tabellennamen zurück 
    ''' </summary>
    ''' <param name="ds">Datasource auf Server-DB</param>
    ''' <returns>Tabellennamen-DataTabe aus der DS "NAME"-Spalte</returns>
    ''' <remarks></remarks>
    Private Function GetTableNames(ds As TORTERIODataSource) As DataTable
        ' Returns one row per table in the BGH schema. Callers read its "name" column as "NAME",
        ' which works because DataTable column lookup ignores case.
        Dim dt As DataTable = ds.RunQuery("select * from sys.tables where schema_id = (select schema_id from sys.schemas where name='BGH')")
        Return dt
    End Function

    ''' <summary>
    ''' Gibt die Columns der angegebenen Tabelle zurück
    ''' </summary>
    ''' <param name="ds">Datasource auf Server-DB</param>
    ''' <returns>Column-Namen-Liste</returns>
    ''' <remarks></remarks>
    Private Function GetColumnNames(ds As TORTERIODataSource, tableName As String) As List(Of String)
        ' tableName arrives already qualified, for example "BGH.RG". The columns come back in
        ' their declared order.
        Dim dt As DataTable = ds.RunQuery("select * from sys.columns where [object_id] =  OBJECT_ID('" & tableName & "') order by column_id")

        Dim Columns As New List(Of String)

        If Not dt Is Nothing Then
            If dt.Rows.Count > 0 Then
                For Each r As DataRow In dt.Rows
                    Dim sName As String = r.Item("name").ToString.ToLower
                    ' The two timestamp columns are left out because they are set as the creation
                    ' and update tracking columns, not as data columns. The test ignores case, but
                    ' the name that is added keeps its original case.
                    If sName <> "create_timestamp" AndAlso sName <> "update_timestamp" Then
                        Columns.Add(r.Item("name").ToString)
                    End If
                Next
            End If
        End If

        ' If the query gives null or no rows, the list is empty and the table's adapter gets no
        ' data columns.
        Return Columns
    End Function

    ''' <summary>
    ''' Erzeugt das Replikationsschema fürr den Server-Provider
    ''' </summary>
    ''' <param name="ds">Datasource</param>
    ''' <returns>SyncSchema-Objekt</returns>
    ''' <remarks></remarks>
    Private Function GetSchema(ds As TORTERIODataSource) As SyncSchema
        Dim selectedTables As DataSet = New DataSet()
        Dim tableNames As DataTable = GetTableNames(ds)
        For Each row As DataRow In tableNames.Rows
            Dim sTableName As String = "BGH." & row("NAME")
            Dim adapter As SqlDataAdapter = New SqlDataAdapter("select * from " & sTableName, ds.Connection)
            ' Each table's structure, including its keys, goes into the DataSet as a DataTable
            ' named "BGH.<name>", which SyncSchema then uses to describe the table.
            adapter.FillSchema(selectedTables, SchemaType.Source, sTableName)
        Next

        Return New SyncSchema(selectedTables)
    End Function

    ''' <summary>
    ''' Kompliziertgemachte Replikation für Rundgänge...
    ''' </summary>
    ''' <param name="ds">Datasource auf Server-DB</param>
    ''' <param name="rgId">Rundgangs-Guid</param>
    ''' <param name="direction">Richtung der Synchronisierung</param>
    ''' <param name="syncGroup">Das Gruppen-Objekt</param>
    ''' <param name="syncTables">Enthält alle SyncTables</param>
    ''' <param name="syncAdapters">Enthält alle SyncAdapters</param>
    ''' <remarks></remarks>
    Private Sub CreateSyncTablesAndAdapters(ds As TORTERIODataSource, rgId As Guid, direction As SyncDirection, syncGroup As SyncGroup, ByRef syncTables As List(Of SyncTable), ByRef syncAdapters As List(Of Microsoft.Synchronization.Data.Server.SyncAdapter), RKV_ID As String)
        Dim tables As DataTable = GetTableNames(ds)
        For Each row As DataRow In tables.Rows
            ' Tables whose names start with "_Tmp" (case-sensitive) or contain "filestream" in any
            ' case get neither a SyncTable nor an adapter.
            If Not row("NAME").ToString.StartsWith("_Tmp") AndAlso Not row("NAME").ToString.ToLower.Contains("filestream") Then
                Dim sTableName As String = "BGH." & row("NAME")

                Dim syncTable As New SyncTable(sTableName)
                syncTable.SyncDirection = direction
                ' An existing client table is used as it is. Only a missing one is created from
                ' the server schema.
                syncTable.CreationOption = TableCreationOption.UploadExistingOrCreateNewTable
                syncTable.SyncGroup = syncGroup
                syncTables.Add(syncTable)

                'Create 'server' sync adatper 
                Dim adapterBuilder As New SqlSyncAdapterBuilder
                adapterBuilder.Connection = ds.Connection
                adapterBuilder.SyncDirection = direction
                adapterBuilder.TableName = sTableName

                Dim Columns As List(Of String) = GetColumnNames(ds, sTableName)

                adapterBuilder.DataColumns.AddRange(Columns.ToArray)
                adapterBuilder.CreationTrackingColumn = "create_timestamp"
                adapterBuilder.UpdateTrackingColumn = "update_timestamp"

                'Possible filtered?
                If Columns.Contains("RG_ID") Then
                    ' Rows with a NULL RG_ID belong to no single Rundgang, so every local database
                    ' receives them.
                    adapterBuilder.FilterClause = "(RG_ID=@rgid or RG_ID is NULL)"
                    Dim p As New SqlParameter("@rgid", SqlDbType.UniqueIdentifier)
                    p.DbType = DbType.Guid
                    adapterBuilder.FilterParameters.Add(p)

                    ' Like with "BGH.RG_ELEMENTE*" matches every table with that prefix. For these
                    ' tables, and for RG and QRR_AUFTRAG, the filter is replaced so that the
                    ' previous Rundgang's rows come down as well.
                    If sTableName.ToUpper Like "BGH.RG_ELEMENTE*" Or sTableName.ToUpper = "BGH.RG" Or sTableName.ToUpper = "BGH.QRR_AUFTRAG" Then
                        adapterBuilder.FilterClause = "(RG_ID=@rgid or RG_ID is NULL or RG_ID=@rgidprevious)"
                        Dim prev As New SqlParameter("@rgidprevious", SqlDbType.UniqueIdentifier)
                        prev.DbType = DbType.Guid
                        adapterBuilder.FilterParameters.Add(prev)

                    End If

                End If

                If RKV_ID <> String.Empty AndAlso sTableName.ToUpper Like "BGH.QRR*" AndAlso Columns.Contains("RKV_ID") Then
                    ' With an RG_ID filter already set, the result is "(RG_ID=@rgid or RG_ID is
                    ' NULL) AND RKV_ID like @rkvid"; without one, it is just the RKV_ID part. An
                    ' unset FilterClause compares equal to String.Empty in VB, so no leading AND
                    ' is added.
                    adapterBuilder.FilterClause &= If(adapterBuilder.FilterClause <> String.Empty, " AND ", "") & "RKV_ID like @rkvid"
                    Dim p As New SqlParameter("@rkvid", SqlDbType.NVarChar)
                    p.DbType = DbType.String
                    adapterBuilder.FilterParameters.Add(p)
                End If


                Dim syncAdapter As Microsoft.Synchronization.Data.Server.SyncAdapter = adapterBuilder.ToSyncAdapter()
                ' The generated insert command's anchor parameters are set to Binary so they match
                ' the 8-byte binary value that SelectNewAnchorCommand returns.
                CType(syncAdapter.SelectIncrementalInsertsCommand.Parameters("@sync_last_received_anchor"), SqlParameter).DbType = DbType.Binary
                CType(syncAdapter.SelectIncrementalInsertsCommand.Parameters("@sync_new_received_anchor"), SqlParameter).DbType = DbType.Binary
                syncAdapters.Add(syncAdapter)
            End If
        Next
    End Sub

End Module
