' Builds a shared tree of templates for one Rundgang, and lets the user filter it, search it, drag
' from it or insert from it. LoadRGTemplates fills the shared root collection from the database.
' It groups template rows under named roots as the assignment rows direct, builds deeper levels
' recursively from HID and INTEND, and then appends an area branch. Each key press in the filter
' box restarts a 500 ms timer, whose tick hides every node that neither matches nor has a matching
' descendant. Search runs FindElement as a cancellable task over visible nodes, shows the first
' hit, and repeated calls with unchanged text step through the stored hits.
Imports System.Collections.ObjectModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports TORTERIO.BLL
Imports TORTERIO.BLL.FMBegehung
Imports TORTERIO.BLL.Localization.TORTERIOResourceManager
Imports TORTERIO.BLL.Localization.XamlResManVis
Imports TORTERIO.Convert
Imports TORTERIO.Localization
Imports TORTERIO.LogHandler
Imports TORTERIO.XMLStructure
Imports Microsoft.Practices.Prism.Commands
Imports MahApps.Metro.Controls

Public Class TemplateTree
	Private m_DragDropHandler As Begehung.Core.DragDropHandler
	''' <summary>
	''' Shared with m_Templates, so every instance shows the same tree; this id is the cache key
	''' that lets LoadRGTemplates skip a reload for the same Rundgang.
	''' </summary>
	Private Shared m_RG_ID As Guid = Guid.Empty
	Private Shared m_Templates As New ObservableCollection(Of HierachicalTemplateElement)
	Private m_Timer As DispatcherTimer
	Private m_SearchCommand As New DelegateCommand(Of Object)(Sub(param) Search())
	Private m_SearchDirty As Boolean
	Private m_SearchTaskHelper As TaskHelper(Of Object)
	' Token of the search task running on the current thread.
	<ThreadStatic>
	Private Shared m_SearchCancellationToken As CancellationToken
	Private m_CurrentSearchText As String = ""

	Private m_CurrentFoundItem As HierachicalTemplateElement
	''' <summary>
	''' Keys are the search hits in traversal order. The value is a one-element list holding the
	''' node itself for a root hit, and Nothing for a deeper hit.
	''' </summary>
	Private m_FoundElements As Dictionary(Of HierachicalTemplateElement, List(Of HierachicalTemplateElement))

	Private Sub TemplateTree_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
		trvTemplates.ItemsSource = m_Templates
		' Dragging copies the tree's selected item, and only starts from a TreeViewItem.
		m_DragDropHandler = DragDropHandler.Register(trvTemplates, TreeView.SelectedItemProperty, False, DragDropEffects.Copy, GetType(TreeViewItem))
		AddHandler m_DragDropHandler.DragCompleted, AddressOf OnDragCompleted
		m_Timer = New DispatcherTimer()
		' 500 ms debounce for the filter: typing "abc" quickly filters once, half a second after
		' the last key.
		m_Timer.Interval = New TimeSpan(0, 0, 0, 0, 500)
		AddHandler m_Timer.Tick, AddressOf OnTimer

		TextBoxHelper.SetButtonCommand(txtSearch, m_SearchCommand)
	End Sub

	Public Sub LoadRGTemplates(ds As TORTERIODataSource, rgid As Guid)
		' The load is skipped when the same id is requested again and the tree already holds
		' nodes.
		If rgid <> m_RG_ID OrElse m_Templates.Count = 0 Then
			m_RG_ID = rgid
			Dim rg = DBLayer.SelectRundgang(ds, rgid)
			If rg IsNot Nothing AndAlso rg.Rows.Count > 0 Then
				m_Templates.Clear()
				Dim rgart = rg.Rows(0)("RG_TYP_ID")
				Dim bewart = DBLayer.SelectBewertungsartByRundgangArt(ds, rgart)
				Dim templateAssigns = DBLayer.SelectTemplateAssigns(ds, bewart)
				Dim dtbTemplates As DataTable = Nothing
				' B1300 rounds read their templates from a different query; only that table may
				' carry the B1300 column used below.
				If rgart = RundgangArt.B1300Pruefung Then	'B1300 Rundgang
					dtbTemplates = DBLayer.SelectTemplatesB1300(ds, rgid)
				Else
					dtbTemplates = DBLayer.SelectTemplates(ds, rgid)
				End If

				Dim _templateRootElements = New Dictionary(Of String, HierachicalTemplateElement)
				For Each TemplateAssignRow As DataRow In templateAssigns.Rows

					Dim RootNode As HierachicalTemplateElement = Nothing
					' Assignment rows that share a Rootname are merged under one root node,
					' created the first time that name appears.
					If _templateRootElements.ContainsKey(TemplateAssignRow("Rootname").ToString) = False Then
						Dim NewRootNode = New HierachicalTemplateElement(TemplateAssignRow("APPSPACE_UID"), String.Empty, TemplateAssignRow("Rootname").ToString, 0, Guid.Empty)
						NewRootNode.ButtonVisibility = Visibility.Collapsed
						If (NewRootNode.DOX_TYPE_UID <> Guid.Empty) Then
							NewRootNode.Icon = DBLayer.SelectDoxImageFromType(ds, NewRootNode.DOX_TYPE_UID)
						End If
						_templateRootElements.Add(TemplateAssignRow("Rootname").ToString, NewRootNode)
					End If
					RootNode = _templateRootElements(TemplateAssignRow("Rootname").ToString)

					Dim elementRows() As DataRow = Nothing
					' Element takes the row whose HID equals the assigned HID. Children takes rows
					' whose HID starts with the HID plus "-". SubTree takes every HID starting
					' with the assigned HID, including the assigned element itself. For HID "01",
					' Children yields "01-02" but not "01".
					Select Case TemplateAssignRow("XID")
						Case TemplateConfigTreeNode.TemplateAssignType.Element
							elementRows = dtbTemplates.Select("IS_PARENT = 1 and HID = '" & TemplateAssignRow("HID").ToString & "'", "HID")
						Case TemplateConfigTreeNode.TemplateAssignType.Children
							elementRows = dtbTemplates.Select("IS_PARENT = 1 and HID like '" & TemplateAssignRow("HID").ToString & "-%'", "HID")
						Case TemplateConfigTreeNode.TemplateAssignType.SubTree
							elementRows = dtbTemplates.Select("IS_PARENT = 1 and HID like '" & TemplateAssignRow("HID").ToString & "%'", "HID")
					End Select

					If elementRows IsNot Nothing Then
						For Each row In elementRows
							Dim isRelevant = True
							Dim name = row("NAME").ToString
							' When the B1300 column exists, rows not flagged for B1300 are kept
							' but marked not relevant, and flagged rows get a suffix on their
							' name.
							If dtbTemplates.Columns.Contains("B1300") Then
								If CBool(row("B1300")) Then
									name &= " (B1300/B1301)"
								Else
									isRelevant = False
								End If
							End If
							Dim NewTemplateNode = New HierachicalTemplateElement(New Guid(row("EL_TEMPL_UID").ToString), row("HID"), name, row("INTEND"), New Guid(row("DOX_TYPE_UID").ToString))
							NewTemplateNode.Parent = RootNode
							NewTemplateNode.Tooltip = row("Tooltip").ToString
							NewTemplateNode.IsRelevant = isRelevant
							If (NewTemplateNode.DOX_TYPE_UID <> Guid.Empty) Then
								NewTemplateNode.Icon = DBLayer.SelectDoxImageFromType(ds, NewTemplateNode.DOX_TYPE_UID)
							End If

							' The full row list is passed, and the recursion narrows it to this
							' node's descendants.
							LoadSubRGTemplates(ds, NewTemplateNode, dtbTemplates.Rows.Cast(Of Object).Select(Function(row2) CType(row2, DataRow)).ToList())
							RootNode.Items.Add(NewTemplateNode)
						Next
					End If
					If Not m_Templates.Contains(RootNode) Then
						m_Templates.Add(RootNode)
					End If
				Next

				' Read raumflaechen
				Dim dtbRaumflaechen = DBLayer.SelectTemplateFlaechen(ds, rgid)
				' Area templates form an extra root added after the assignment roots; the
				' localized resource decides whether each area also gets a "Raum" child.
				If dtbRaumflaechen IsNot Nothing AndAlso dtbRaumflaechen.Rows.Count > 0 Then
					Dim name = SR.GetResource("BGH.TemplateTree.RootNode.Text$RAUMFLAECHEN")
					Dim RootNode As New HierachicalTemplateElementFlaeche(Guid.Empty, String.Empty, name, 0, Guid.Empty, String.Empty, String.Empty)
					For Each dr As DataRow In dtbRaumflaechen.Rows
						Dim AreaNode As New HierachicalTemplateElementFlaeche(dr("EL_TEMPL_UID"), String.Empty, dr("NAME"), 1, Guid.Empty, dr("BEW_ELEMENT_SOURCE"), dr("BEW_ELEMENT_ID"))
						AreaNode.Parent = RootNode
						If GetResourceVisibility("BGH.TemplateTree.Node.Visibility$ROOM_NODE") = Visibility.Visible Then
							Dim RoomNode As New HierachicalTemplateElementFlaeche(Nothing, String.Empty, "Raum", 2, Guid.Empty, dr("BEW_ELEMENT_SOURCE"), dr("BEW_ELEMENT_ID"))
							RoomNode.Parent = AreaNode
							AreaNode.Items.Add(RoomNode)
						End If
						RootNode.Items.Add(AreaNode)
					Next
					m_Templates.Add(RootNode)
				End If
			End If
		End If
	End Sub

	' Durchsucht die Vorlagen ab dem übergebenen Template (rekursiv).
	Private Sub LoadSubRGTemplates(ds As TORTERIODataSource, parent As HierachicalTemplateElement, items As List(Of DataRow))
		' Keeps every descendant row: deeper INTEND and an HID that starts with the parent HID
		' plus "-". Only the rows exactly one level deeper become children here. For parent "01"
		' at INTEND 1, "01-02" (INTEND 2) becomes a child, while "01-02-03" (INTEND 3) is handed
		' down and picked up when recursing into "01-02".
		Dim TmplItems = items.Select(Function(row As DataRow) row).Where(Function(row) row("intend") >= parent.Intend + 1 And row("HID").ToString Like parent.HID + "-*").ToList()
		For Each item In TmplItems
			If item("INTEND") = parent.Intend + 1 Then
				Dim isRelevant = True
				Dim name = item("NAME").ToString

				If item.Table.Columns.Contains("B1300") Then
					If CBool(item("B1300")) Then
						name &= " (B1300/B1301)"
					Else
						isRelevant = False
					End If
				End If

				Dim NewTemplateNode = New HierachicalTemplateElement(New Guid(item("EL_TEMPL_UID").ToString), item("HID"), name, item("INTEND"), New Guid(item("DOX_TYPE_UID").ToString))
				NewTemplateNode.Parent = parent
				NewTemplateNode.Tooltip = item("Tooltip").ToString
				NewTemplateNode.IsRelevant = isRelevant
				If (NewTemplateNode.DOX_TYPE_UID <> Guid.Empty) Then
					NewTemplateNode.Icon = DBLayer.SelectDoxImageFromType(ds, NewTemplateNode.DOX_TYPE_UID)
				End If
				LoadSubRGTemplates(ds, NewTemplateNode, TmplItems)
				parent.Items.Add(NewTemplateNode)
			End If
		Next
	End Sub

	Private Sub OnDragCompleted(sender As Object, e As DragCompletedEventArgs)
	End Sub

	Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
		' Looks up the sibling element tree by name through the parent. It inserts the clicked
		' row's template, the button's DataContext, relative to whatever is selected there.
		Dim RundgaengeTrv As ElementTree = CType(Parent, FrameworkElement).FindName("trvRundgaenge")
		If RundgaengeTrv IsNot Nothing Then
			Dim bt = CType(sender, System.Windows.Controls.Button)
			RundgaengeTrv.InsertElement(bt.DataContext, CType(RundgaengeTrv.SelectedItem, RundgangBase))
		End If
	End Sub

	''' <summary>
	''' Returns True if the node or any descendant matches Name or HID as a case-insensitive
	''' substring. Ancestors of a hit therefore stay visible. An empty filter matches every
	''' node, so everything is shown.
	''' </summary>
	Private Function FilterTreeNodesWithMaintains(node As HierachicalTemplateElement, searchString As String) As Boolean
		Dim FoundMatch As Boolean = False
		If node.Items IsNot Nothing AndAlso node.Items.Count > 0 Then
			For Each child In node.Items
				' Or, not OrElse, so every child is visited and each descendant's IsVisible is
				' updated even after a match is found.
				FoundMatch = FoundMatch Or FilterTreeNodesWithMaintains(child, searchString)
			Next
		End If
		If FoundMatch = False Then
			If node.Name.ToLower.Contains(LCase(searchString)) = False AndAlso If(node.HID, "").ToLower.Contains(LCase(searchString)) = False Then
				node.IsVisible = False
				Return False
			Else
				FoundMatch = True
				node.IsVisible = True
			End If
		Else
			node.IsVisible = True
		End If
		Return FoundMatch
	End Function

	Private Sub txtSearch_KeyUp(sender As Object, e As KeyEventArgs)
		If e.Key = Key.Enter Then
			Search()
		End If
	End Sub

	Private Sub Search()
		' A new text starts a fresh search; the same text again moves to the next hit.
		If m_CurrentSearchText <> txtSearch.Text Then
			m_CurrentSearchText = txtSearch.Text
			'Neue Suche aktuelle abbrechen
			If (m_SearchTaskHelper IsNot Nothing) Then
				m_SearchTaskHelper.Cancel()
			End If
			m_SearchTaskHelper = TaskHelper(Of Object).Create(Function(token As CancellationToken)
																  ' The token goes into a ThreadStatic field, so
																  ' FindElement must run on the same thread that set
																  ' it in order to see cancellation.
																  m_SearchCancellationToken = token
																  Me.FindElement(m_CurrentSearchText)
																  Return Nothing
															  End Function, Function(task As Task(Of Object)) Nothing)
		Else
			'Nächstes Vorkommen suchen
			If m_FoundElements IsNot Nothing AndAlso m_FoundElements.Count > 0 Then
				Dim foundIndex As Integer = 0
				If m_CurrentFoundItem IsNot Nothing AndAlso m_FoundElements.ContainsKey(m_CurrentFoundItem) Then
					' Advances by position in the key order. With three hits and the third
					' current, the index becomes 3 and wraps to 0 with a message.
					foundIndex = m_FoundElements.Keys.ToList.IndexOf(m_CurrentFoundItem) + 1
					'Ende erreicht
					If foundIndex >= m_FoundElements.Count Then
						foundIndex = 0
						MsgBox("Das Ende der Suche wurde erreicht!", MsgBoxStyle.Information, "Suche...")
					End If
				End If
				If foundIndex < m_FoundElements.Count Then
					'Neuer Suchtreffer
					m_CurrentFoundItem = m_FoundElements.Keys.ElementAt(foundIndex)
					ShowItem(m_CurrentFoundItem, m_FoundElements(m_CurrentFoundItem))
				End If
			End If
		End If
	End Sub

	Private Sub FindElement(Filter As String)
		m_CurrentFoundItem = Nothing
		m_FoundElements = New Dictionary(Of HierachicalTemplateElement, List(Of HierachicalTemplateElement))

		For Each node As HierachicalTemplateElement In m_Templates

			If m_SearchCancellationToken.IsCancellationRequested Then Return

			' Only nodes left visible by the filter are matched, by name only and ignoring case;
			' HID is not searched here, unlike the filter.
			If node.IsVisible AndAlso node.Name.ToLower.Contains(Filter.ToLower) Then
				m_FoundElements.Add(node, New List(Of HierachicalTemplateElement) From {node})
				' Invoke is synchronous and ShowItem sets m_CurrentFoundItem, so only the first
				' hit is shown automatically.
				If m_CurrentFoundItem Is Nothing Then Me.Dispatcher.Invoke(Sub() ShowItem(node, m_FoundElements(node)))
			End If
			FindElement(node, Filter)

		Next
		Me.Dispatcher.Invoke(Sub() txtSearch.Focus())
	End Sub

	Private Sub FindElement(Element As HierachicalTemplateElement, filter As String, Optional parents As List(Of HierachicalTemplateElement) = Nothing)
		' Cancellation is checked on entry to each recursive call, so an outdated search stops
		' within one node's children.
		If m_SearchCancellationToken.IsCancellationRequested Then Return

		For Each subElement In Element.Items
			If subElement.IsVisible AndAlso subElement.Name.ToLower.Contains(filter.ToLower) Then
				m_FoundElements.Add(subElement, Nothing)
				If m_CurrentFoundItem Is Nothing Then Me.Dispatcher.Invoke(Sub() ShowItem(subElement, m_FoundElements(subElement)))
			End If
			FindElement(subElement, filter, Nothing)
		Next

		If m_SearchCancellationToken.IsCancellationRequested Then Return
	End Sub

	Private Sub ShowItem(item As HierachicalTemplateElement, Optional parents As List(Of HierachicalTemplateElement) = Nothing)
		m_CurrentFoundItem = item
		If trvTemplates.Visibility = Visibility.Visible Then
			Dim i = m_CurrentFoundItem
			' Expands the whole ancestor chain, so the tree can generate a container for the item
			' before it is selected.
			While i IsNot Nothing
				i.IsExpanded = True
				i = i.Parent
			End While
			SelectItemInTreeView(item)
		End If
	End Sub

	Private Sub SelectItemInTreeView(item As HierachicalTemplateElement)
		Try
			If item Is Nothing Then
				Return
			End If
			item.IsSelected = True
			' Running an empty action at Background priority lets pending higher-priority work,
			' such as the layout from the expansion above, complete first, so ContainerFromItem
			' can find the generated container.
			Application.Current.Dispatcher.Invoke(DispatcherPriority.Background, New Action(Sub()
																							End Sub))
			Dim TVItem As TreeViewItem = ModTreeViewExtensions.ContainerFromItem(trvTemplates, item)
			If TVItem IsNot Nothing Then
				TVItem.BringIntoView()
			Else
				Return
			End If
		Catch exc As Exception
		End Try
	End Sub

	Private Sub txtFilter_KeyUp(sender As Object, e As KeyEventArgs)
		' Stop then Start restarts the interval, so the filter runs only after 500 ms without a
		' key press.
		m_Timer.Stop()
		m_Timer.Start()
	End Sub

	Private Sub OnTimer(sender As Object, e As System.EventArgs)
		Try
			For Each node In m_Templates
				' Each root is filtered separately, so a root with no match anywhere below it is
				' hidden too.
				FilterTreeNodesWithMaintains(node, txtFilter.Text)
			Next
			m_Timer.Stop()
		Catch ex As Exception
			ShowError(GetType(TemplateTree), "Fehler beim Suchen in den Vorlagen." & vbNewLine & ex.Message, ex)
		End Try
	End Sub
End Class
