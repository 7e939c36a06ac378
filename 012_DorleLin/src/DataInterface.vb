' Gives the program one shared point of access to a logging database of sources, nodes and
' timestamped log values. Most public methods require the data source set by an InitDataSource
' overload. They either call a named stored procedure with parameters built by that data source or
' run a query text, and return a scalar, a DataRow, a DataTable or Node objects. Overloads taking
' a source GUID and a node name resolve both to integer ids through GetSourceId and GetNodeId,
' then hand off to the id-based overload. Multi-row writes share one transaction on the opened
' connection, and bulk import runs BeginBulkInsert, then BulkInsert, then EndBulkInsert.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports TORTERIO.XMLStructure


''' <summary>
''' Every member is Shared, so one data source and one bulk-import state serve the whole process and
''' every caller.
''' </summary>
Public Class DataInterface

    ''' <summary>
    ''' Stays Nothing until an InitDataSource overload runs; while it is Nothing, the guarded
    ''' methods throw "Datasource not initialized".
    ''' </summary>
    Private Shared m_ds As TORTERIO.XMLStructure.TORTERIODataSource = Nothing
    ''' <summary>
    ''' Becomes True only after the GetSources probe in CheckDatasource completes without an
    ''' exception. It can stay False while m_ds is already set.
    ''' </summary>
    Private Shared m_Initialized As Boolean = False
    ''' <summary>
    ''' Set by BeginBulkInsert and cleared by EndBulkInsert, marking the span of a bulk import.
    ''' </summary>
    Private Shared m_BulkActive As Boolean = False
    ''' <summary>
    ''' Maps each node of the current bulk import to the highest sequence it had before the import.
    ''' The same instance is handed to the caller of BeginBulkInsert, so clearing it here empties
    ''' the caller's view too.
    ''' </summary>
    Private Shared m_StartSequences As New Dictionary(Of Node, BulkNodeInfo)

    ''' <summary>
    ''' Reflects only the outcome of the last CheckDatasource probe, not whether m_ds is set.
    ''' </summary>
    Public Shared ReadOnly Property Initialized As Boolean
        Get
            Return m_Initialized
        End Get
    End Property

    ''' <summary>
    ''' Takes a data source object the caller has already built, then probes it.
    ''' </summary>
    Public Shared Sub InitDataSource(ds As TORTERIO.XMLStructure.TORTERIODataSource)
        m_ds = ds
        CheckDatasource()
    End Sub

    ''' <summary>
    ''' Builds a SQL Server data source from the four connection values, then probes it.
    ''' </summary>
    Public Shared Sub InitDataSource(server As String, database As String, user As String, passwd As String)
        m_ds = New TORTERIOSqlServerDS(server, database, user, passwd)
        CheckDatasource()
    End Sub

    ''' <summary>
    ''' Probes the data source by running a real query. Any exception is caught here, so
    ''' initialization never throws, and m_Initialized keeps its earlier value on failure.
    ''' </summary>
    Private Shared Sub CheckDatasource()
        Try
            If m_ds IsNot Nothing Then
                ' The returned table is discarded; the probe only needs the query to succeed.
                GetSources()
                m_Initialized = True
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Looks up the integer id of a source through spGetSourceId and converts the scalar result
    ''' with CInt.
    ''' </summary>
    Public Shared Function GetSourceId(SourceGUID As Guid) As Integer
        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")

        Return CInt(m_ds.ExcecuteProcedureSkalar("spGetSourceId", m_ds.GetNewParameter("@sourceguid", SourceGUID)))
    End Function

    ''' <summary>
    ''' Returns the first matching row. With no row for the id, Rows(0) throws an
    ''' IndexOutOfRangeException.
    ''' </summary>
    Public Shared Function GetSourceInfo(SourceId As Integer) As DataRow
        Dim table As DataTable = Nothing
        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")

        ' The Integer id is concatenated into the query text, so only its digits reach the SQL.
        table = m_ds.RunQuery("SELECT * FROM LogSource WHERE SourceId=" & SourceId)
        Return table.Rows(0)
    End Function


    ''' <summary>
    ''' Returns every source sorted by Name. CheckDatasource also runs it as its connectivity probe.
    ''' </summary>
    Public Shared Function GetSources() As DataTable
        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")

        Return m_ds.RunQuery("SELECT * FROM LogSource order by Name")
    End Function


    ''' <summary>
    ''' Resolves a node name within one source to its node id via spGetNodeId. Node names are scoped
    ''' by source id here.
    ''' </summary>
    Public Shared Function GetNodeId(sourceId As Integer, nodeName As String) As Integer
        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")

        Return CInt(m_ds.ExcecuteProcedureSkalar("spGetNodeId", m_ds.GetNewParameter("@sourceid", sourceId), m_ds.GetNewParameter("@nodename", nodeName)))


    End Function

    ''' <summary>
    ''' Creates a source row through spCreateLogSource and returns the id the procedure yields as
    ''' its scalar result.
    ''' </summary>
    Public Shared Function CreateLogSource(name As String, type As LogValueTypes, comment As String, guid As Guid) As Integer
        Dim ID As Integer
        ' In VB the bound 3 is the upper index, so this array holds four parameters, indexes 0 to
        ' 3.
        Dim params(3) As DbParameter

        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")

        Try

            params(0) = m_ds.GetNewParameter("@name", name)
            params(1) = m_ds.GetNewParameter("@type", type)
            params(2) = m_ds.GetNewParameter("@comment", comment)
            params(3) = m_ds.GetNewParameter("@guid", guid)

            ID = CInt(m_ds.ExcecuteProcedureSkalar("spCreateLogSource", params))


        Catch ex As Exception
            Throw ex
        End Try


        Return ID
    End Function

    ''' <summary>
    ''' Resolves the GUID to a source id first, so an unknown GUID fails before anything is
    ''' inserted.
    ''' </summary>
    Public Shared Function CreateNode(sourceGuid As System.Guid, Name As String, DisplayName As String, Description As String, valueType As LogValueTypes, nodeType As NodeTypes) As Integer
        Dim SrcID As Integer

        SrcID = GetSourceId(sourceGuid)

        Return CreateNode(SrcID, Name, DisplayName, Description, valueType, nodeType)
    End Function

    ''' <summary>
    ''' Copies the fields out of the Node. The new id is only returned and is not written back to
    ''' the Node.
    ''' </summary>
    Public Shared Function CreateNode(Node As Node) As Integer
        Return CreateNode(Node.SourceId, Node.Name, Node.DisplayName, Node.Description, Node.ValueType, Node.NodeType)
    End Function

    ''' <summary>
    ''' Inserts one node with a single procedure call and no explicit transaction.
    ''' </summary>
    Public Shared Function CreateNode(sourceId As Integer, Name As String, DisplayName As String, Description As String, valueType As LogValueTypes, nodeType As NodeTypes) As Integer
        Dim NodeID As Integer
        Dim params(5) As DbParameter


        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")

        Try

            params(0) = m_ds.GetNewParameter("@sourceId", sourceId)
            params(1) = m_ds.GetNewParameter("@name", Name)
            params(2) = m_ds.GetNewParameter("@displayname", DisplayName)
            params(3) = m_ds.GetNewParameter("@description", Description)
            params(4) = m_ds.GetNewParameter("@valuetype", valueType)
            params(5) = m_ds.GetNewParameter("@nodetype", nodeType)

            NodeID = CInt(m_ds.ExcecuteProcedureSkalar("spCreateNode", params))
        Catch ex As Exception
            Throw ex
        End Try

        Return NodeID
    End Function
    Public Shared Function CreateNode(sourceId As Integer, Name As String, DisplayName As String, Description As String, valueType As LogValueTypes, nodeType As NodeTypes, subNodes As List(Of Node)) As Integer
        Dim NodeID As Integer
        Dim Transaktion As DbTransaction = Nothing
        Dim params(5) As DbParameter


        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")

        Try

            params(0) = m_ds.GetNewParameter("@sourceId", sourceId)
            params(1) = m_ds.GetNewParameter("@name", Name)
            params(2) = m_ds.GetNewParameter("@displayname", DisplayName)
            params(3) = m_ds.GetNewParameter("@description", Description)
            params(4) = m_ds.GetNewParameter("@valuetype", valueType)
            params(5) = m_ds.GetNewParameter("@nodetype", nodeType)

            ' The connection must be open before BeginTransaction can be called on it.
            m_ds.OpenConnection()

            ' Begin a local transaction. 
            Transaktion = m_ds.Connection.BeginTransaction()

            ' Passing the transaction makes the procedure run on the same connection and inside
            ' it.
            NodeID = CInt(m_ds.ExcecuteProcedureSkalar("spCreateNode", Transaktion, params))

            ' Seven slots, because sub nodes also carry @parentid. The array is reused, but every
            ' slot is overwritten each pass, so no child sees another child's values.
            Dim SubParams(6) As DbParameter
            ' A Nothing list throws here, inside the Try, so the already-inserted parent is rolled
            ' back.
            For Each Node In subNodes
                SubParams(0) = m_ds.GetNewParameter("@sourceId", Node.SourceId)
                SubParams(1) = m_ds.GetNewParameter("@parentid", NodeID)
                SubParams(2) = m_ds.GetNewParameter("@name", Node.Name)
                SubParams(3) = m_ds.GetNewParameter("@displayname", Node.DisplayName)
                SubParams(4) = m_ds.GetNewParameter("@description", Node.Description)
                SubParams(5) = m_ds.GetNewParameter("@valuetype", Node.ValueType)
                SubParams(6) = m_ds.GetNewParameter("@nodetype", Node.NodeType)

                ' Stores each generated child id on its node in the caller's list, so callers can
                ' read the ids after return.
                Node.NodeId = CInt(m_ds.ExcecuteProcedureSkalar("spCreateSubNode", Transaktion, SubParams))

            Next

            ' Commit is reached only after the parent and every child call succeeded.
            Transaktion.Commit()
            Transaktion.Dispose()

        Catch ex As Exception
            ' The transaction is Nothing when the failure came before BeginTransaction, for
            ' example while opening the connection, and then there is nothing to roll back.
            If Transaktion IsNot Nothing Then
                Transaktion.Rollback()
                Transaktion.Dispose()
            End If
            Throw ex
        End Try

        Return NodeID
    End Function

    ''' <summary>
    ''' Unlike CreateNode, this signature takes nodeType before valueType, so positional callers
    ''' must keep this order.
    ''' </summary>
    Public Shared Sub SetNodeInfo(sourceId As Integer, nodeId As Integer, Name As String, DisplayName As String, Description As String, nodeType As NodeTypes, valueType As LogValueTypes)
        Dim params(6) As DbParameter
        Dim Transaktion As DbTransaction = Nothing

        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")

        Try


            params(0) = m_ds.GetNewParameter("@sourceId", sourceId)
            params(1) = m_ds.GetNewParameter("@nodeid", nodeId)
            params(2) = m_ds.GetNewParameter("@name", Name)
            params(3) = m_ds.GetNewParameter("@displayname", DisplayName)
            params(4) = m_ds.GetNewParameter("@description", Description)
            params(5) = m_ds.GetNewParameter("@valuetype", valueType)
            params(6) = m_ds.GetNewParameter("@nodetype", nodeType)

            m_ds.OpenConnection()

            ' The single update still runs in its own transaction, so a failure inside the
            ' procedure is rolled back.
            Transaktion = m_ds.Connection.BeginTransaction()

            Dim Result As Integer = CInt(m_ds.ExcecuteProcedureSkalar("spSetNodeInfo", Transaktion, params))

            Transaktion.Commit()
            Transaktion.Dispose()

        Catch ex As Exception
            If Transaktion IsNot Nothing Then
                Transaktion.Rollback()
                Transaktion.Dispose()
            End If
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Removes a node identified by source and node id; spDeleteNode decides what else goes with
    ''' it, inside one transaction.
    ''' </summary>
    Public Shared Sub DeleteNode(sourceId As Integer, nodeId As Integer)
        Dim params(1) As DbParameter
        Dim Transaktion As DbTransaction = Nothing


        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")

        Try


            params(0) = m_ds.GetNewParameter("@sourceId", sourceId)
            params(1) = m_ds.GetNewParameter("@nodeid", nodeId)

            m_ds.OpenConnection()

            Transaktion = m_ds.Connection.BeginTransaction()

            Dim Result As Integer = CInt(m_ds.ExcecuteProcedureSkalar("spDeleteNode", Transaktion, params))

            Transaktion.Commit()
            Transaktion.Dispose()

        Catch ex As Exception
            If Transaktion IsNot Nothing Then
                Transaktion.Rollback()
                Transaktion.Dispose()
            End If
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Name-based entry point: two lookups, then the id-based overload with no sub nodes and no
    ''' explicit time.
    ''' </summary>
    Public Shared Sub SetNodeValue(sourceGUID As Guid, nodeName As String, valueType As LogValueTypes, value As Object)
        Dim NodeId As Integer
        Dim SourceId As Integer
        SourceId = GetSourceId(sourceGUID)
        NodeId = GetNodeId(SourceId, nodeName)
        SetNodeValue(SourceId, NodeId, valueType, value)
    End Sub


    ''' <summary>
    ''' Chains through the overloads by passing Nothing for the sub nodes and then for the time.
    ''' </summary>
    Public Shared Sub SetNodeValue(sourceId As Integer, nodeId As Integer, valueType As LogValueTypes, value As Object)
        SetNodeValue(sourceId, nodeId, valueType, value, Nothing)
    End Sub

    Public Shared Sub SetNodeValue(sourceId As Integer, nodeId As Integer, valueType As LogValueTypes, value As Object, subNodes As List(Of Node))
        SetNodeValue(sourceId, nodeId, valueType, value, subNodes, Nothing)
    End Sub

    Public Shared Sub SetNodeValue(sourceId As Integer, nodeId As Integer, valueType As LogValueTypes, value As Object, subNodes As List(Of Node), valueTime As Date?)
        Dim params As List(Of DbParameter)
        Dim Transaktion As DbTransaction = Nothing

        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")

        Try

            params = New List(Of DbParameter)
            params.Add(m_ds.GetNewParameter("@sourceId", sourceId))
            params.Add(m_ds.GetNewParameter("@nodeid", nodeId))
            params.Add(m_ds.GetNewParameter("@valuetype", valueType))
            ' Both branches are Object, so the value is passed unconverted; the type tag alone
            ' picks the column.
            params.Add(m_ds.GetNewParameter("@valint", If(valueType = LogValueTypes.Integer, value, DBNull.Value)))
            params.Add(m_ds.GetNewParameter("@valfloat", If(valueType = LogValueTypes.Float, value, DBNull.Value)))
            params.Add(m_ds.GetNewParameter("@valstr", If(valueType = LogValueTypes.String, value, DBNull.Value)))
            ' Without a time the @valtime parameter is left out entirely instead of being sent as
            ' DBNull.
            If valueTime.HasValue Then
                params.Add(m_ds.GetNewParameter("@valtime", valueTime))
            End If

            m_ds.OpenConnection()

            Transaktion = m_ds.Connection.BeginTransaction()

            ' The parent value is written first; the sub node values follow in the same
            ' transaction.
            m_ds.ExcecuteProcedure("spSetNodeValue", Transaktion, params.ToArray())
            If subNodes IsNot Nothing Then
                For Each Node In subNodes
                    ' The list is reused, so it is cleared and rebuilt per sub node. ToArray hands
                    ' each call its own snapshot.
                    params.Clear()
                    params.Add(m_ds.GetNewParameter("@sourceId", Node.SourceId))
                    ' Sub nodes must already carry their NodeId, for example from the
                    ' transactional CreateNode overload.
                    params.Add(m_ds.GetNewParameter("@nodeid", Node.NodeId))
                    params.Add(m_ds.GetNewParameter("@valuetype", Node.ValueType))
                    params.Add(m_ds.GetNewParameter("@valint", If(Node.ValueType = LogValueTypes.Integer, Node.Value, DBNull.Value)))
                    params.Add(m_ds.GetNewParameter("@valfloat", If(Node.ValueType = LogValueTypes.Float, Node.Value, DBNull.Value)))
                    params.Add(m_ds.GetNewParameter("@valstr", If(Node.ValueType = LogValueTypes.String, Node.Value, DBNull.Value)))
                    ' Every sub node gets the same explicit time as the parent when one was given.
                    If valueTime.HasValue Then
                        params.Add(m_ds.GetNewParameter("@valtime", valueTime))
                    End If
                    m_ds.ExcecuteProcedure("spSetNodeValue", Transaktion, params.ToArray())
                Next

            End If
            Transaktion.Commit()
            Transaktion.Dispose()

        Catch ex As Exception
            If Transaktion IsNot Nothing Then
                Transaktion.Rollback()
                Transaktion.Dispose()
            End If
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Writes each entry of Node.LogValues with its own ValueTime as a separate call. There is no
    ''' transaction, so entries written before a failing one stay written.
    ''' </summary>
    Public Shared Sub SetNodeValue(Node As Node)
        Dim params As List(Of DbParameter)

        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")

        ' The connection is opened once, before the loop.
        m_ds.OpenConnection()

        Try
            For Each lg In Node.LogValues

                params = New List(Of DbParameter)
                params.Add(m_ds.GetNewParameter("@sourceId", Node.SourceId))
                params.Add(m_ds.GetNewParameter("@nodeid", Node.NodeId))
                params.Add(m_ds.GetNewParameter("@valuetype", lg.ValueType))
                params.Add(m_ds.GetNewParameter("@valint", If(lg.ValueType = LogValueTypes.Integer, lg.Value, DBNull.Value)))
                params.Add(m_ds.GetNewParameter("@valfloat", If(lg.ValueType = LogValueTypes.Float, lg.Value, DBNull.Value)))
                params.Add(m_ds.GetNewParameter("@valstr", If(lg.ValueType = LogValueTypes.String, lg.Value, DBNull.Value)))
                ' Unlike the other overload, @valtime is always sent here, taken from the entry
                ' itself.
                params.Add(m_ds.GetNewParameter("@valtime", lg.ValueTime))
                m_ds.ExcecuteProcedure("spSetNodeValue", params.ToArray())
            Next


        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Starts a bulk import. For each node it records the current highest sequence in LogValues,
    ''' then calls spCreateTempLogValuesTable. A node whose rows reach sequence 117 gets Sequence
    ''' 117; a node with no rows gets 0 through isnull. The returned dictionary is the shared one,
    ''' so the next Begin or End call clears it.
    ''' </summary>
    Public Shared Function BeginBulkInsert(nodes As IEnumerable(Of Node)) As Dictionary(Of Node, BulkNodeInfo)
        m_BulkActive = True
        ' Entries from an earlier import are dropped. Dictionary.Add throws ArgumentException if
        ' the same node appears twice in the input.
        m_StartSequences.Clear()

        For Each Node In nodes
            Dim Info As New BulkNodeInfo

            ' Both ids are integers concatenated into the query. isnull turns the NULL of an empty
            ' max into 0.
            Info.Sequence = CInt(m_ds.GetValue("select isnull(max(sequence),0) from LogValues where SourceId=" & Node.SourceId & " and NodeId=" & Node.NodeId))

            m_StartSequences.Add(Node, Info)
        Next

        ' The temporary table is created only after every start sequence has been captured.
        Dim cmd = m_ds.ExcecuteProcedureSkalar("spCreateTempLogValuesTable")


        Return m_StartSequences
    End Function

    ''' <summary>
    ''' Resets the shared bulk state before calling spFinishImport, so the state is already cleared
    ''' even if that call throws.
    ''' </summary>
    Public Shared Sub EndBulkInsert()

        m_BulkActive = False
        m_StartSequences.Clear()

        Dim cmd = m_ds.ExcecuteProcedureSkalar("spFinishImport")

    End Sub


    ''' <summary>
    ''' Copies a whole DataTable into the named table. m_ds.Connection must be a SqlConnection or
    ''' CType throws InvalidCastException. TableLock takes a bulk update lock for the copy, and with
    ''' no ColumnMappings, columns are matched by ordinal position.
    ''' </summary>
    Public Shared Sub BulkInsert(TableName As String, Table As DataTable)

        Dim bulkCopy As New SqlBulkCopy(CType(m_ds.Connection, SqlConnection), SqlBulkCopyOptions.TableLock, Nothing)
        bulkCopy.DestinationTableName = TableName
        bulkCopy.WriteToServer(Table)

    End Sub

    ''' <summary>
    ''' Same copy as above, but rows are streamed from the reader instead of held in a DataTable.
    ''' </summary>
    Public Shared Sub BulkInsert(TableName As String, reader As System.Data.IDataReader)

        Dim bulkCopy As New SqlBulkCopy(CType(m_ds.Connection, SqlConnection), SqlBulkCopyOptions.TableLock, Nothing)
        bulkCopy.DestinationTableName = TableName
        bulkCopy.WriteToServer(reader)

    End Sub


    ''' <summary>
    ''' Resolves the GUID and name, then returns the raw scalar from the id-based overload.
    ''' </summary>
    Public Shared Function GetNodeValue(SourceGUID As Guid, NodeName As String) As Object
        Dim NodeId As Integer
        Dim SourceId As Integer

        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")

        SourceId = GetSourceId(SourceGUID)
        NodeId = GetNodeId(SourceId, NodeName)
        Return GetNodeValue(SourceId, NodeId)

    End Function

    ''' <summary>
    ''' Returns the procedure's scalar unconverted, so callers must handle whatever type or DBNull
    ''' it yields.
    ''' </summary>
    Public Shared Function GetNodeValue(SourceId As Integer, NodeId As Integer) As Object
        Dim params(1) As DbParameter

        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")

        params(0) = m_ds.GetNewParameter("@sourceId", SourceId)
        params(1) = m_ds.GetNewParameter("@nodeid", NodeId)
        Return m_ds.ExcecuteProcedureSkalar("spGetNodeValue", params)

    End Function

    ''' <summary>
    ''' Lists the children of one parent node within a source through spGetSubNodes.
    ''' </summary>
    Public Shared Function GetSubNodes(SourceId As Integer, ParentNodeId As Integer) As DataTable
        Dim params(1) As DbParameter

        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")

        params(0) = m_ds.GetNewParameter("@sourceId", SourceId)
        params(1) = m_ds.GetNewParameter("@parentid", ParentNodeId)
        Return m_ds.ExcecuteProcedureQuery("spGetSubNodes", params)

    End Function


    ''' <summary>
    ''' Name-based form of the value-time lookup.
    ''' </summary>
    Public Shared Function GetNodeValueTime(SourceGUID As Guid, NodeName As String) As DateTime
        Dim NodeId As Integer
        Dim SourceId As Integer

        SourceId = GetSourceId(SourceGUID)
        NodeId = GetNodeId(SourceId, NodeName)
        Return GetNodeValueTime(SourceId, NodeId)

    End Function

    ''' <summary>
    ''' CDate converts the scalar; a DBNull result throws InvalidCastException.
    ''' </summary>
    Public Shared Function GetNodeValueTime(SourceId As Integer, NodeId As Integer) As DateTime
        Dim params(1) As DbParameter

        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")

        params(0) = m_ds.GetNewParameter("@sourceId", SourceId)
        params(1) = m_ds.GetNewParameter("@nodeid", NodeId)
        Return CDate(m_ds.ExcecuteProcedureSkalar("spGetNodeValueTime", params))

    End Function

    ''' <summary>
    ''' All three history overloads send the same five parameters and fill the unused filters with
    ''' DBNull, so the procedure can tell which filter was chosen. This one filters by start
    ''' sequence only.
    ''' </summary>
    Public Shared Function GetNodeHistory(SourceId As Integer, NodeId As Integer, startSequence As Integer) As DataTable
        Dim params(4) As DbParameter

        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")

        params(0) = m_ds.GetNewParameter("@sourceId", SourceId)
        params(1) = m_ds.GetNewParameter("@nodeid", NodeId)
        params(2) = m_ds.GetNewParameter("@startsequence", startSequence)
        params(3) = m_ds.GetNewParameter("@startlogtime", DBNull.Value)
        params(4) = m_ds.GetNewParameter("@endlogtime", DBNull.Value)
        Return m_ds.ExcecuteProcedureQuery("spGetNodeHistory", params)

    End Function

    ''' <summary>
    ''' Filters by start time only; sequence and end time go as DBNull.
    ''' </summary>
    Public Shared Function GetNodeHistory(SourceId As Integer, NodeId As Integer, startDate As DateTime) As DataTable
        Dim params(4) As DbParameter

        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")

        params(0) = m_ds.GetNewParameter("@sourceId", SourceId)
        params(1) = m_ds.GetNewParameter("@nodeid", NodeId)
        params(2) = m_ds.GetNewParameter("@startsequence", DBNull.Value)
        params(3) = m_ds.GetNewParameter("@startlogtime", startDate)
        params(4) = m_ds.GetNewParameter("@endlogtime", DBNull.Value)
        Return m_ds.ExcecuteProcedureQuery("spGetNodeHistory", params)

    End Function

    ''' <summary>
    ''' Filters by a time range; only the sequence is sent as DBNull.
    ''' </summary>
    Public Shared Function GetNodeHistory(SourceId As Integer, NodeId As Integer, startDate As DateTime, EndDate As DateTime) As DataTable
        Dim params(4) As DbParameter

        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")

        params(0) = m_ds.GetNewParameter("@sourceId", SourceId)
        params(1) = m_ds.GetNewParameter("@nodeid", NodeId)
        params(2) = m_ds.GetNewParameter("@startsequence", DBNull.Value)
        params(3) = m_ds.GetNewParameter("@startlogtime", startDate)
        params(4) = m_ds.GetNewParameter("@endlogtime", EndDate)
        Return m_ds.ExcecuteProcedureQuery("spGetNodeHistory", params)

    End Function

    ''' <summary>
    ''' History of every node of one source from a start time.
    ''' </summary>
    Public Shared Function GetSourceHistory(sourceId As Integer, startDate As DateTime) As DataTable
        Dim params(1) As DbParameter

        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")

        params(0) = m_ds.GetNewParameter("@sourceId", sourceId)
        params(1) = m_ds.GetNewParameter("@startlogtime", startDate)
        Return m_ds.ExcecuteProcedureQuery("spGetSourceHistory", params)

    End Function

    ''' <summary>
    ''' History across all sources from a start time.
    ''' </summary>
    Public Shared Function GetHistory(startDate As DateTime) As DataTable
        Dim params(0) As DbParameter

        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")

        params(0) = m_ds.GetNewParameter("@startlogtime", startDate)
        Return m_ds.ExcecuteProcedureQuery("spGetHistory", params)

    End Function


    ''' <summary>
    ''' Fetches the log value rows of one node at one log time through spGetLogValue.
    ''' </summary>
    Public Shared Function GetLogValue(SourceId As Integer, NodeId As Integer, LogTime As DateTime) As DataTable
        Dim params As List(Of DbParameter)

        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")
        params = New List(Of DbParameter)
        params.Add(m_ds.GetNewParameter("@sourceId", SourceId))
        params.Add(m_ds.GetNewParameter("@nodeid", NodeId))
        params.Add(m_ds.GetNewParameter("@logtime", LogTime))
        Return m_ds.ExcecuteProcedureQuery("spGetLogValue", params.ToArray())

    End Function

    ''' <summary>
    ''' Builds one Node from the first row of spGetNodeInfo. With no row it returns Nothing.
    ''' </summary>
    Public Shared Function GetNodeInfo(SourceId As Integer, NodeId As Integer) As Node
        Dim table As DataTable
        Dim Info As Node = Nothing
        Dim params(1) As DbParameter

        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")

        params(0) = m_ds.GetNewParameter("@sourceid", SourceId)
        params(1) = m_ds.GetNewParameter("@nodeid", NodeId)

        table = m_ds.ExcecuteProcedureQuery("spGetNodeInfo", params)

        If table.Rows.Count > 0 Then
            Dim Row = table.Rows(0)
            ' Name goes through CStr and throws on DBNull, while DisplayName and Description use
            ' ToString, which turns DBNull into an empty string.
            Info = New Node(SourceId, CStr(Row!Name), Row!DisplayName.ToString, Row!Description.ToString, CType(Row!NodeType, NodeTypes))
            Info.NodeId = NodeId
            ' Without a parent, ParentNodeId keeps the Node's own default.
            If Not IsDBNull(Row!ParentNodeId) Then Info.ParentNodeId = CInt(Row!ParentNodeId)
            ' CDate throws if ValueTime is DBNull.
            Info.ValueTime = CDate(Row!ValueTime)
            Info.ValueType = CType(Row!ValueType, LogValueTypes)
            ' Missing units become empty strings, never DBNull.
            Info.Unit = If(IsDBNull(Row!Unit), "", Row!Unit.ToString)
            Info.UnitLong = If(IsDBNull(Row!Unit_Long), "", Row!Unit_Long.ToString)

            ' Picks the value column by the node's type. For example, type Integer reads ValueInt
            ' and ignores ValueFloat. A DBNull becomes Nothing, and an unlisted type leaves Value
            ' unset.
            Select Case Info.ValueType
                Case LogValueTypes.Integer
                    Info.Value = If(IsDBNull(Row!ValueInt), Nothing, Row!ValueInt)
                Case LogValueTypes.Float
                    Info.Value = If(IsDBNull(Row!ValueFloat), Nothing, Row!ValueFloat)
                Case LogValueTypes.String
                    Info.Value = If(IsDBNull(Row!ValueString), Nothing, Row!ValueString)
            End Select
        End If


        Return Info
    End Function

    ''' <summary>
    ''' Same mapping as GetNodeInfo for every row of spGetNodesInfo, plus NodeId and HID from the
    ''' row. No rows give an empty array, not Nothing.
    ''' </summary>
    Public Shared Function GetNodesInfo(SourceId As Integer) As Node()
        Dim table As DataTable
        Dim Params(0) As DbParameter
        Dim Nodes As New List(Of Node)

        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")

        Params(0) = m_ds.GetNewParameter("@sourceid", SourceId)

        table = m_ds.ExcecuteProcedureQuery("spGetNodesInfo", Params)

        For Each Row As DataRow In table.Rows

            Dim Info As Node
            Info = New Node(SourceId, CStr(Row!Name), Row!DisplayName.ToString, Row!Description.ToString, CType(Row!NodeType, NodeTypes))
            Info.NodeId = CInt(Row!NodeId)
            If Not IsDBNull(Row!ParentNodeId) Then Info.ParentNodeId = CInt(Row!ParentNodeId)
            Info.ValueTime = CDate(Row!ValueTime)
            Info.ValueType = CType(Row!ValueType, LogValueTypes)
            Info.Unit = If(IsDBNull(Row!Unit), "", Row!Unit.ToString)
            Info.UnitLong = If(IsDBNull(Row!Unit_Long), "", Row!Unit_Long.ToString)


            Select Case Info.ValueType
                Case LogValueTypes.Integer
                    Info.Value = If(IsDBNull(Row!ValueInt), Nothing, Row!ValueInt)
                Case LogValueTypes.Float
                    Info.Value = If(IsDBNull(Row!ValueFloat), Nothing, Row!ValueFloat)
                Case LogValueTypes.String
                    Info.Value = If(IsDBNull(Row!ValueString), Nothing, Row!ValueString)
            End Select

            ' HID stays at the Node's default when the column is DBNull.
            If Not IsDBNull(Row!HID) Then
                Info.HID = Row!HID.ToString
            End If

            Nodes.Add(Info)
        Next


        Return Nodes.ToArray
    End Function

    ''' <summary>
    ''' Reads the Text column of the first row; with no row for the state, Rows(0) throws.
    ''' </summary>
    Public Shared Function GetNodeStateText(state As NodeStates) As String
        Dim table As DataTable
        Dim Params(0) As DbParameter

        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")
        Params(0) = m_ds.GetNewParameter("@state", state)
        table = m_ds.ExcecuteProcedureQuery("spGetNodeStateText", Params)

        Return CStr(table.Rows(0)!Text)
    End Function

    ''' <summary>
    ''' Returns the property rows for a state without further shaping.
    ''' </summary>
    Public Shared Function GetStateProperties(state As NodeStates) As DataTable
        Dim table As DataTable
        Dim Params(0) As DbParameter

        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")
        Params(0) = m_ds.GetNewParameter("@state", state)
        table = m_ds.ExcecuteProcedureQuery("spGetStateProperties", Params)

        Return table
    End Function

    ''' <summary>
    ''' Name-based form; both lookups run before the assignment.
    ''' </summary>
    Public Shared Sub AssignNodeToHID(SourceGUID As Guid, NodeName As String, HID As String)
        Dim NodeId As Integer
        Dim SourceId As Integer

        SourceId = GetSourceId(SourceGUID)
        NodeId = GetNodeId(SourceId, NodeName)
        AssignNodeToHID(SourceId, NodeId, HID)
    End Sub

    ''' <summary>
    ''' Links a node to the given HID through spAssignNodeToHID.
    ''' </summary>
    Public Shared Sub AssignNodeToHID(SourceId As Integer, NodeId As Integer, HID As String)
        Dim params(2) As DbParameter

        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")

        params(0) = m_ds.GetNewParameter("@sourceId", SourceId)
        params(1) = m_ds.GetNewParameter("@nodeid", NodeId)
        params(2) = m_ds.GetNewParameter("@hid", HID)
        m_ds.ExcecuteProcedure("spAssignNodeToHID", params)
    End Sub

    ''' <summary>
    ''' Lists the nodes linked to one HID.
    ''' </summary>
    Public Shared Function GetAssignedNodes(HID As String) As DataTable
        Dim params(0) As DbParameter

        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")
        params(0) = m_ds.GetNewParameter("@hid", HID)
        Return m_ds.ExcecuteProcedureQuery("spGetAssignedNodes", params)

    End Function

    ''' <summary>
    ''' Lists the HIDs linked to one node.
    ''' </summary>
    Public Shared Function GetAssignedHIDs(sourceId As Integer, nodeId As Integer) As DataTable
        Dim params(1) As DbParameter

        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")
        params(0) = m_ds.GetNewParameter("@sourceid", sourceId)
        params(1) = m_ds.GetNewParameter("@nodeid", nodeId)
        Return m_ds.ExcecuteProcedureQuery("spGetAssignedHIDs", params)

    End Function

    ''' <summary>
    ''' Name-based form of removing one node-to-HID link.
    ''' </summary>
    Public Shared Sub DeleteNodeToAssign(SourceGUID As Guid, NodeName As String, HID As String)
        Dim NodeId As Integer
        Dim SourceId As Integer

        SourceId = GetSourceId(SourceGUID)
        NodeId = GetNodeId(SourceId, NodeName)
        DeleteNodeToAssign(SourceId, NodeId, HID)
    End Sub

    ''' <summary>
    ''' Removes the link between one node and one HID.
    ''' </summary>
    Public Shared Sub DeleteNodeToAssign(SourceId As Integer, NodeId As Integer, HID As String)
        Dim params(2) As DbParameter

        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")

        params(0) = m_ds.GetNewParameter("@sourceId", SourceId)
        params(1) = m_ds.GetNewParameter("@nodeid", NodeId)
        params(2) = m_ds.GetNewParameter("@hid", HID)
        m_ds.ExcecuteProcedure("spDeleteNodeToHIDAssign", params)
    End Sub

    ''' <summary>
    ''' Removes every HID link of a node; only source and node id are passed.
    ''' </summary>
    Public Shared Sub DeleteNodeToAssigns(SourceId As Integer, NodeId As Integer)
        Dim params(1) As DbParameter

        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")

        params(0) = m_ds.GetNewParameter("@sourceId", SourceId)
        params(1) = m_ds.GetNewParameter("@nodeid", NodeId)
        m_ds.ExcecuteProcedure("spDeleteNodeToHIDAssigns", params)
    End Sub

    ''' <summary>
    ''' Aggregates without GROUP BY always return exactly one row, so Rows(0) does not throw. With
    ''' no values, Max and Min are DBNull and callers must check for that.
    ''' </summary>
    Public Shared Function GetNodeLogTimeMinMax(SourceId As Integer, NodeId As Integer) As DataRow
        Dim table As DataTable

        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")

        table = m_ds.RunQuery("SELECT Max(LogTime) as 'Max', Min(LogTime) as 'Min' FROM LogValues WHERE SourceId=" & SourceId & " and NodeId=" & NodeId)

        Return table.Rows(0)
    End Function

    ''' <summary>
    ''' One-row aggregate of the latest LogTime of one node; DBNull when the node has no values.
    ''' </summary>
    Public Shared Function GetNodeLogTimeMax(SourceId As Integer, NodeId As Integer) As DataRow
        Dim table As DataTable

        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")

        table = m_ds.RunQuery("SELECT Max(LogTime) as 'Max' FROM LogValues WHERE SourceId=" & SourceId & " and NodeId=" & NodeId)

        Return table.Rows(0)
    End Function

    ''' <summary>
    ''' Latest LogTime over all nodes of the source.
    ''' </summary>
    Public Shared Function GetNodeLogTimeMax(SourceId As Integer) As DataRow
        Dim table As DataTable

        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")

        table = m_ds.RunQuery("SELECT Max(LogTime) as 'Max' FROM LogValues WHERE SourceId=" & SourceId)

        Return table.Rows(0)
    End Function

    ''' <summary>
    ''' Earliest LogTime of one node; the row holds DBNull when there are no values.
    ''' </summary>
    Public Shared Function GetNodeLogTimeMin(SourceId As Integer, NodeId As Integer) As DataRow
        Dim table As DataTable

        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")

        table = m_ds.RunQuery("SELECT Min(LogTime) as 'Min' FROM LogValues WHERE SourceId=" & SourceId & " and NodeId=" & NodeId)

        Return table.Rows(0)
    End Function

    ''' <summary>
    ''' Earliest LogTime over all nodes of the source.
    ''' </summary>
    Public Shared Function GetNodeLogTimeMin(SourceId As Integer) As DataRow
        Dim table As DataTable

        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")

        table = m_ds.RunQuery("SELECT Min(LogTime) as 'Min' FROM LogValues WHERE SourceId=" & SourceId)

        Return table.Rows(0)
    End Function

    ''' <summary>
    ''' The aggregate column has no alias, so callers read it by index 0. Only ValueFloat is
    ''' considered, so integer and string values do not count.
    ''' </summary>
    Public Shared Function GetLogValuesMax(SourceId As Integer) As DataRow
        Dim table As DataTable

        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")

        table = m_ds.RunQuery("SELECT Max(ValueFloat) FROM LogValues WHERE SourceId=" & SourceId)

        Return table.Rows(0)
    End Function

    ''' <summary>
    ''' Smallest ValueFloat of the source, read by index 0 and DBNull when there is none.
    ''' </summary>
    Public Shared Function GetLogValuesMin(SourceId As Integer) As DataRow
        Dim table As DataTable

        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")

        table = m_ds.RunQuery("SELECT Min(ValueFloat) FROM LogValues WHERE SourceId=" & SourceId)

        Return table.Rows(0)
    End Function


    ''' <summary>
    ''' Overload chosen by the String parameter. It returns a row, not an Integer, or Nothing when
    ''' no node matches. Single quotes are doubled so the name forms one SQL literal. If several
    ''' sources hold the same node name, the first row returned wins.
    ''' </summary>
    Public Shared Function GetSourceId(NodeName As String) As DataRow
        Dim table As DataTable

        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")

        table = m_ds.RunQuery("SELECT SourceId FROM Nodes WHERE Name='" & Replace(NodeName, "'", "''") & "'")

        If table.Rows.Count > 0 Then
            Return table.Rows(0)
        Else
            Return Nothing
        End If

    End Function


    ''' <summary>
    ''' All nodes of a source ordered by DisplayName, with every column of Nodes.
    ''' </summary>
    Public Shared Function GetNodes(SourceId As Integer) As DataTable
        Dim table As DataTable

        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")


        table = m_ds.RunQuery("SELECT * FROM Nodes where SourceId = " & SourceId & " order by DisplayName")

        Return table
    End Function

    ''' <summary>
    ''' One row per node of the source, with its value count, its first and last LogTime, and its
    ''' unit texts. Nodes with values get their numbers through the inner join; the outer left join
    ''' keeps nodes without values, giving ValueCount 0 and DBNull dates. A node with three logged
    ''' values shows ValueCount 3.
    ''' </summary>
    Public Shared Function GetStatisticsNodes(SourceId As Integer) As DataTable
        Dim table As DataTable
        Dim Sql As String

        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")

        Sql = "SELECT nn.*,isnull(x.ValueCount,0) as ValueCount,x.MinDate,x.MaxDate,un.unit,un.unit_long" & vbCrLf
        Sql &= "FROM Nodes as nn" & vbCrLf
        Sql &= "left join " & vbCrLf
        Sql &= "(" & vbCrLf
        Sql &= "SELECT n.*, vc.ValueCount, vc.MinDate , vc.MaxDate  " & vbCrLf
        Sql &= "FROM Nodes as n" & vbCrLf
        Sql &= "inner join " & vbCrLf
        Sql &= "(" & vbCrLf
        ' Groups all of LogValues per source and node; the source filter applies only after the
        ' join.
        Sql &= "select SourceId, NodeId, count(*) as ValueCount, MIN(LogTime) as MinDate, MAX(LogTime) as MaxDate from [dbo].[LogValues]" & vbCrLf
        Sql &= "group by SourceId, NodeId" & vbCrLf
        Sql &= ") as vc on n.SourceId = vc.SourceId and n.NodeId = vc.NodeId" & vbCrLf
        Sql &= "where n.SourceId = " & SourceId & vbCrLf
        Sql &= ") as x on nn.NodeId=x.NodeId and nn.SourceId=x.SourceId " & vbCrLf
        ' Left join, so nodes without a UnitId still appear with DBNull unit columns.
        Sql &= "left join Units as un on un.id =  nn.UnitId" & vbCrLf
        Sql &= "where nn.SourceId = " & SourceId & vbCrLf
        Sql &= "order by nn.DisplayName" & vbCrLf

        table = m_ds.RunQuery(Sql)

        Return table
    End Function

    ''' <summary>
    ''' Defaults to 0 when no table or row comes back; otherwise converts the count with CInt.
    ''' </summary>
    Public Shared Function GetNodeLogValueCount(SourceId As Integer, NodeId As Integer) As Integer
        Dim table As DataTable
        Dim retVal As Integer = 0

        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")


        table = m_ds.RunQuery("SELECT count(*) as Anzahl FROM [LogValues] where SourceId = " & SourceId & " and NodeId = " & NodeId)

        If table IsNot Nothing AndAlso table.Rows.Count > 0 Then

            Dim row As DataRow = table.Rows(0)
            retVal = CInt(row(0))

        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Number of rows in LogSource, 0 when the query returns no row.
    ''' </summary>
    Public Shared Function GetSourcesCount() As Integer
        Dim table As DataTable
        Dim retVal As Integer = 0

        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")

        table = m_ds.RunQuery("SELECT count(*) as Anzahl FROM [LogSource]")

        If table IsNot Nothing AndAlso table.Rows.Count > 0 Then

            Dim row As DataRow = table.Rows(0)
            retVal = CInt(row(0))

        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Number of nodes of a source, read by index 0.
    ''' </summary>
    Public Shared Function GetNodesCount(SourceId As Integer) As Integer
        Dim table As DataTable
        Dim retVal As Integer = 0

        If m_ds Is Nothing Then Throw New Exception("Datasource not initialized")


        table = m_ds.RunQuery("SELECT count(*) as Anzahl FROM [Nodes] where SourceId = " & SourceId)

        If table IsNot Nothing AndAlso table.Rows.Count > 0 Then

            Dim row As DataRow = table.Rows(0)
            retVal = CInt(row(0))

        End If

        Return retVal
    End Function


    ''' <summary>
    ''' Per-node bookkeeping of a bulk import. BeginBulkInsert fills Sequence with the highest
    ''' sequence present before the import, 0 for none.
    ''' </summary>
    Public Class BulkNodeInfo
        Public Sequence As Integer
        Public Command As DbCommand
    End Class
End Class
