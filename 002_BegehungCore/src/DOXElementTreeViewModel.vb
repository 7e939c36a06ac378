' Builds a checkable tree of root elements and keeps a dictionary of the user's checked nodes,
' keyed by each element's HID string. Assigning TreeData hooks node expansion, reloads the roots
' and then applies any DataView of HIDs that SetCheckedNodes had to hold back because no tree
' existed yet. So the checked view may be supplied before or after the tree. Checkbox handlers are
' attached to roots on load and to children when they are first expanded; every handler funnels
' into one callback that updates the dictionary and re-raises CheckedNodesChanged. A separate
' converter colours grid rows by comparing two area columns.
Imports System.Data
Imports TORTERIO
Imports TORTERIO.BLL
Imports TORTERIO.DB.Oracle
Imports TORTERIO.XMLStructure
Imports TORTERIO.Oracle.Wrapper
Imports TORTERIO.Wpf.Controls
Imports DOX.Framework.Core
Imports Microsoft.Practices.Prism.Events

Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports Microsoft.Win32
Imports TORTERIO.Wpf.Controls.VTreeView
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

Public Class DOXElementTreeViewModel
    Inherits ObjectTreeViewModel

    Private m_RootElement As PIDXEntry
    ''' <summary>
    ''' One delegate instance is kept so that the same handler is attached to roots in LoadTreeData
    ''' and to children in OnTreeNodeExpanded.
    ''' </summary>
    Private m_NodeIsCheckedChangedCallback As Wpf.Controls.VTreeView.TreeNode.NodeIsCheckedChangedEventHandler

    Private m_CheckedNodes As Dictionary(Of String, PIDXNode)
    ''' <summary>
    ''' Holds a view passed to SetCheckedNodes while TreeData was Nothing, so the TreeData setter
    ''' can apply it later.
    ''' </summary>
    Private m_CheckedNodesView As DataView
    ''' <summary>
    ''' Starts False, so check changes are ignored until SetCheckedNodes has run once with both a
    ''' tree and a view; SetCheckedNodes also turns it off while it checks nodes itself.
    ''' </summary>
    Private m_RaiseCheckedChanged As Boolean

    Public Event CheckedNodesChanged As Wpf.Controls.VTreeView.TreeNode.NodeIsCheckedChangedEventHandler

    Public Overrides Property TreeData As Wpf.Controls.VTreeView.TreeData
        Get
            Return MyBase.TreeData
        End Get
        Set(value As Wpf.Controls.VTreeView.TreeData)
            MyBase.TreeData = value
            ' The expansion handler must be in place before nodes are expanded, because
            ' SetCheckedNodes below expands ancestors and their children need checkboxes and
            ' handlers.
            AddHandler TreeData.NodeExpandedChanaged, New VTreeView.TreeData.NodeExpandedChanagedEventHandler(AddressOf OnTreeNodeExpanded)
            LoadTreeData()
            ' Replays the deferred view; if none was stored this passes Nothing and only stores
            ' Nothing again.
            SetCheckedNodes(m_CheckedNodesView)
        End Set
    End Property
    Public Overrides Property SelectedNode As PIDXNode
        Get
            Return m_SelectedNode
        End Get
        Set(ByVal value As PIDXNode)
            m_SelectedNode = value
        End Set
    End Property

    Public Overrides ReadOnly Property ContextMenu As System.Windows.Controls.ContextMenu
        Get
            ' This tree offers no context menu.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property CheckedNodes As Dictionary(Of String, PIDXNode)
        Get
            Return m_CheckedNodes
        End Get
    End Property

    Public Sub New(eventaggregator As IEventAggregator, appSpace As ApplicationSpace, container As Microsoft.Practices.Unity.IUnityContainer, ds As TORTERIODataSource)
        MyBase.New(ds, appSpace, Nothing, eventaggregator, container)
        m_NodeIsCheckedChangedCallback = AddressOf OnTreeNodeIsCheckedChanged
        m_CheckedNodes = New Dictionary(Of String, PIDXNode)
    End Sub

    Public Sub SetCheckedNodes(dv As DataView)
        Try
            If TreeData IsNot Nothing AndAlso dv IsNot Nothing Then
                ' Maps HID string to node, starting from the root items and descending through
                ' Children, so only HIDs reachable this way can be checked.
                Dim selectedNodedHIDs As IDictionary(Of String, Wpf.Controls.VTreeView.TreeNode) = IterHDic(Of Wpf.Controls.VTreeView.TreeNode, String)(TreeData.Items.ToArray(), Function(node As PIDXNode) node.Children, Function(node As PIDXNode) node.PIDXElement.HID.ToString())

                ' Programmatic checks must not be recorded as user changes or raise
                ' CheckedNodesChanged.
                m_RaiseCheckedChanged = False
                For Each row In dv
                    If selectedNodedHIDs.ContainsKey(row("HID")) Then
                        Dim checkedNode As PIDXNode = CType(selectedNodedHIDs(row("HID")), PIDXNode)
                        checkedNode.IsChecked = True
                        Dim parentNode As PIDXNode = checkedNode.Parent
                        ' Expands every ancestor up to the root so the checked node becomes
                        ' visible; each expansion also runs OnTreeNodeExpanded for that level.
                        Do While parentNode IsNot Nothing
                            If Not parentNode.IsExpanded Then
                                parentNode.IsExpanded = True
                            End If
                            parentNode = parentNode.Parent
                        Loop
                    End If
                Next
                m_RaiseCheckedChanged = True

                'Jetzt muss noch der Status der Kindknoten aktualisiert werden, weil deren parent-Knoten ja vorher nicht expanded war und die Checkbox dann unchecked ist.
                For Each node As Wpf.Controls.VTreeView.TreeNode In TreeData.Items.ToArray()
                    TreeData.UpdateChildren(node)
                Next
            Else
                ' Without a tree the view is kept for the TreeData setter to apply.
                m_CheckedNodesView = dv
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(DOXElementTreeViewModel), "SetCheckedNodes", ex)
        End Try
    End Sub

    Public Overrides Sub LoadTreeData()

        If TreeData Is Nothing Then
            Return
        End If

        Dim oldSelectedNode As PIDXEntry = Nothing
        If SelectedNode IsNot Nothing Then
            oldSelectedNode = SelectedNode.PIDXElement
        End If

        ' Clears all current nodes before rebuilding only the root level; children are not loaded
        ' here.
        TreeData.ClearAll()
        Dim roots As DataTable = DataElements.SelectRootElementsTypes(m_ds)
        For Each typeentry In roots.Rows
            ' Root types unknown to the application space are skipped entirely.
            If m_AppSpace.ObjectTypes.ContainsKey(typeentry("TYPE_UID")) Then
                Dim roots_type As DataTable = DataElements.SelectRootElements(m_ds, typeentry("TYPE_UID"))
                For Each root As DataRow In roots_type.Rows
                    Dim element As PIDXEntry = PIDXEntry.FromRow(root, Nothing)

                    ' Elements whose HID the security provider has not assigned, and deleted
                    ' elements, are left out of the tree.
                    If Not m_AppSpace.SecurityProvider.IsHidAssigned(element.HID) Then
                        Continue For
                    End If
                    If element.State = PIDXEntryState.Deleted Then
                        Continue For
                    End If

                    Dim node = New PIDXNode(element, Nothing, m_ds, m_AppSpace)
                    node.TreeData = TreeData
                    node.CheckBoxVisibility = Visibility.Visible
                    AddHandler node.NodeIsCheckedChanged, m_NodeIsCheckedChangedCallback

                    TreeData.AddRootItem(node)

                Next
            End If
        Next

    End Sub

    Private Sub OnTreeNodeExpanded(sender As Object, e As wpf.Controls.VTreeView.TreeData.NodeExpandedChanagedEventArgs)
        ' Collapsing does nothing; only expanding a node that has children prepares them.
        If e.TN.IsExpanded AndAlso e.TN.HasChildren Then
            For Each child In e.TN.Children
                Dim PIDXChild As PIDXNode = child
                ' The visibility test also marks children already prepared, so expanding a node
                ' again does not attach the handler a second time.
                If PIDXChild.CheckBoxVisibility <> Visibility.Visible Then
                    PIDXChild.CheckBoxVisibility = Visibility.Visible
                    AddHandler PIDXChild.NodeIsCheckedChanged, m_NodeIsCheckedChangedCallback
                End If
            Next
        End If
    End Sub

    Private Sub OnTreeNodeIsCheckedChanged(sender As Object, e As VTreeView.IsCheckedChangedEventArgs)
        Try
            If m_RaiseCheckedChanged Then
                Dim changedNode As PIDXNode = e.TreeNode
                'Update m_CheckedNodes
                If e.TreeNode.IsChecked AndAlso Not m_CheckedNodes.ContainsKey(changedNode.PIDXElement.HID.ToString()) Then
                    m_CheckedNodes.Add(changedNode.PIDXElement.HID.ToString(), e.TreeNode)
                Else
                    m_CheckedNodes.Remove(changedNode.PIDXElement.HID.ToString())
                End If

                ' Listeners receive the original node event arguments, raised after the dictionary
                ' has been updated.
                RaiseEvent CheckedNodesChanged(Me, e)

            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(DOXElementTreeViewModel), "OnTreeNodeIsChekcedChanged", ex)
        End Try
    End Sub

    Private Function GetAllChildNodes(parentNode As Wpf.Controls.VTreeView.TreeNode) As Dictionary(Of String, VTreeView.TreeNode)
        ' Collects the descendants of one node, not the node itself, keyed by HID string in the
        ' same way as SetCheckedNodes.
        Return IterHDic(Of VTreeView.TreeNode, String)(parentNode.Children.ToArray(), Function(node As PIDXNode) node.Children, Function(node As PIDXNode) node.PIDXElement.HID.ToString())
    End Function

    Public Overrides Sub PerformSearch()

        MyBase.PerformSearch()

        'Das clearen der Eintraege, die keine Root-Eintraege sind, da man von der Suchprovider aus die volle HID Suche triggern kann und daher werden alle eizelenen Eintraege angezeigt.
        If m_SearchResult IsNot Nothing Then
            ' Like with a trailing asterisk is a prefix match: for a root HID "A.1" both "A.1" and
            ' "A.1.3" pass. Characters such as ?, # or [ in the HID act as Like wildcards.
            Dim res = From element In m_SearchResult
                      Select element
                      Where element.HID.ToString() Like m_RootElement.HID.ToString() + "*"

            ' The base search results are cleared here and then refilled from the query.
            m_SearchResult.Clear()

            For Each elt In res.ToArray()
                m_SearchResult.Add(elt)
            Next
        End If
    End Sub
