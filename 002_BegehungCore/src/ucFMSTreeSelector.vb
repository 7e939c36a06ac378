' Builds a checkable tree of FMS project elements from the data source and collects the checked
' elements of classes 2, 3, 4 and 100 in SelectedNodes, keyed by RKV id. Class-4 nodes start with
' a placeholder child, which is swapped for a "Räume" group of room nodes the first time the node
' is expanded or selected. Selecting a node also fills a grid with its room list for the chosen
' norm. Check state is mirrored between grid rows and room nodes in both directions, and two flags
' stop each side from writing the change back. RKV_ID has to be set before Load to pre-check
' matching elements.
Imports TORTERIO
Imports TORTERIO.ADGV
Imports TORTERIO.BLL.FmsTreeNodes
Imports TORTERIO.XMLStructure

Public Class ucFMSTreeSelector
    Private m_ds As TORTERIODataSource   'als Datenbasis
    ''' <summary>
    ''' Structural nodes are keyed by ID and room nodes by RKV id; Add throws on a duplicate key.
    ''' </summary>
    Private m_Nodes As New Dictionary(Of String, cFMSTreeNode)
    ''' <summary>
    ''' Maintained only by trvFMS_AfterCheck and keyed by RKVId, so two checked nodes with the same
    ''' RKV id share one entry.
    ''' </summary>
    Private m_SelectedNodes As New Dictionary(Of String, cFMSTreeNode)

    Public ReadOnly Property SelectedNodes As Dictionary(Of String, cFMSTreeNode)
        Get
            Return m_SelectedNodes
        End Get
    End Property

    ''' <summary>
    ''' When not empty at load, LoadNodes compares its first 6 and first 10 characters, so a shorter
    ''' value throws inside LoadNodes and ends up in its error handler.
    ''' </summary>
    Public Property RKV_ID As String


#Region "Form and Control behaviour"
    ''' <summary>
    ''' The data source must be set first because LoadNodes and FillNormData both query it; seeding
    ''' lstTypes with the first type means cmdAddType refuses further entries until this one is
    ''' removed.
    ''' </summary>
    Private Sub ucFMSTreeSelector_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        m_ds = XMLProject.ActiveProject.DefaultDataSource
        dgvRooms.AutoGenerateColumns = False
        LoadNodes()
        FillNormData()
        cmbTypes.SelectedIndex = 0
        lstTypes.Items.Add(cmbTypes.Text)
    End Sub

    Private Sub LoadNodes()
        Try
            Dim sql As String
            ' Class 3 rows are kept only when their RKV key does not end in "-000", classes 11 and
            ' 12 are dropped, and every other class is kept; NAMESORT order becomes the child
            ' order in the tree.
            sql = "SELECT fmsProject.*, T_LIEGENSCHAFT.SapNr,t_liegenschaft.eigentuemer FROM fmsProject" & ControlChars.CrLf
            sql &= "LEFT JOIN T_LIEGENSCHAFT ON fmsProject.RKV_key = T_LIEGENSCHAFT.LIEGID" & ControlChars.CrLf
            sql &= "where ((classid=3 and not fmsProject.RKV_KEY like '%-000') or classid  not in (3,11,12) )" & ControlChars.CrLf
            sql &= "ORDER BY fmsProject.NAMESORT"
            Dim dt As System.Data.DataTable = m_ds.RunQuery(sql)
            Dim fmsProject As cFMSTreeNode = Nothing
            For Each row As DataRow In dt.Rows
                Dim Node As cFMSTreeNode = New cFMSTreeNode(CInt(row("ID")), CInt(row("ParentId")), row, CStr(row("RKV_KEY")))
                Dim dummy As New cFMSDummyNode
                dummy.Name = "dummy"
                ' The placeholder gives the node an expand glyph before its rooms are loaded;
                ' trvFMS_BeforeExpand recognises and replaces it.
                If Node.ClassId = 4 Then Node.Nodes.Add(dummy)
                m_Nodes.Add(Node.ID, Node)
            Next

            ' Parents are linked in a second pass, so row order does not matter; nodes whose
            ' parent id was filtered out stay detached and never appear. If several nodes have PID
            ' 0, the last one wins.
            For Each Node As cFMSTreeNode In m_Nodes.Values
                If Node.PID = 0 Then
                    fmsProject = Node
                End If
                '---------------------------------------------------
                'add to parentnode
                '---------------------------------------------------
                If m_Nodes.ContainsKey(Node.PID) Then m_Nodes(Node.PID).Nodes.Add(Node)
            Next

            If Not fmsProject Is Nothing Then trvFMS.Nodes.Add(fmsProject)
            For Each item As cFMSTreeNode In m_Nodes.Values
                If Not RKV_ID = String.Empty Then
                    ' AndAlso binds tighter than OrElse, so class 2 is always tested, while
                    ' classes 3 and 4 are tested only when RKV_ID ends in "-000". For example,
                    ' with "ABC123-000", any class 2, 3 or 4 node whose key starts with "abc123"
                    ' (case-insensitive) is checked.
                    If item.ClassId = 2 OrElse (item.ClassId = 3 OrElse item.ClassId = 4) AndAlso RKV_ID.EndsWith("-000") Then
                        If item.RKVId.Substring(0, 6).ToLower = RKV_ID.Substring(0, 6).ToLower Then
                            item.Checked = True
                        End If
                    End If

                    ' Class 3 and 4 nodes are checked when their key shares the first 10
                    ' characters with RKV_ID, ignoring case.
                    If item.ClassId = 3 OrElse item.ClassId = 4 Then
                        If item.RKVId.Substring(0, 10).ToLower = RKV_ID.Substring(0, 10).ToLower Then
                            item.Checked = True
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            LogHandler.ShowError(GetType(ucFMSTreeSelector), "Fehler beim laden der FMS-Baum Elemente.", ex)
        End Try
    End Sub
