Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports DorleLin
Imports TORTERIO.XMLStructure
Imports Xunit

''' <summary>
''' Creates the test database from 012's T-SQL script through the SQL Server stand-in (start it with
''' stubs/SqlServerStandIn/start.sh) and points DataInterface at it, as a caller would.
''' </summary>
Public Class DorleLinDatabase
    Public Const Database As String = "DorleLinTest"
    ''' <summary>The server name is replaced by the configured one (App.config).</summary>
    Public Const Server As String = "DORLELIN-SQL"
    Public ReadOnly Ds As TORTERIOSqlServerDS

    Public Sub New()
        Dim master As New TORTERIOSqlServerDS(Server, "master")
        master.ExcecuteNonQuery("DROP DATABASE IF EXISTS [" & Database & "]")
        master.ExcecuteNonQuery("CREATE DATABASE [" & Database & "]")
        master.CloseConnection()
        Ds = New TORTERIOSqlServerDS(Server, Database, "sa", "")
        Dim script = IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DorleLin.sql"))
        For Each batch In Regex.Split(script, "^\s*GO\s*$", RegexOptions.Multiline)
            If batch.Trim() <> "" Then Ds.ExcecuteNonQuery(batch)
        Next
        DataInterface.InitDataSource(Server, Database, "sa", "")
    End Sub
End Class

Public Class DataInterfaceTests
    Implements IClassFixture(Of DorleLinDatabase)

    Private ReadOnly Db As DorleLinDatabase

    Public Sub New(db As DorleLinDatabase)
        Me.Db = db
    End Sub

    Private Shared Function NewSource(ByRef guid As Guid) As Integer
        guid = System.Guid.NewGuid()
        Return DataInterface.CreateLogSource("src " & guid.ToString("N"), LogValueTypes.Float, "test", guid)
    End Function

    Private Shared Function NewNode(src As Integer, name As String, vt As LogValueTypes) As Integer
        Return DataInterface.CreateNode(src, name, "Display " & name, "desc", vt, NodeTypes.ValueNode)
    End Function

    ''' <summary>Three float values at t0, t0+1h, t0+2h in a year no other test writes.</summary>
    Private Shared Function NodeWithHistory(ByRef src As Integer, ByRef t0 As Date) As Integer
        src = NewSource(Nothing)
        Dim n = NewNode(src, "h", LogValueTypes.Float)
        t0 = New Date(2100, 1, 1, 10, 0, 0).AddDays(src)
        DataInterface.SetNodeValue(src, n, LogValueTypes.Float, 1.5, Nothing, t0)
        DataInterface.SetNodeValue(src, n, LogValueTypes.Float, 7.25, Nothing, t0.AddHours(1))
        DataInterface.SetNodeValue(src, n, LogValueTypes.Float, -2.0, Nothing, t0.AddHours(2))
        Return n
    End Function

    <Fact>
    Public Sub Sources_CreateFindAndCount()
        Assert.True(DataInterface.Initialized)
        Dim before = DataInterface.GetSourcesCount()
        Dim g As Guid
        Dim id = NewSource(g)
        Assert.True(id > 0)
        Assert.Equal(id, DataInterface.GetSourceId(g))
        Assert.Equal("src " & g.ToString("N"), DataInterface.GetSourceInfo(id)!Name)
        Assert.Equal(before + 1, DataInterface.GetSourcesCount())
        Assert.Contains(DataInterface.GetSources().Rows.Cast(Of DataRow)(), Function(r) CInt(r!SourceId) = id)
    End Sub

    <Fact>
    Public Sub UnknownSource_GivesZero()
        Assert.Equal(0, DataInterface.GetSourceId(Guid.NewGuid()))
        Assert.Null(DataInterface.GetSourceId("no such node"))
    End Sub

    <Fact>
    Public Sub CreateNode_WithSubNodes_InOneTransaction()
        Dim g As Guid
        Dim src = NewSource(g)
        Dim name = "p" & src
        Dim subs As New List(Of Node) From {
            New Node(src, "a", "A", "", NodeTypes.ValueNode, LogValueTypes.Integer),
            New Node(src, "b", "B", "", NodeTypes.StateNode, LogValueTypes.String)}
        Dim parent = DataInterface.CreateNode(src, name, "Parent", "d", LogValueTypes.Float, NodeTypes.ValueNode, subs)
        Dim children = DataInterface.GetSubNodes(src, parent)
        Assert.Equal({subs(0).NodeId, subs(1).NodeId}, children.Rows.Cast(Of DataRow)().Select(Function(r) CInt(r!NodeId)).ToArray())
        Assert.Equal(subs(0).NodeId, DataInterface.GetNodeId(src, "a"))
        Assert.Equal(src, CInt(DataInterface.GetSourceId(name)!SourceId))
        ' the other two forms
        DataInterface.CreateNode(g, "c", "C", "", LogValueTypes.Float, NodeTypes.ValueNode)
        DataInterface.CreateNode(New Node(src, "d", "D", "", NodeTypes.ValueNode, LogValueTypes.Float))
        Assert.Equal(5, DataInterface.GetNodesCount(src))
        Assert.Equal(5, DataInterface.GetNodes(src).Rows.Count)
    End Sub

    <Fact>
    Public Sub CreateNode_FailingSubNode_RollsBackTheParent()
        Dim src = NewSource(Nothing)
        Dim subs As New List(Of Node) From {New Node(src, "ok", "", "", NodeTypes.ValueNode, LogValueTypes.Float),
                                            New Node(src, Nothing, "", "", NodeTypes.ValueNode, LogValueTypes.Float)}
        Assert.Throws(Of SqlException)(Sub() DataInterface.CreateNode(src, "p", "", "", LogValueTypes.Float, NodeTypes.ValueNode, subs))
        Assert.Equal(0, DataInterface.GetNodesCount(src))
    End Sub

    <Fact>
    Public Sub NodeInfo_SetAndRead()
        Dim src = NewSource(Nothing)
        Dim n = NewNode(src, "n", LogValueTypes.Float)
        DataInterface.SetNodeInfo(src, n, "n2", "Shown", "about", NodeTypes.StateNode, LogValueTypes.String)
        Dim info = DataInterface.GetNodeInfo(src, n)
        Assert.Equal({"n2", "Shown", "about"}, {info.Name, info.DisplayName, info.Description})
        Assert.Equal(NodeTypes.StateNode, info.NodeType)
        Assert.Equal(LogValueTypes.String, info.ValueType)
        Assert.Equal("n2", DataInterface.GetNodesInfo(src).Single().Name)
    End Sub

    <Fact>
    Public Sub SetNodeValue_EachOverload_ReadsBack()
        Dim g As Guid
        Dim src = NewSource(g)
        Dim i = NewNode(src, "i", LogValueTypes.Integer)
        Dim f = NewNode(src, "f", LogValueTypes.Float)
        Dim s = NewNode(src, "s", LogValueTypes.String)
        DataInterface.SetNodeValue(g, "i", LogValueTypes.Integer, 42)
        Assert.Equal(42, DataInterface.GetNodeValue(g, "i"))
        Assert.True(Math.Abs((DataInterface.GetNodeValueTime(g, "i") - Date.Now).TotalMinutes) < 5)

        Dim subNode As New Node(src, "s", "", "", NodeTypes.ValueNode, LogValueTypes.String) With {.NodeId = s, .Value = "sub"}
        DataInterface.SetNodeValue(src, f, LogValueTypes.Float, 2.5, New List(Of Node) From {subNode})
        Assert.Equal(2.5, DataInterface.GetNodeValue(src, f))
        Assert.Equal("sub", DataInterface.GetNodeValue(src, s))

        Dim t As New Date(2001, 2, 3, 4, 5, 6)
        DataInterface.SetNodeValue(src, f, LogValueTypes.Float, 3.5, Nothing, t)
        Assert.Equal(t, DataInterface.GetNodeValueTime(src, f))
        Assert.Equal(3.5, DataInterface.GetLogValue(src, f, t.AddMinutes(1)).Rows(0)!ValueFloat)

        Dim node As New Node(src, "i", "", "", NodeTypes.ValueNode, LogValueTypes.Integer) With {.NodeId = i}
        node.LogValues.Add(New LogValues(LogValueTypes.Integer, 7, t))
        node.LogValues.Add(New LogValues(LogValueTypes.Integer, 8, t.AddSeconds(1)))
        DataInterface.SetNodeValue(node)
        Assert.Equal(8, DataInterface.GetNodeInfo(src, i).Value)
        Assert.Equal(3, DataInterface.GetNodeLogValueCount(src, i))
    End Sub

    <Fact>
    Public Sub History_BySequenceDateAndRange()
        Dim src As Integer, t0 As Date
        Dim n = NodeWithHistory(src, t0)
        Assert.Equal({2, 3}, DataInterface.GetNodeHistory(src, n, 2).Rows.Cast(Of DataRow)().Select(Function(r) CInt(r!Sequence)).ToArray())
        Assert.Equal(2, DataInterface.GetNodeHistory(src, n, t0.AddHours(1)).Rows.Count)
        Assert.Equal(7.25, DataInterface.GetNodeHistory(src, n, t0.AddMinutes(30), t0.AddMinutes(90)).Rows.Cast(Of DataRow)().Single()!ValueFloat)
        Assert.Equal(3, DataInterface.GetSourceHistory(src, t0).Rows.Count)
        Assert.Contains(DataInterface.GetHistory(t0.AddHours(2)).Rows.Cast(Of DataRow)(), Function(r) CInt(r!SourceId) = src AndAlso CInt(r!Sequence) = 3)
    End Sub

    <Fact>
    Public Sub Statistics_MinMaxAndCount()
        Dim src As Integer, t0 As Date
        Dim n = NodeWithHistory(src, t0)
        Dim mm = DataInterface.GetNodeLogTimeMinMax(src, n)
        Assert.Equal({t0.AddHours(2), t0}, {CDate(mm!Max), CDate(mm!Min)})
        Assert.Equal(t0.AddHours(2), DataInterface.GetNodeLogTimeMax(src, n)!Max)
        Assert.Equal(t0.AddHours(2), DataInterface.GetNodeLogTimeMax(src)!Max)
        Assert.Equal(t0, DataInterface.GetNodeLogTimeMin(src, n)!Min)
        Assert.Equal(t0, DataInterface.GetNodeLogTimeMin(src)!Min)
        Assert.Equal(7.25, DataInterface.GetLogValuesMax(src)(0))
        Assert.Equal(-2.0, DataInterface.GetLogValuesMin(src)(0))
        Assert.Equal(3, DataInterface.GetNodeLogValueCount(src, n))
        Dim stat = DataInterface.GetStatisticsNodes(src).Rows(0)
        Assert.Equal(3, CInt(stat!ValueCount))
        Assert.Equal(t0, stat!MinDate)
    End Sub

    <Fact>
    Public Sub States_TextAndProperties()
        Assert.Equal("Alarm", DataInterface.GetNodeStateText(NodeStates.ALARM))
        ' a property written in a rolled back transaction is gone, a committed one is read
        Dim ins = "INSERT INTO StateProperties (State, Property, Value) VALUES (@s, @p, @v)"
        Db.Ds.BeginTransaction()
        Db.Ds.ExcecuteNonQuery(ins, Db.Ds.GetNewParameter("@s", NodeStates.WARTUNG), Db.Ds.GetNewParameter("@p", "Farbe"), Db.Ds.GetNewParameter("@v", "rot"))
        Db.Ds.RollbackTransaction()
        Db.Ds.BeginTransaction()
        Db.Ds.ExcecuteNonQuery(ins, Db.Ds.GetNewParameter("@s", NodeStates.WARTUNG), Db.Ds.GetNewParameter("@p", "Blinken"), Db.Ds.GetNewParameter("@v", Nothing))
        Db.Ds.CommitTransaction()
        Dim again = Sub() Db.Ds.ExcecuteNonQuery(ins, Db.Ds.GetNewParameter("@s", NodeStates.WARTUNG), Db.Ds.GetNewParameter("@p", "Blinken"), Db.Ds.GetNewParameter("@v", "x"))
        Assert.Equal(2627, Assert.Throws(Of SqlException)(again).Number)
        Assert.IsType(Of SqlException)(Db.Ds.LastError)
        Dim props = DataInterface.GetStateProperties(NodeStates.WARTUNG)
        Assert.Equal("Blinken", props.Rows.Cast(Of DataRow)().Single()!Property)
        Assert.Equal(1, Db.Ds.RunQueryTimeOut("SELECT * FROM StateProperties WHERE State = @s", 10, Db.Ds.GetNewParameter("@s", NodeStates.WARTUNG)).Rows.Count)
    End Sub

    <Fact>
    Public Sub HIDs_AssignListAndRemove()
        Dim g As Guid
        Dim src = NewSource(g)
        Dim n = NewNode(src, "n", LogValueTypes.Float)
        Dim h1 = "H1-" & src, h2 = "H2-" & src
        DataInterface.AssignNodeToHID(g, "n", h1)
        DataInterface.AssignNodeToHID(src, n, h2)
        DataInterface.AssignNodeToHID(src, n, h2)
        Assert.Equal({h1, h2}, DataInterface.GetAssignedHIDs(src, n).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r!HID)).ToArray())
        Assert.Equal(n, CInt(DataInterface.GetAssignedNodes(h1).Rows.Cast(Of DataRow)().Single()!NodeId))
        Assert.Equal(h1, DataInterface.GetNodesInfo(src).Single().HID)
        DataInterface.DeleteNodeToAssign(g, "n", h1)
        Assert.Equal(0, DataInterface.GetAssignedNodes(h1).Rows.Count)
        DataInterface.DeleteNodeToAssign(src, n, h2)
        Assert.Equal(0, DataInterface.GetAssignedHIDs(src, n).Rows.Count)
        DataInterface.AssignNodeToHID(src, n, h1)
        DataInterface.AssignNodeToHID(src, n, h2)
        DataInterface.DeleteNodeToAssigns(src, n)
        Assert.Equal(0, DataInterface.GetAssignedHIDs(src, n).Rows.Count)
    End Sub

    <Fact>
    Public Sub DeleteNode_RemovesSubNodesAndHistory()
        Dim src = NewSource(Nothing)
        Dim subs As New List(Of Node) From {New Node(src, "c", "", "", NodeTypes.ValueNode, LogValueTypes.Float)}
        Dim p = DataInterface.CreateNode(src, "p", "", "", LogValueTypes.Float, NodeTypes.ValueNode, subs)
        DataInterface.SetNodeValue(src, subs(0).NodeId, LogValueTypes.Float, 1.0)
        DataInterface.DeleteNode(src, p)
        Assert.Null(DataInterface.GetNodeInfo(src, p))
        Assert.Equal(0, DataInterface.GetNodesCount(src))
        Assert.Equal(0, DataInterface.GetNodeLogValueCount(src, subs(0).NodeId))
    End Sub

    <Fact>
    Public Sub BulkImport_WithSqlBulkCopy()
        Dim src = NewSource(Nothing)
        Dim n = NewNode(src, "n", LogValueTypes.Float)
        DataInterface.SetNodeValue(src, n, LogValueTypes.Float, 1.0)
        Dim node As New Node(src, "n", "", "", NodeTypes.ValueNode, LogValueTypes.Float) With {.NodeId = n}
        Dim start = DataInterface.BeginBulkInsert({node})(node).Sequence
        Assert.Equal(1, start)
        ' the import table's columns in order
        Dim table As New DataTable
        For Each c In {"SourceId", "NodeId", "Sequence"}
            table.Columns.Add(c, GetType(Integer))
        Next
        table.Columns.Add("LogTime", GetType(Date))
        table.Columns.Add("ValueType", GetType(Integer))
        table.Columns.Add("ValueInt", GetType(Integer))
        table.Columns.Add("ValueFloat", GetType(Double))
        table.Columns.Add("ValueString", GetType(String))
        Dim t As New Date(2000, 1, 1)
        table.Rows.Add(src, n, start + 1, t, LogValueTypes.Float, DBNull.Value, 10.5, DBNull.Value)
        table.Rows.Add(src, n, start + 2, t.AddSeconds(1), LogValueTypes.Float, DBNull.Value, 11.5, DBNull.Value)
        DataInterface.BulkInsert("LogValuesImport", table)
        table.Rows.Clear()
        table.Rows.Add(src, n, start + 3, t.AddSeconds(2), LogValueTypes.Float, DBNull.Value, 12.5, DBNull.Value)
        DataInterface.BulkInsert("LogValuesImport", table.CreateDataReader())
        DataInterface.EndBulkInsert()
        Assert.Equal(4, DataInterface.GetNodeLogValueCount(src, n))
        Assert.Equal(12.5, DataInterface.GetNodeValue(src, n))
        Assert.Equal(t.AddSeconds(2), DataInterface.GetNodeValueTime(src, n))
    End Sub
End Class