End Class

''' <summary>
''' Convertiert die Zeilen farblich je nach dem, ob die Soll Beger. Fläche > Ist Beger. Fläche.
''' </summary>
Public Class RGAssignmentRowColorConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, _
        ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        Try
            ' The value is expected to be a whole row; any cast or column error is swallowed below
            ' and yields Nothing.
            Dim drv As DataRowView = CType(value, DataRowView)
            ' Rows without a target value (PraevGS) get no colour at all.
            If Not IsDBNull(drv("PraevGS")) Then
                Dim dblIstBerFlFormat As Double = 0
                Dim dblSollBerFlFormat As Double = 0

                Dim praevGel As String = drv("PraevGel").ToString()
                Dim praevGS As String = drv("PraevGS").ToString()

                ' An empty text, including a DBNull rendered with ToString, counts as zero.
                If (praevGel = String.Empty) Then praevGel = "0"
                If (praevGS = String.Empty) Then praevGS = "0"

                ' Dots are turned into commas so both "12.5" and "12,5" parse as 12.5 with the
                ' comma-decimal format set up below.
                praevGel = praevGel.Replace(".", ",")
                praevGS = praevGS.Replace(".", ",")

                Dim germanCulture As New System.Globalization.NumberFormatInfo()
                germanCulture.NumberDecimalSeparator = ","

                ' A failed parse leaves the value at 0, for example for text containing letters.
                Double.TryParse(praevGel, System.Globalization.NumberStyles.Float, germanCulture, dblIstBerFlFormat)
                Double.TryParse(praevGS, System.Globalization.NumberStyles.Float, germanCulture, dblSollBerFlFormat)


                ' A missing actual value wins over the comparison and marks the row LightSalmon.
                If IsDBNull(drv("PraevGel")) Then
                    Return Brushes.LightSalmon
                Else
                    ' Example: PraevGS "15" and PraevGel "12.5" give 15 > 12.5, so LightYellow;
                    ' equal values such as 12.5 and 12.5 give LightGreen.
                    If dblSollBerFlFormat > dblIstBerFlFormat Then
                        Return Brushes.LightYellow
                    Else
                        Return Brushes.LightGreen
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

        Return Nothing

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, _
        ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

        ' The colour cannot be turned back into a row, so the converter serves one-way bindings
        ' only.
        Throw New NotImplementedException

    End Function
End Class
