' Drives the template configuration screen: choosing an application space rebuilds the tree of
' template root nodes, and choosing a Bewertungsart pushes its id to TemplateConfigTreeNode and
' loads that type's scale parts into the SkalaA–SkalaJ flags. Selecting a node then loads its
' config row and its scale text rows for the current Bewertungsart. Both lookups need
' SelectedBewertungsart and SelectedNode, and they rerun when either one changes. Edits to either
' table are written back by RowChanged handlers, and m_RejectEvents keeps a save from starting
' another save. Commands change a node's assignment type and add or delete scale text rows.
Imports Microsoft.Practices.Prism.Commands
Imports System.Windows
Imports DOX.Framework.Core
Imports TORTERIO.XMLStructure
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Unity
Imports TORTERIO.Wpf.Controls.VTreeView

Public Class TemplateConfigViewModel
    Inherits ObjectTreeViewModel

    Public Event SelectedNodeChanged As EventHandler(Of SelectedNodeChangedEventArgs)

    ''' <summary>
    ''' Set only for the length of Save. Writes made while saving, such as stamping
    ''' RG_BEWERTUNGSART_ID into ConfigRow, can raise RowChanged again, and this flag stops that
    ''' from starting a nested save.
    ''' </summary>
    Private m_RejectEvents As Boolean
    ''' <summary>
    ''' Re-entry guard for CorrectSelection. While it is adding ancestors to SelectedNodes, a nested
    ''' call returns at once.
    ''' </summary>
    Private m_RejectSelectionChanged As Boolean = False

    ''' <summary>
    ''' Scale parts of the selected Bewertungsart, rebuilt by LoadBewertungsartSkala. Each row
    ''' carries a KZ letter and an RG_BEWERTUNGSART_SKALA_ID.
    ''' </summary>
    Private m_BewertungsartSkala As DataView
    Public Property BewertungsartSkala() As DataView
        Get
            Return m_BewertungsartSkala
        End Get
        Set(ByVal value As DataView)
            m_BewertungsartSkala = value
            OnPropertyChanged("BewertungsartSkala")
        End Set
    End Property

    Public ReadOnly Property DataSource() As TORTERIODataSource
        Get
            Return m_ds
        End Get
    End Property

    ''' <summary>
    ''' An auto-property with no notification of its own; the SelectedBewertungsart setter raises
    ''' the change for it explicitly.
    ''' </summary>
    Public Property B1300Visibility As Visibility = Visibility.Collapsed

    Public ReadOnly Property Appspaces() As System.Collections.Generic.IEnumerable(Of ApplicationSpace)
        Get
            Return Infrastructure.AppSpaces.Values
        End Get
    End Property

    Private m_SelectedAppspace As ApplicationSpace
    ''' <summary>
    ''' Setting this rebuilds the tree before notifying. LoadTreeData does nothing until TreeData is
    ''' also present.
    ''' </summary>
    Public Property SelectedAppspace() As ApplicationSpace
        Get
            Return m_SelectedAppspace
        End Get
        Set(ByVal value As ApplicationSpace)
            m_SelectedAppspace = value
            LoadTreeData()
            OnPropertyChanged("SelectedAppspace")
        End Set
    End Property

    Private m_RootNode As TemplateConfigTreeNode
    Public Property RootNode() As TemplateConfigTreeNode
        Get
            Return m_RootNode
        End Get
        Set(ByVal value As TemplateConfigTreeNode)
            m_RootNode = value
            OnPropertyChanged("RootNode")
        End Set
    End Property

    Private m_Bewertungsarten As DataView
    Public Property Bewertungsarten() As DataView
        Get
            Return m_Bewertungsarten
        End Get
        Set(ByVal value As DataView)
            m_Bewertungsarten = value
            OnPropertyChanged("Bewertungsarten")
        End Set
    End Property

    Private m_SelectedBewertungsart As DataRowView
    Public Property SelectedBewertungsart() As DataRowView
        Get
            Return m_SelectedBewertungsart
        End Get
        Set(ByVal value As DataRowView)
            m_SelectedBewertungsart = value
            ' The value is indexed at once, so it must be a row carrying RG_BEWERTUNGSART_ID. The
            ' id is handed to TemplateConfigTreeNode before anything else, so the reloads that
            ' follow see the new type.
            TemplateConfigTreeNode.SetBewertungsart(CInt(m_SelectedBewertungsart("RG_BEWERTUNGSART_ID")))
            ' Whether the assign-type command is allowed depends on a Bewertungsart being
            ' selected, so its CanExecute is refreshed here.
            CommandChangeAssignType.RaiseCanExecuteChanged()
            Me.LoadConfigRow()
            ' Only the B1300 type shows the B1300-specific part of the view; every other type
            ' collapses it.
            If m_SelectedBewertungsart("RG_BEWERTUNGSART_ID") = DBLayer.Bewertungsarten.B1300 Then
                B1300Visibility = Visibility.Visible
            Else
                B1300Visibility = Visibility.Collapsed
            End If
            OnPropertyChanged("B1300Visibility")
            OnPropertyChanged("SelectedBewertungsart")
            ' Runs last and reads SelectedBewertungsart through the getter, which is why the field
            ' is assigned first.
            LoadBewertungsartSkala()
        End Set
    End Property

    Private m_Templates As DataView
    Public Property Templates() As DataView
        Get
            Return m_Templates
        End Get
        Set(ByVal value As DataView)
            m_Templates = value
            OnPropertyChanged("Templates")
        End Set
    End Property


    Private m_SelectedTemplateRow As DataRowView
    Public Property SelectedTemplateRow() As DataRowView
        Get
            Return m_SelectedTemplateRow
        End Get
        Set(ByVal Value As DataRowView)
            m_SelectedTemplateRow = Value
            OnPropertyChanged("SelectedTemplateRow")
        End Set
    End Property

    Public Overrides Property TreeData() As TORTERIO.Wpf.Controls.VTreeView.TreeData
        Get
            Return MyBase.TreeData
        End Get
        Set(ByVal Value As TORTERIO.Wpf.Controls.VTreeView.TreeData)
            ' Writes the base field directly and then rebuilds the nodes, so a new TreeData never
            ' shows the nodes of the previous one.
            m_TreeData = Value
            LoadTreeData()
        End Set
    End Property


    Private m_ConfigRow As DataRowView
    Public Property ConfigRow() As DataRowView
        Get
            Return m_ConfigRow
        End Get
        Set(ByVal Value As DataRowView)
            m_ConfigRow = Value
            Me.OnPropertyChanged("ConfigRow")
            Me.OnPropertyChanged("ConfigVisibility")
        End Set
    End Property

    ''' <summary>
    ''' Derived from ConfigRow alone. The ConfigRow and SkalaText setters raise the change for it,
    ''' because nothing else would.
    ''' </summary>
    Public ReadOnly Property ConfigVisibility As System.Windows.Visibility
        Get
            If ConfigRow IsNot Nothing Then
                Return System.Windows.Visibility.Visible
            Else
                Return System.Windows.Visibility.Collapsed
            End If
        End Get
    End Property

    ''' <summary>
    ''' SkalaA to SkalaJ each mark whether the selected type's scale has a part with that KZ letter.
    ''' They are all reset and then set again by LoadBewertungsartSkala.
    ''' </summary>
    Private m_SkalaA As Boolean
    Public Property SkalaA() As Boolean
        Get
            Return m_SkalaA
        End Get
        Set(ByVal value As Boolean)
            m_SkalaA = value
            OnPropertyChanged("SkalaA")
        End Set
    End Property

    Private m_SkalaB As Boolean
    Public Property SkalaB() As Boolean
        Get
            Return m_SkalaB
        End Get
        Set(ByVal value As Boolean)
            m_SkalaB = value
            OnPropertyChanged("SkalaB")
        End Set
    End Property

    Private m_SkalaC As Boolean
    Public Property SkalaC() As Boolean
        Get
            Return m_SkalaC
        End Get
        Set(ByVal value As Boolean)
            m_SkalaC = value
            OnPropertyChanged("SkalaC")
        End Set
    End Property

    Private m_SkalaD As Boolean = False
    Public Property SkalaD() As Boolean
        Get
            Return m_SkalaD
        End Get
        Set(ByVal value As Boolean)
            m_SkalaD = value
            OnPropertyChanged("SkalaD")
        End Set
    End Property

    Private m_SkalaE As Boolean
    Public Property SkalaE() As Boolean
        Get
            Return m_SkalaE
        End Get
        Set(ByVal value As Boolean)
            m_SkalaE = value
            OnPropertyChanged("SkalaE")
        End Set
    End Property

    Private m_SkalaF As Boolean
    Public Property SkalaF() As Boolean
        Get
            Return m_SkalaF
        End Get
        Set(ByVal value As Boolean)
            m_SkalaF = value
            OnPropertyChanged("SkalaF")
        End Set
    End Property

    Private m_SkalaG As Boolean
    Public Property SkalaG() As Boolean
        Get
            Return m_SkalaG
        End Get
        Set(ByVal value As Boolean)
            m_SkalaG = value
            OnPropertyChanged("SkalaG")
        End Set
    End Property

    Private m_SkalaH As Boolean
    Public Property SkalaH() As Boolean
        Get
            Return m_SkalaH
        End Get
        Set(ByVal value As Boolean)
            m_SkalaH = value
            OnPropertyChanged("SkalaH")
        End Set
    End Property

    Private m_SkalaI As Boolean
    Public Property SkalaI() As Boolean
        Get
            Return m_SkalaI
        End Get
        Set(ByVal value As Boolean)
            m_SkalaI = value
            OnPropertyChanged("SkalaI")
        End Set
    End Property

    Private m_SkalaJ As Boolean
    Public Property SkalaJ() As Boolean
        Get
            Return m_SkalaJ
        End Get
        Set(ByVal value As Boolean)
            m_SkalaJ = value
            OnPropertyChanged("SkalaJ")
        End Set
    End Property

    ''' <summary>
    ''' Text rows per scale part for the selected node. LoadSkala hooks RowChanged on the table
    ''' behind this view so that edits are saved.
    ''' </summary>
    Private m_SkalaText As DataView
    Public Property SkalaText() As DataView
        Get
            Return m_SkalaText
        End Get
        Set(ByVal value As DataView)
            m_SkalaText = value
            OnPropertyChanged("SkalaText")
            OnPropertyChanged("ConfigVisibility")
        End Set
    End Property

    Public Overrides ReadOnly Property ContextMenu As System.Windows.Controls.ContextMenu
        Get
            ' Each read returns a new, empty ContextMenu, so this tree shows no menu entries.
            ContextMenu = MyBase.ContextMenu
            Dim menu As New System.Windows.Controls.ContextMenu
            Return menu
        End Get
    End Property


    Public Overrides Property SelectedNode As DOX.Framework.Core.PIDXNode
        Get
            Return MyBase.SelectedNode
        End Get
        Set(ByVal Value As DOX.Framework.Core.PIDXNode)
            ' Writes the base field, then reloads the config row and text for the node under the
            ' current Bewertungsart, and finally refreshes the scale flags.
            m_SelectedNode = Value
            LoadConfigRow()
            OnPropertyChanged("SelectedNode")
            LoadBewertungsartSkala()
        End Set
    End Property

    Public Overrides Property SelectedNodes() As System.Collections.IList
        Get
            Return MyBase.SelectedNodes
        End Get
        Set(ByVal Value As System.Collections.IList)
            MyBase.SelectedNodes = Value
        End Set
    End Property

    ''' <summary>
    ''' The scale part that new text rows are created for. LoadBewertungsartSkala matches it again
    ''' by RG_BEWERTUNGSART_SKALA_ID after each reload.
    ''' </summary>
    Private m_SelectedBewertungsartSkala As DataRowView
    Public Property SelectedBewertungsartSkala() As DataRowView
        Get
            Return m_SelectedBewertungsartSkala
        End Get
        Set(ByVal value As DataRowView)
            m_SelectedBewertungsartSkala = value
            OnPropertyChanged("SelectedBewertungsartSkala")
        End Set
    End Property

    Public Sub New(ByVal ds As TORTERIODataSource, ByVal appSpace As ApplicationSpace, ByVal treeData As TORTERIO.Wpf.Controls.VTreeView.TreeData, ByVal ev As IEventAggregator, ByVal container As IUnityContainer)
        MyBase.New(ds, appSpace, treeData, ev, container)

        ' Marks this view model as the template region before any loading; PerformSearch sets the
        ' flag again.
        Me.IsTemplateRegion = True

        Call LoadBewertungsarten()
        ' No Bewertungsart is selected yet, so this call only resets the ten Skala flags.
        Call LoadBewertungsartSkala()

    End Sub

    Public Overrides Sub LoadTreeData()
        If SelectedAppspace IsNot Nothing AndAlso TreeData IsNot Nothing Then
            ' OfType skips items of other node types. Each template node releases its
            ' Bewertungsart before the items are cleared.
            For Each node As TemplateConfigTreeNode In TreeData.Items.OfType(Of TemplateConfigTreeNode)()
                node.ReleaseBewertungsart()
            Next
            TreeData.ClearAll()
            ' Only root template entries of the selected application space are added here. Each
            ' one gets the shared TreeData and has no parent.
            Dim templateRoots As List(Of PIDXTemplateEntry) = DataTemplates.SelectTemplateRootElements(m_ds, SelectedAppspace.Id)
            For Each te As PIDXTemplateEntry In templateRoots
                Dim node As New TemplateConfigTreeNode(te, Nothing, m_ds, SelectedAppspace, False)
                node.TreeData = TreeData
                TreeData.AddRootItem(node)
            Next
        End If
    End Sub

    Private Sub LoadBewertungsartSkala()
        ' All flags are cleared first, so letters from the previously selected type never stay
        ' set.
        SkalaA = False
        SkalaB = False
        SkalaC = False
        SkalaD = False
        SkalaE = False
        SkalaF = False
        SkalaG = False
        SkalaH = False
        SkalaI = False
        SkalaJ = False
        If SelectedBewertungsart IsNot Nothing Then
            ' The current selection is kept before the view is replaced, so it can be found again
            ' among the new rows.
            Dim selectedBewertungsartskalaID As DataRowView = SelectedBewertungsartSkala

            BewertungsartSkala = Nothing

            Dim dtTmp As DataTable = DBLayer.SelectEvalScaleParts(m_ds, CInt(SelectedBewertungsart("RG_BEWERTUNGSART_ID")))
            If dtTmp IsNot Nothing Then
                BewertungsartSkala = dtTmp.DefaultView
                For Each dr As Object In m_BewertungsartSkala
                    ' KZ is upper-cased, so "a" and "A" both set SkalaA, and letters outside A–J
                    ' are ignored. Example: parts with KZ "a" and "C" leave only SkalaA and SkalaC
                    ' True.
                    Select Case dr("KZ").ToString.ToUpper
                        Case "A"
                            SkalaA = True

                        Case "B"
                            SkalaB = True

                        Case "C"
                            SkalaC = True

                        Case "D"
                            SkalaD = True

                        Case "E"
                            SkalaE = True

                        Case "F"
                            SkalaF = True

                        Case "G"
                            SkalaG = True

                        Case "H"
                            SkalaH = True

                        Case "I"
                            SkalaI = True

                        Case "J"
                            SkalaJ = True
                    End Select

                    ' With no prior selection, ?. yields Nothing, If treats that as False, and
                    ' nothing gets selected. With a prior selection, the row with the same id in
                    ' the new view replaces it.
                    If selectedBewertungsartskalaID?("RG_BEWERTUNGSART_SKALA_ID") = dr("RG_BEWERTUNGSART_SKALA_ID") Then SelectedBewertungsartSkala = dr
                Next
            End If
        End If
    End Sub

    Private Sub LoadBewertungsarten()
        ' Loads the full list of Bewertungsarten once, at construction.
        Bewertungsarten = DBLayer.SelectEvalScale(m_ds).DefaultView
    End Sub

    Private Sub LoadSkala()
        SkalaText = Nothing
        Dim dt As DataTable = Nothing
        ' The MT check must come first, because an MT node is also treated as a
        ' TemplateConfigTreeNode (it is cast to one when saving). MT nodes are looked up by
        ' DefUID, and other nodes by HID.
        If TypeOf SelectedNode Is TemplateConfigMTTreeNode Then
            dt = TORTERIO.BLL.FMBegehung.SelectSkalaText(m_ds, CInt(SelectedBewertungsart("RG_BEWERTUNGSART_ID")), Nothing, CType(SelectedNode, TemplateConfigMTTreeNode).DefUID.ToString)
        Else
            dt = TORTERIO.BLL.FMBegehung.SelectSkalaText(m_ds, CInt(SelectedBewertungsart("RG_BEWERTUNGSART_ID")), SelectedNode.HID.ToString, Nothing)
        End If
        If dt IsNot Nothing Then
            ' A handler is attached to each new table, so only the table currently shown routes
            ' its edits to Save(False).
            AddHandler dt.RowChanged, AddressOf OnSkalaTextRowChanged
            SkalaText = dt.DefaultView
        End If
    End Sub

    Private Sub LoadConfigRow()
        ' Cleared first, so ConfigVisibility collapses whenever no type or node is selected.
        ConfigRow = Nothing
        If SelectedBewertungsart IsNot Nothing AndAlso SelectedNode IsNot Nothing Then
            Dim dt As DataTable = Nothing

            If TypeOf SelectedNode Is TemplateConfigMTTreeNode Then
                Dim mtNode As TemplateConfigMTTreeNode = CType(SelectedNode, TemplateConfigMTTreeNode)
                ' MT nodes are identified by the three UIDs, while plain template nodes are
                ' identified by their HID.
                dt = DBLayer.SelectTemplateMTElementTexts(m_ds, CInt(SelectedBewertungsart("RG_BEWERTUNGSART_ID")), mtNode.AssignUID, mtNode.DefUID, mtNode.TypeUID)
            ElseIf TypeOf SelectedNode Is TemplateConfigTreeNode Then
                dt = DBLayer.SelectTemplateElementTexts(m_ds, CInt(SelectedBewertungsart("RG_BEWERTUNGSART_ID")), SelectedNode.HID.ToString)
            End If

            If dt IsNot Nothing Then
                AddHandler dt.RowChanged, AddressOf OnConfigRowChanged
                ' Only the first row of the result is bound as ConfigRow.
                ConfigRow = dt.DefaultView(0)
            End If

            ' The scale text is reloaded together with the config row, so both always belong to
            ' the same node and type.
            LoadSkala()
        End If
    End Sub

#Region "Save..."

    Private Sub OnConfigRowChanged(sender As Object, e As DataRowChangeEventArgs)
        If m_RejectEvents = False Then
            ' Edits to the config row go to SaveSkala.
            Save(True)
        End If
    End Sub

    Private Sub OnSkalaTextRowChanged(sender As Object, e As DataRowChangeEventArgs)
        If m_RejectEvents = False Then
            ' Edits to a scale text row go to SaveSkalaTable.
            Save(False)
        End If
    End Sub

    Private Sub Save(isConfigRow As Boolean)
        Try
            ' Raised before any write and cleared in Finally, so saving works again after a failed
            ' save. Errors are shown to the user and not rethrown.
            m_RejectEvents = True
            If isConfigRow Then
                SaveSkala()
            Else
                SaveSkalaTable()
            End If
        Catch ex As Exception
            TORTERIO.LogHandler.ShowError(GetType(TemplateConfigViewModel), "Fehler beim Speichern!" & vbCrLf & ex.ToString, ex)
        Finally
            m_RejectEvents = False
        End Try
    End Sub

    Private Sub SaveSkala()
        If ConfigRow IsNot Nothing Then
            If TypeOf SelectedNode Is TemplateConfigMTTreeNode Then
                ' A DBNull id means no stored row exists yet for this node and type. The element
                ' is inserted first, and the id is then written into the row so the next save goes
                ' straight to the update.
                If IsDBNull(ConfigRow("RG_BEWERTUNGSART_ID")) Then       'Ensure that template is active, if config row is not present
                    DBLayer.InsertTemplateMTElement(m_ds, CInt(SelectedBewertungsart("RG_BEWERTUNGSART_ID")), ConfigRow("ASSIGN_UID"), ConfigRow("DEF_UID"), ConfigRow("TYPE_UID"), CType(SelectedNode, TemplateConfigTreeNode).IsAssigned)
                    ConfigRow("RG_BEWERTUNGSART_ID") = SelectedBewertungsart("RG_BEWERTUNGSART_ID")
                End If
                ' The update returns an error text, and a non-empty text is shown as a warning
                ' rather than thrown.
                Dim err As String = DBLayer.UpdateTemplateMTElement(m_ds, ConfigRow.Row)
                If err IsNot String.Empty Then
                    TORTERIO.LogHandler.ShowWarn(GetType(TemplateConfigViewModel), "Fehler beim Speichern!" & vbCrLf & err, New System.Exception(err))
                End If
            ElseIf TypeOf SelectedNode Is TemplateConfigTreeNode Then
                If IsDBNull(ConfigRow("RG_BEWERTUNGSART_ID")) Then       'Ensure that template is active, if config row is not present
                    ' Plain nodes are inserted by HID, together with their parent and assigned
                    ' state.
                    DBLayer.InsertTemplateElement(m_ds, CInt(SelectedBewertungsart("RG_BEWERTUNGSART_ID")), ConfigRow("HID").ToString, CType(SelectedNode, TemplateConfigTreeNode).IsParent, CType(SelectedNode, TemplateConfigTreeNode).IsAssigned)
                    ConfigRow("RG_BEWERTUNGSART_ID") = SelectedBewertungsart("RG_BEWERTUNGSART_ID")
                End If
                Dim err As String = DBLayer.UpdateTemplateElement(m_ds, ConfigRow.Row)
                If err IsNot String.Empty Then TORTERIO.LogHandler.ShowWarn(GetType(TemplateConfigViewModel), "Fehler beim Speichern!" & vbCrLf & err, New System.Exception(err))
            End If
        End If
    End Sub

    Private Sub SaveSkalaTable()
        ' When SkalaText is Nothing, ?. yields Nothing, which If treats as False, so nothing is
        ' saved.
        If SkalaText?.Count > 0 Then
            For Each row As System.Data.DataRowView In SkalaText
                ' Only new or edited rows are written. Unchanged rows are skipped, and so are rows
                ' in any other state, such as deleted rows.
                If row.Row.RowState = DataRowState.Added OrElse row.Row.RowState = DataRowState.Modified Then
                    DBLayer.InsertUpdateElementTextsForLookup(m_ds, row.Row)
                End If
            Next
        End If
    End Sub


#End Region

#Region "Selections..."

    Private Sub CorrectSelection()
        If m_RejectSelectionChanged Then Return     'Prevent loop
        Try
            m_RejectSelectionChanged = True
            ' Only a multi-selection needs fixing. It is widened so that every node between each
            ' selected node and their deepest common ancestor is also selected.
            If SelectedNode IsNot Nothing AndAlso SelectedNodes.Count > 1 Then
                Dim ancestor As PIDXNode = GetLeastCommonAncestor()
                ' The selection is copied first, because SelectParents adds to SelectedNodes and
                ' the loop cannot enumerate the list it is changing.
                Dim newSelectedNodes As New System.Collections.Generic.List(Of PIDXNode)
                For Each n As PIDXNode In SelectedNodes
                    newSelectedNodes.Add(n)
                Next
                For Each n As PIDXNode In newSelectedNodes
                    SelectParents(ancestor, n)
                Next
            End If
        Catch ex As Exception
            TORTERIO.LogHandler.ShowError(GetType(TemplateConfigViewModel), "Fehler beim erweitern der Selektion." & vbCrLf & ex.Message, ex)
        End Try
        ' Cleared outside the Try, so an error during the fix still leaves the guard open.
        m_RejectSelectionChanged = False
    End Sub

    Private Sub SelectParents(ancestor As PIDXNode, node As PIDXNode)
        ' Walks up from node and adds each parent until it reaches the ancestor, which is itself
        ' not added. Example: for C under B under A, with A as the ancestor, only B is added.
        If node.Parent IsNot Nothing AndAlso Not node.Parent.Equals(ancestor) AndAlso Not node.Equals(ancestor) Then
            SelectedNodes.Add(node.Parent)
            SelectParents(ancestor, node.Parent)
        End If
    End Sub

    Private Sub CorrectSelection_SelectParents(node As PIDXNode, targetIntend As Integer)
        If node.Parent IsNot Nothing Then
            ' Adds every ancestor whose PIDXElement.Intend is at least targetIntend and that is
            ' not already selected. The recursion continues up to the root either way.
            If node.Parent.PIDXElement.Intend >= targetIntend AndAlso Not SelectedNodes.Contains(node.Parent) Then
                SelectedNodes.Add(node.Parent)
            End If
            CorrectSelection_SelectParents(node.Parent, targetIntend)
        End If
    End Sub

    Private Function GetLeastCommonAncestor() As PIDXNode
        Dim stacks As New System.Collections.Generic.List(Of Stack(Of PIDXNode))
        Dim res As PIDXNode = Nothing

        ' A single selected node is answered with its parent.
        If SelectedNodes IsNot Nothing AndAlso SelectedNodes.Count = 1 Then Return CType(SelectedNodes(0), PIDXNode).Parent

        'create a stack for each path
        For Each node As PIDXNode In SelectedNodes
            stacks.Add(GetStack(node))
        Next

        Dim cnt As Integer = 0
        Dim found As Boolean = False
        Do

            'get the deepest common ancestor
            For i As Integer = 0 To stacks.Count - 2
                ' Stack(Of T) has no indexer, so Visual Basic indexes it with ElementAtOrDefault.
                ' An index past the end yields Nothing, which ends the search when one path is a
                ' prefix of another.
                Dim ancestor As PIDXNode = stacks(i)(cnt)
                Dim nextAncestor As PIDXNode = stacks(i + 1)(cnt)
                ' Compares the node at depth cnt across all paths. The first depth where any path
                ' differs or ends stops the loop.
                If ancestor Is Nothing OrElse nextAncestor Is Nothing OrElse Not ancestor.Equals(nextAncestor) Then
                    found = True
                    Exit For
                End If
            Next

            If Not found Then
                ' Every path agrees at this depth, so the node is the deepest common ancestor so
                ' far. Example: for paths R,A,B,C1 and R,A,D the loop stops at depth 2 and returns
                ' A.
                res = stacks(0)(cnt)
            End If
            cnt += 1

        Loop Until found

        'this is the detected ancestor
        Return res
    End Function

    Private Shared Function GetStack(ByVal node As PIDXNode) As Stack(Of PIDXNode)
        ' Pushes the node and then each of its ancestors. Enumeration therefore starts at the
        ' root, and index k is the node at depth k on this path.
        Dim stack As New Stack(Of PIDXNode)

        While node IsNot Nothing
            stack.Push(node)
            node = node.Parent
        End While

        Return stack
    End Function


#End Region

    Public Overrides Sub PerformSearch()
        ' The flag is set before the base search runs, so the search runs as a template-region
        ' search.
        Me.IsTemplateRegion = True
        MyBase.PerformSearch()
    End Sub


#Region "Commands..."


    ''' <summary>
    ''' CanExecute is refreshed when SelectedBewertungsart changes and after each change of
    ''' assignment type.
    ''' </summary>
    Private m_CommandChangeAssignType As New DelegateCommand(Of TreeNode)(AddressOf OnChangeAssignType, AddressOf OnCanChangeAssignType)

    Public ReadOnly Property CommandChangeAssignType() As DelegateCommand(Of TreeNode)
        Get
            Return m_CommandChangeAssignType
        End Get
    End Property

    Private Sub OnChangeAssignType(ByVal param As TreeNode)
        ' Only plain template nodes are handled; MT nodes are excluded first, since they also pass
        ' the TemplateConfigTreeNode test.
        If TypeOf param IsNot TemplateConfigMTTreeNode AndAlso TypeOf param Is TemplateConfigTreeNode Then
            If MsgBox("Möchten Sie die Zuweisungsart des Elements und desen Unterelemente wirklich ändern?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Zuweisungsart ändern...") = MsgBoxResult.Yes Then
                Dim tNode As TemplateConfigTreeNode = param
                ' The node's current type selects the action. None, Element and Children each
                ' insert an assignment with a different code, while SubTree deletes the assignment
                ' for this HID.
                Select Case tNode.AssignType
                    Case TemplateConfigTreeNode.TemplateAssignType.None
                        DBLayer.InsertTemplateAssign(m_ds, CInt(SelectedBewertungsart("RG_BEWERTUNGSART_ID")), tNode.HID, 100, SelectedAppspace.Name, SelectedAppspace.Id.ToString)
                    Case TemplateConfigTreeNode.TemplateAssignType.Element
                        DBLayer.InsertTemplateAssign(m_ds, CInt(SelectedBewertungsart("RG_BEWERTUNGSART_ID")), tNode.HID, 120, SelectedAppspace.Name, SelectedAppspace.Id.ToString)
                    Case TemplateConfigTreeNode.TemplateAssignType.Children
                        DBLayer.InsertTemplateAssign(m_ds, CInt(SelectedBewertungsart("RG_BEWERTUNGSART_ID")), tNode.HID, 130, SelectedAppspace.Name, SelectedAppspace.Id.ToString)
                    Case TemplateConfigTreeNode.TemplateAssignType.SubTree
                        DBLayer.DeleteTemplateAssign(m_ds, CInt(SelectedBewertungsart("RG_BEWERTUNGSART_ID")), tNode.HID)
                End Select
                ' The node reloads its assignment type from the store, and the active state of it
                ' and its subtree is then rewritten to match.
                tNode.LoadAssignType()
                DEActivateElements(tNode)
                CommandChangeAssignType.RaiseCanExecuteChanged()
            End If
        End If
    End Sub

    Private Sub DEActivateElements(ByVal Node As TreeNode)
        ' The MT check comes first for the same subtype reason. MT nodes are updated by their
        ' UIDs, and their children are not visited.
        If TypeOf Node Is TemplateConfigMTTreeNode Then
            Dim mtNode As TemplateConfigMTTreeNode = Node
            DBLayer.UpdateTemplateMTElementActiveState(m_ds, CInt(SelectedBewertungsart("RG_BEWERTUNGSART_ID")), mtNode.AssignUID, mtNode.DefUID, mtNode.TypeUID, mtNode.IsAssigned)
        ElseIf TypeOf Node Is TemplateConfigTreeNode Then
            Dim tNode As TemplateConfigTreeNode = Node
            DBLayer.UpdateTemplateElementActiveState(m_ds, CInt(SelectedBewertungsart("RG_BEWERTUNGSART_ID")), tNode.HID, tNode.IsAssigned, tNode.IsParent)
            ' Recursion runs through plain template nodes only, and each child writes its own
            ' active state for the selected Bewertungsart.
            If Node.Children.Count > 0 Then
                For Each child As TreeNode In Node.Children
                    DEActivateElements(child)
                Next
            End If
        End If
    End Sub

    Private Function OnCanChangeAssignType(param As TreeNode) As Boolean
        If TypeOf param IsNot TemplateConfigMTTreeNode AndAlso TypeOf param Is TemplateConfigTreeNode Then
            Dim tNode As TemplateConfigTreeNode = param
            ' Allowed only with a Bewertungsart selected, and only for a node that is either
            ' unassigned or has an AssignType above 0.
            If SelectedBewertungsart IsNot Nothing AndAlso ((Not tNode.IsAssigned) OrElse tNode.AssignType > 0) Then Return True
        End If
        Return False
    End Function

    Private m_CommandNewSkalaText As New DelegateCommand(Of String)(AddressOf NewSkalaText, AddressOf OnCanNewSkalaText)
    Public ReadOnly Property CommandNewSkalaText() As DelegateCommand(Of String)
        Get
            Return m_CommandNewSkalaText
        End Get
    End Property

    Private Sub NewSkalaText(ByVal param As Object)
        ' A scale part with a non-empty id must be selected; otherwise the user is told that
        ' nothing is selected.
        If m_SelectedBewertungsartSkala IsNot Nothing AndAlso m_SelectedBewertungsartSkala("RG_BEWERTUNGSART_SKALA_ID").ToString() <> String.Empty Then
            Try
                ' SkalaText must already be loaded, because the new row is built on its table. The
                ' row copies the part's id, Bewertungsart id and name, and starts with empty text.
                Dim row As DataRow = SkalaText.Table.NewRow
                row("RG_BEWERTUNGSART_SKALA_ID") = SelectedBewertungsartSkala("RG_BEWERTUNGSART_SKALA_ID")
                row("RG_BEWERTUNGSART_ID") = SelectedBewertungsartSkala("RG_BEWERTUNGSART_ID")
                row("NAME") = SelectedBewertungsartSkala("NAME")
                row("Text") = ""
                If TypeOf SelectedNode Is TemplateConfigMTTreeNode Then
                    ' The row is linked to an MT node by DEF_UID, and to a plain template node by
                    ' HID.
                    row("DEF_UID") = CType(SelectedNode, TemplateConfigMTTreeNode).DefUID
                ElseIf TypeOf SelectedNode Is TemplateConfigTreeNode Then
                    row("HID") = SelectedNode.HID.ToString
                End If
                ' Adding the row raises RowChanged, which calls Save(False), and SaveSkalaTable
                ' then writes this Added row.
                SkalaText.Table.Rows.Add(row)
            Catch ex As Exception
                TORTERIO.LogHandler.ShowError(GetType(TemplateConfigViewModel), "Fehler beim Hinzufügen!" & vbCrLf & ex.ToString, ex)
            End Try
        Else
            MsgBox("Es wurde keine Bewertungsart ausgewählt!", MsgBoxStyle.Exclamation, "Neuer Eintrag...")
        End If
    End Sub

    Private Function OnCanNewSkalaText(ByVal param As Object) As Boolean
        Return True
    End Function

    Private m_CommandDeleteSkalaText As New DelegateCommand(Of Object)(AddressOf DeleteSkalaText, AddressOf OnCanDeletekalaText)
    Public ReadOnly Property CommandDeleteSkalaText() As DelegateCommand(Of Object)
        Get
            Return m_CommandDeleteSkalaText
        End Get
    End Property

    Private Sub DeleteSkalaText(ByVal param As Object)
        ' The parameter is a key for the text row; it is passed on as a string and must not be
        ' empty.
        If param IsNot Nothing AndAlso param.ToString() <> String.Empty Then
            If MsgBox("Möchtn Sie den Eintrag wirklich löschen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Löschen...") = MsgBoxResult.Yes Then
                Try
                    TORTERIO.BLL.FMBegehung.DeleteSkalaText(m_ds, param.ToString)
                Catch ex As Exception
                    TORTERIO.LogHandler.ShowError(GetType(TemplateConfigViewModel), "Fehler beim Löschen!" & vbCrLf & ex.ToString, ex)
                Finally
                    ' Runs in Finally, so the config row and text are reloaded even when the
                    ' delete fails, and the view shows the stored state either way.
                    LoadConfigRow()
                End Try
            End If
        End If
    End Sub

    Private Function OnCanDeletekalaText(ByVal param As Object) As Boolean
        Return True
    End Function

#End Region


End Class