#End Region


#Region "Form and Control behaviour"
    ''' <summary>
    ''' Checking a node checks its parent, which raises this event again, so the check climbs to the
    ''' root; unchecking clears the direct children, which in turn clear theirs.
    ''' </summary>
    Private Sub trvFMS_AfterCheck(sender As Object, e As System.Windows.Forms.TreeViewEventArgs) Handles trvFMS.AfterCheck
        If e.Node.Checked AndAlso Not e.Node.Parent Is Nothing Then
            If Not e.Node.Parent.Checked Then
                e.Node.Parent.Checked = True
            End If
        End If

        If Not e.Node.Checked Then
            For Each item As TreeNode In e.Node.Nodes
                If item.Checked Then
                    item.Checked = False
                End If
            Next
        End If

        If TypeOf e.Node Is cFMSTreeNode Then
            Dim fmsNode As cFMSTreeNode = CType(e.Node, cFMSTreeNode)

            If {2, 3, 4, 100}.Contains(fmsNode.ClassId) Then
                If fmsNode.Checked Then
                    If Not m_SelectedNodes.ContainsKey(fmsNode.RKVId) Then m_SelectedNodes.Add(fmsNode.RKVId, fmsNode)
                Else
                    If m_SelectedNodes.ContainsKey(fmsNode.RKVId) Then m_SelectedNodes.Remove(fmsNode.RKVId)
                End If
            End If

            ' A room check made in the tree is copied to its grid row, unless the change came from
            ' the grid; m_CheckedByTree keeps OnRaumListeChanged from writing it back.
            If Not m_CheckedByRaumListe AndAlso fmsNode.ClassId = 100 AndAlso Not m_RaumListe Is Nothing Then
                'aktuallisieren der Raum-Liste
                Dim rows() As DataRow = m_RaumListe.Select("RKV_ID='" & Replace(fmsNode.RKVId, "'", "''") & "'")
                If Not rows Is Nothing AndAlso rows.Length > 0 Then
                    m_CheckedByTree = True
                    rows(0)("IsChecked") = fmsNode.Checked
                    m_CheckedByTree = False
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' lstTypes holds at most one entry.
    ''' </summary>
    Private Sub cmdAddType_Click(sender As System.Object, e As System.EventArgs) Handles cmdAddType.Click
        If lstTypes.Items.Count > 0 Then
            MsgBox("Elementart bereits vorhanden.", MsgBoxStyle.Information)
            Return
        End If

        lstTypes.Items.Add(cmbTypes.Text)
    End Sub

    Private Sub cmdRemoveType_Click(sender As System.Object, e As System.EventArgs) Handles cmdRemoveType.Click
        If lstTypes.SelectedItems.Count > 0 Then
            lstTypes.Items.Remove(lstTypes.SelectedItems(0))
        Else
            MsgBox("Bitte zuerst eine Elementart wählen.", MsgBoxStyle.Information)
        End If
    End Sub

    Public Sub SaveFilter()

    End Sub
#End Region

    ''' <summary>
    ''' The placeholder is recognised as a single cFMSDummyNode child named "dummy"; removing it
    ''' before loading means rooms are loaded only once per node.
    ''' </summary>
    Private Sub trvFMS_BeforeExpand(sender As Object, e As System.Windows.Forms.TreeViewCancelEventArgs) Handles trvFMS.BeforeExpand
        If Not e.Node.Nodes Is Nothing AndAlso e.Node.Nodes.Count = 1 AndAlso (TypeOf (e.Node.Nodes(0)) Is cFMSDummyNode And e.Node.Nodes(0).Name = "dummy") Then
            e.Node.Nodes(0).Remove()
            LoadRooms(CType(e.Node, cFMSTreeNode))
        End If
    End Sub

    Private Sub LoadRooms(node As cFMSTreeNode)
        Try
            If node Is Nothing Then Return
            Dim Sql As String
            Sql = "SELECT ID, (TUERSNR + ' (' + NUTZUNG + ')') as Name, RKV_ID as RKV_KEY, TUERSNR, NUTZUNG, 100 as CLASSID FROM [QRR_RAUM]" & ControlChars.CrLf
            ' Matches rooms whose RKV id is the node's key followed by "-", e.g. key "X" gives
            ' LIKE 'X-%'; single quotes are doubled for the SQL literal.
            Sql &= "where RKV_ID like '" & Replace(node.RKVId, "'", "''") & "-%'" & ControlChars.CrLf
            Sql &= "ORDER BY Name"
            Dim dt As System.Data.DataTable = m_ds.RunQuery(Sql)

            Dim RaumDummy As New cFMSDummyNode
            RaumDummy.Name = "Räume"
            RaumDummy.Text = "Räume"
            ' The "Räume" group is added even when the query returns no rows.
            node.Nodes.Add(RaumDummy)
            If Not dt Is Nothing Then
                For Each row As DataRow In dt.Rows
                    Dim RaumNode As New cFMSTreeNode(CInt(row("ID")), 0, row, CStr(row("RKV_KEY")))
                    ' A duplicate room RKV id throws here, ends the loop and is reported by the
                    ' catch.
                    m_Nodes.Add(RaumNode.RKVId, RaumNode)
                    RaumDummy.Nodes.Add(RaumNode)
                Next
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(ucFMSTreeSelector), "Fehler beim laden der Räume.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The grid is cleared first and refilled only for a selected node of class 2, 3, 4 or 100 with
    ''' a norm chosen.
    ''' </summary>
    Private Sub LoadRaumListe()
        Try
            dgvRooms.DataSource = Nothing

            If Not m_SelectedNode Is Nothing AndAlso {2, 3, 4, 100}.Contains(m_SelectedNode.ClassId) AndAlso Not cmbNorm.SelectedValue Is Nothing Then
                Dim dt As DataTable = DBLayer.SelectRaumliste(m_ds, m_SelectedNode.RKVId, CInt(cmbNorm.SelectedValue))
                dt.Columns.Add("IsChecked", GetType(Boolean))
                For Each row As DataRow In dt.Rows
                    ' Rooms that are not loaded in the tree under the selected node start
                    ' unchecked.
                    Dim roomNode As cFMSTreeNode = GetRoomNode(m_SelectedNode, row.Item("RKV_ID").ToString())
                    If Not roomNode Is Nothing AndAlso roomNode.Checked = True Then
                        row.Item("IsChecked") = True
                    Else
                        row.Item("IsChecked") = False
                    End If
                Next

                ' The RowChanged handler is attached only after the initial IsChecked values are
                ' written, so filling the table does not touch the tree.
                dt.AcceptChanges()
                AddHandler dt.RowChanged, AddressOf OnRaumListeChanged
                m_RaumListe = dt

                dgvRooms.DataSource = dt
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(ucFMSTreeSelector), "Fehler beim Laden der Raumliste.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' True while the tree writes a check into a grid row; m_SelectedNode is the node whose room
    ''' list is shown, and m_RaumListe is the table bound to the grid.
    ''' </summary>
    Private m_CheckedByTree As Boolean = False
    Private m_SelectedNode As cFMSTreeNode = Nothing
    Private m_RaumListe As DataTable

    ''' <summary>
    ''' Depth-first search that starts with the node itself and passes through dummy groups; it
    ''' returns the first match in pre-order.
    ''' </summary>
    Private Function GetRoomNode(node As TreeNode, RKV_ID As String) As cFMSTreeNode
        If TypeOf node Is cFMSTreeNode AndAlso CType(node, cFMSTreeNode).RKVId = RKV_ID Then
            Return CType(node, cFMSTreeNode)
        End If

        For Each childNode As TreeNode In node.Nodes
            Dim result As cFMSTreeNode = GetRoomNode(childNode, RKV_ID)
            If Not result Is Nothing Then
                Return result
            End If
        Next

        Return Nothing
    End Function

    Private Sub trvFMS_AfterSelect(sender As Object, e As System.Windows.Forms.TreeViewEventArgs) Handles trvFMS.AfterSelect
        ' Runs the expand handler directly, so selecting a class-4 node loads its rooms without
        ' expanding it; this lets LoadRaumListe find them.
        trvFMS_BeforeExpand(sender, New System.Windows.Forms.TreeViewCancelEventArgs(e.Node, False, e.Action))

        If TypeOf e.Node Is cFMSTreeNode Then
            m_SelectedNode = CType(e.Node, cFMSTreeNode)
        ElseIf TypeOf e.Node Is cFMSDummyNode Then
            ' Selecting a group such as "Räume" shows the room list of the nearest FMS ancestor;
            ' for any other node type the previous selection is kept.
            m_SelectedNode = GetParentFMSTreeNode(e.Node)
        End If

        LoadRaumListe()
    End Sub

    ''' <summary>
    ''' Walks upward past dummy nodes and returns Nothing when there is no FMS ancestor.
    ''' </summary>
    Private Function GetParentFMSTreeNode(Node As TreeNode) As cFMSTreeNode
        If Not Node.Parent Is Nothing Then
            If TypeOf Node.Parent Is cFMSTreeNode Then
                Return CType(Node.Parent, cFMSTreeNode)
            Else
                Return GetParentFMSTreeNode(Node.Parent)
            End If
        Else
            Return Nothing
        End If
    End Function

    Private Sub FillNormData()
        If Not m_ds Is Nothing Then
            Try
                m_ds.OpenConnection()
                ' Norm id 1 is preselected when present; binding the data source raises
                ' SelectedValueChanged, but at load m_SelectedNode is still Nothing, so no room
                ' list is built.
                Dim defValue As String = CStr(1)

                Dim dt As DataTable = m_ds.RunQuery("SELECT FLNORM_ID,FLNORM_TEXT FROM T_FLNORM order by FLNORM_TEXT")
                cmbNorm.DisplayMember = "FLNORM_TEXT"
                cmbNorm.ValueMember = "FLNORM_ID"
                cmbNorm.DataSource = dt
                If IsNumeric(defValue) Then
                    cmbNorm.SelectedValue = defValue
                End If
                m_ds.CloseConnection()
            Catch ex As Exception
                ' Errors are not reported here; only the connection is closed.
                If Not m_ds Is Nothing Then
                    m_ds.CloseConnection()
                End If
            End Try
        End If

    End Sub


    Private m_CheckedByRaumListe As Boolean = False

    ''' <summary>
    ''' Changing the norm rebuilds the grid for the current selection.
    ''' </summary>
    Private Sub cmbNorm_SelectedValueChanged(sender As Object, e As EventArgs) Handles cmbNorm.SelectedValueChanged
        LoadRaumListe()
    End Sub

    ''' <summary>
    ''' A grid check is copied to the matching room node; m_CheckedByRaumListe stops
    ''' trvFMS_AfterCheck from writing it back, while that handler still updates parents and
    ''' SelectedNodes.
    ''' </summary>
    Private Sub OnRaumListeChanged(sender As Object, e As DataRowChangeEventArgs)
        If Not m_CheckedByTree Then
            Dim Node As cFMSTreeNode = GetRoomNode(m_SelectedNode, CStr(e.Row("RKV_ID")))
            If Not Node Is Nothing Then
                m_CheckedByRaumListe = True
                Node.Checked = CBool(e.Row("IsChecked"))
                m_CheckedByRaumListe = False
            End If
        End If
    End Sub
End Class
