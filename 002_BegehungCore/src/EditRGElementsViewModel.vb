' Backs a dialog for editing which elements belong to the record identified by RgId. Setting RgId
' loads two kinds of element filters, tree-selector (RKV) filters and DOX element filters, and
' merges them into FilterList. It also builds a display table of the stored element history in
' CurrentRGElements. Commands bound by the view add filters through selection dialogs, remove
' single filters, apply the filters through DBLayer and then refresh the element list, or delete
' all stored elements. Every DBLayer call uses the data source passed to the constructor together
' with m_RgId, so the data source must be in place before RgId is assigned.
Imports DOX.Framework.Core
Imports System.Windows.Forms
Imports System.Windows.Controls

Public Class EditRGElementsViewModel
    Inherits DOX.Framework.Core.DialogViewModel

#Region "Member"
    ''' <summary>
    ''' Key passed to every DBLayer call in this class; assigning it through RgId triggers loading
    ''' of the filters and elements.
    ''' </summary>
    Private m_RgId As Guid
    ''' <summary>
    ''' Only read by OnApplyFilter, where it is passed to FillRaumdaten together with m_RgId.
    ''' </summary>
    Private m_RgAbschnId As Guid
    ''' <summary>
    ''' Display view built by LoadRGElements and sorted by EL_ID; stays Nothing until the first load
    ''' succeeds.
    ''' </summary>
    Private m_CurrentRGElements As System.Data.DataView

    ''' <summary>
    ''' Merged list of rows from both filter tables; LoadFilters clears and refills this same
    ''' instance instead of replacing it.
    ''' </summary>
    Private m_FilterList As New System.Collections.ObjectModel.ObservableCollection(Of DataRowView)
    Private m_FilterListTemplateSelector As DataTemplateSelector
    ''' <summary>
    ''' Filter rows from the tree selector path; OnAddFilterRootElement also uses it to skip RKV_IDs
    ''' that are already present.
    ''' </summary>
    Private m_FilterListRKV As DataTable
    ''' <summary>
    ''' Filter rows chosen through the DOX element selector; reloaded together with m_FilterListRKV
    ''' on every LoadFilters call.
    ''' </summary>
    Private m_FilterListDOX As DataTable

    Private m_SelectedAppSpace As ApplicationSpace

    ''' <summary>
    ''' Backing fields for the Prism commands bound by the view; each is created once in the
    ''' constructor.
    ''' </summary>
    Dim _CommandOK As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
    Dim _CommandAbort As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
    Dim _CommandAddFilterRootElement As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
    Dim _CommandAddFilterDOXElement As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
    Dim _CommandApplyFilter As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
    Dim _CommandDeleteHistElements As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
    Dim _CommandFilterRemoveElement As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)

    ''' <summary>
    ''' Holds the helper for the most recent apply operation; each OnApplyFilter call replaces it.
    ''' </summary>
    Private m_TaskApplyFilter As TORTERIO.BLL.TaskHelper(Of Object)
#End Region

#Region "Properties"
    Public Property RgId As Guid
        Get
            Return m_RgId
        End Get
        Set(value As Guid)
            m_RgId = value
            ' Every assignment, even of the same value, reloads both the element history and the
            ' filter lists from the data source.
            LoadFilterAndElements()
        End Set
    End Property
    Public Property RgAbschnId As Guid
        Get
            Return m_RgAbschnId
        End Get
        Set(value As Guid)
            m_RgAbschnId = value
        End Set
    End Property
    Public Property CurrentRGElements As System.Data.DataView
        Get
            Return m_CurrentRGElements
        End Get
        Set(ByVal value As System.Data.DataView)
            m_CurrentRGElements = value
            Me.OnPropertyChanged("CurrentRGElements")
        End Set
    End Property
    Public Property FilterList As System.Collections.ObjectModel.ObservableCollection(Of DataRowView)
        Get
            Return m_FilterList
        End Get
        Set(value As System.Collections.ObjectModel.ObservableCollection(Of DataRowView))
            m_FilterList = value
            Me.OnPropertyChanged("FilterList")
        End Set
    End Property
    Public Property FilterListTemplateSelector As DataTemplateSelector
        Get
            Return m_FilterListTemplateSelector
        End Get
        Set(ByVal value As DataTemplateSelector)
            m_FilterListTemplateSelector = value
            Me.OnPropertyChanged("FilterListTemplateSelector")
        End Set
    End Property
    Public ReadOnly Property AppSpaces() As Dictionary(Of Guid, DOX.Framework.Core.ApplicationSpace).ValueCollection
        Get
            ' Returns Nothing rather than an empty collection when no application spaces exist, so
            ' callers must test for Nothing, as the constructor does.
            If Infrastructure.AppSpaces IsNot Nothing AndAlso Infrastructure.AppSpaces.Count > 0 Then
                Return Infrastructure.AppSpaces.Values
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Aktuell gewählter Applikationsbereich
    ''' </summary>
    Public Property SelectedAppSpace() As DOX.Framework.Core.ApplicationSpace
        Get
            Return Me.m_SelectedAppSpace
        End Get
        Set(ByVal value As DOX.Framework.Core.ApplicationSpace)
            Me.m_SelectedAppSpace = value
            Me.OnPropertyChanged("SelectedAppSpace")
        End Set
    End Property
    Public Property CommandOK As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
        Get
            Return _CommandOK
        End Get
        Set(value As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object))
            _CommandOK = value
        End Set
    End Property
    Public Property CommandAbort As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
        Get
            Return _CommandAbort
        End Get
        Set(value As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object))
            _CommandAbort = value
        End Set
    End Property
    Public Property CommandAddFilterRootElement As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
        Get
            Return _CommandAddFilterRootElement
        End Get
        Set(value As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object))
            _CommandAddFilterRootElement = value
        End Set
    End Property
    Public Property CommandAddFilterDOXElement As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
        Get
            Return _CommandAddFilterDOXElement
        End Get
        Set(value As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object))
            _CommandAddFilterDOXElement = value
        End Set
    End Property
    Public Property CommandApplyFilter As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
        Get
            Return _CommandApplyFilter
        End Get
        Set(value As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object))
            _CommandApplyFilter = value
        End Set
    End Property
    Public Property CommandDeleteHistElements As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
        Get
            Return _CommandDeleteHistElements
        End Get
        Set(value As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object))
            _CommandDeleteHistElements = value
        End Set
    End Property
    Public Property CommandFilterRemoveElement As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
        Get
            Return _CommandFilterRemoveElement
        End Get
        Set(value As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object))
            _CommandFilterRemoveElement = value
        End Set
    End Property
#End Region

#Region "Methods"
    Public Sub New(ds As TORTERIO.XMLStructure.TORTERIODataSource)
        ' Stored first because the loads triggered later by the RgId setter read it.
        m_ds = ds

        ' LoadFilters copies CommandFilterRemoveElement into every filter row, so the commands
        ' must exist before RgId is first assigned.
        CommandOK = New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnOK)
        CommandAbort = New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnAbort)

        CommandApplyFilter = New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnApplyFilter)
        CommandAddFilterRootElement = New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnAddFilterRootElement)
        CommandAddFilterDOXElement = New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnAddFilterDOXElement)
        CommandFilterRemoveElement = New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnRemoveFilterElement)
        CommandDeleteHistElements = New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnDeleteRGElements)

        ' Preselects the first application space in the dictionary's enumeration order; with none,
        ' SelectedAppSpace stays Nothing.
        If AppSpaces IsNot Nothing Then SelectedAppSpace = AppSpaces(0)
    End Sub

    Private Sub LoadFilterAndElements()
        LoadRGElements()
        LoadFilters()
    End Sub

    Private Sub OnOK(param As Object)
        ' The flag is set before the OK event is raised so that it is already in place when the
        ' event's handlers run.
        Me.m_CloseOnOK = True
        RaiseOKEvent(Me, EventArgs.Empty)
    End Sub
    Private Sub OnAbort(param As Object)
        RaiseCancelEvent(Me, EventArgs.Empty)
    End Sub

    Private Sub OnAddFilterRootElement(param As Object)
        Dim fd As FDialogContainer = FDialogContainer.CreateDialog(New ucFMSTreeSelector(), "Elementfilter bearbeiten...")
        ' The OBJID element data of the current record is handed to the tree selector as its
        ' RKV_ID starting point.
        Dim RootID As String = DBLayer.SelectElementDaten(Of String)(m_ds, m_RgId, "OBJID")
        If TypeOf fd.Control Is ucFMSTreeSelector Then
            DirectCast(fd.Control, ucFMSTreeSelector).RKV_ID = RootID
        End If
        If fd.ShowDialog() = DialogResult.OK Then
            Dim sel As ucFMSTreeSelector = DirectCast(fd.Control, ucFMSTreeSelector)
            For Each SelNode As TORTERIO.BLL.FmsTreeNodes.cFMSTreeNode In sel.SelectedNodes.Values
                ' A node is inserted only if its RKVId is not yet in m_FilterListRKV, which
                ' requires that LoadFilters has already run through the RgId setter. The table is
                ' not reloaded inside the loop, so the check sees only the filters that existed
                ' before the dialog opened.
                Dim dExisting As DataRow() = m_FilterListRKV.Select("RKV_ID='" + SelNode.RKVId + "'")
                If dExisting Is Nothing OrElse dExisting.Length = 0 Then DBLayer.InsertRGElementFilter(m_ds, m_RgId, SelNode.ID, SelNode.ClassId, SelNode.RKVId, 49)
            Next
            ' Reloads once after all inserts so the merged list shows the new rows.
            LoadFilters()
        End If
    End Sub
    Private Sub OnAddFilterDOXElement(param As Object)
        Try
            If Infrastructure.AppSpaces.Count > 0 Then

                ' Uses the Unity container of the selected application space, or that of the first
                ' space when none is selected.
                Dim container As Microsoft.Practices.Unity.UnityContainer = If(Me.SelectedAppSpace Is Nothing, Infrastructure.AppSpaces.First().Value.UnityContainer, Me.SelectedAppSpace.UnityContainer)
                Using fd As DOX.Framework.Core.FDialog = DOX.Framework.Core.FDialog.CreateDialog(Of ElementSelector, ElementSelectorViewModel)("Element auswählen...", container, True)
                    Dim vm As ElementSelectorViewModel = DirectCast(fd.UIPart, ElementSelector).ViewModel
                    ' With a space already chosen in this dialog, the selector is locked to it so
                    ' the picked elements come from that same space.
                    If Me.SelectedAppSpace IsNot Nothing Then
                        vm.SelectedAppSpace = Me.SelectedAppSpace
                        vm.IsAppSpaceSelectEnabled = False
                    End If
                    If fd.ShowDialog() = True Then
                        Dim selVM As ElementSelectorViewModel = DirectCast(fd.UIPart.ViewModel, ElementSelectorViewModel)
                        ' An empty selection only shows a message; nothing is inserted and the
                        ' filters are not reloaded.
                        If selVM.SelectedNodes Is Nothing OrElse selVM.SelectedNodes.Count = 0 Then
                            MsgBox("Es wurden keine Elemente gewählt.", MsgBoxStyle.Information)
                        Else
                            For Each cur As PIDXNode In selVM.SelectedNodes.Values
                                ' Each selected node becomes one DOX filter entry keyed by its HID
                                ' string and its element type.
                                DBLayer.InsertRGElementFilterDOX(m_ds, m_RgId, cur.HID.ToString, cur.PIDXElement.TypeId, True)
                            Next
                            LoadFilters()
                        End If
                    End If
                End Using
            Else
                MsgBox("Es stehen leider keine Applikationsbereiche zur Auswahl.", MsgBoxStyle.Information)
            End If
        Catch ex As Exception
            TORTERIO.LogHandler.ShowError(GetType(CompanySelector), "Fehler beim auswählen der Firma.", ex)
        End Try
    End Sub
    Private Sub OnRemoveFilterElement(param As Object)
        Dim RowView As DataRowView = DirectCast(param, DataRowView)
        ' Any row whose table has an HID column is treated as a DOX filter and deleted by HID and
        ' m_RgId; any other row is deleted by its ID alone.
        If RowView.Row.Table.Columns.Contains("HID") Then
            DBLayer.DeleteRGElementFilterDOX(m_ds, RowView("HID"), m_RgId)
        Else
            DBLayer.DeleteRGElementFilter(m_ds, RowView("ID"))
        End If
        ' Delete followed by AcceptChanges removes the row from its table at once; LoadFilters
        ' then rebuilds the list from the data source anyway.
        RowView.Row.Delete()
        RowView.Row.Table.AcceptChanges()
        LoadFilters()
    End Sub

    Private Sub LoadFilters()
        ' Both tables are fetched anew on every call, so the rows placed into FilterList always
        ' belong to the latest fetched tables.
        m_FilterListRKV = DBLayer.SelectRGElementFilter(m_ds, m_RgId)
        m_FilterListDOX = DBLayer.SelectRGElementFilterDOX(m_ds, m_RgId)
        m_FilterList.Clear()
        ' The two helper columns are added only when FILTER_TYP is missing, because adding an
        ' existing column name throws; FILTER_REMOVE_COMMAND is checked through FILTER_TYP, since
        ' the two are always added together here.
        If m_FilterListRKV.Columns.Contains("FILTER_TYP") = False Then
            m_FilterListRKV.Columns.Add("FILTER_TYP", GetType(String))
            m_FilterListRKV.Columns.Add("FILTER_REMOVE_COMMAND", GetType(System.Windows.Input.ICommand))
        End If
        If m_FilterListDOX.Columns.Contains("FILTER_TYP") = False Then
            m_FilterListDOX.Columns.Add("FILTER_TYP", GetType(String))
            m_FilterListDOX.Columns.Add("FILTER_REMOVE_COMMAND", GetType(System.Windows.Input.ICommand))
        End If
        ' Each row is tagged with its origin and given the remove command, so a row template can
        ' bind the command and pass the row itself, which OnRemoveFilterElement casts to
        ' DataRowView. RKV rows come first in the merged list, then DOX rows.
        For Each cur In m_FilterListRKV.DefaultView
            cur("FILTER_TYP") = "RKV"
            cur("FILTER_REMOVE_COMMAND") = CommandFilterRemoveElement
            m_FilterList.Add(cur)
        Next
        For Each cur In m_FilterListDOX.DefaultView
            cur("FILTER_TYP") = "DOX"
            cur("FILTER_REMOVE_COMMAND") = CommandFilterRemoveElement
            m_FilterList.Add(cur)
        Next
        ' Raised in addition to the collection's own change events from Clear and Add.
        Me.OnPropertyChanged("FilterList")
    End Sub
    Private Sub OnApplyFilter(param As Object)
        Try
            Dim vw As EditRGElements = Nothing
            ' The view is disabled for the duration of the operation and re-enabled in the second
            ' function below; a view of any other type is left untouched.
            If Me.View IsNot Nothing AndAlso TypeOf Me.View Is EditRGElements Then vw = DirectCast(Me.View, EditRGElements)
            If vw IsNot Nothing Then vw.IsEnabled = False
            Dim progress As TORTERIO.WProgress = TORTERIO.WProgress.ShowProgress("Element werden übernommen.")
            ' The first function does the work; the second receives the finished task, checks
            ' IsFaulted itself, closes the progress window, re-enables the view, reports the
            ' result and reloads the element list.
            m_TaskApplyFilter = TORTERIO.BLL.TaskHelper(Of Object).Create(
                Function(token As System.Threading.CancellationToken)
                    ' Filters are applied first, then FillRaumdaten runs with both m_RgId and
                    ' m_RgAbschnId, so RgAbschnId should be set before this command is used.
                    DBLayer.ApplyElementFilter(m_ds, m_RgId)
                    DBLayer.FillRaumdaten(m_RgId, m_RgAbschnId)
                    Return Nothing
                End Function,
                Function(task As Threading.Tasks.Task(Of Object))
                    progress.Close()
                    If vw IsNot Nothing Then vw.IsEnabled = True
                    If task.IsFaulted Then
                        ' task.Exception is an AggregateException; its InnerException is reported
                        ' as the actual error.
                        TORTERIO.LogHandler.ShowError(GetType(EditRGElementsViewModel), "Fehler beim anwenden des Elementsfilters." & vbNewLine & task.Exception.InnerException.Message, task.Exception.InnerException)
                    Else
                        MsgBox("Elemente wurden erfolgreich übernommen.", MsgBoxStyle.Information)
                    End If
                    ' The element list is reloaded after both success and failure.
                    LoadRGElements()
                    Return Nothing
                End Function)
        Catch ex As Exception
            ' Catches exceptions thrown by this method's own statements; failures inside the work
            ' function reach the second function through task.IsFaulted.
            TORTERIO.LogHandler.ShowError(GetType(EditRGElementsViewModel), "Fehler beim anwenden des Elementsfilters." & vbNewLine & ex.Message, ex)
        End Try
    End Sub
    Private Sub LoadRGElements()

        Try
            ' Element history rows and their data rows are fetched separately and joined below on
            ' RG_EL_HIST_ID.
            Dim DTRGElements As DataTable = DBLayer.SelectElementHistorie(m_ds, m_RgId)
            Dim DTRGElementDaten As DataTable = DBLayer.SelectElementDatenHistorie(m_ds, m_RgId)
            ' Output table with three string columns, built fresh on every load.
            Dim DTRGElementsOutput As New DataTable
            DTRGElementsOutput.Columns.Add("EL_TYP_NAME", GetType(String))
            DTRGElementsOutput.Columns.Add("EL_ID", GetType(String))
            DTRGElementsOutput.Columns.Add("EL_INFO", GetType(String))
            For Each RowElement As DataRow In DTRGElements.Rows
                Dim drElement As DataRow = DTRGElementsOutput.NewRow
                drElement.Item("EL_TYP_NAME") = DBLayer.RGElementTypeToDisplayName(RowElement("EL_TYP_ID"))
                Dim DaRows() As DataRow = DTRGElementDaten.Select("RG_EL_HIST_ID='" + RowElement("RG_EL_HIST_ID").ToString + "'")
                ' EL_ID depends on the element type: an RKV element shows its own EL_ID, an FMS
                ' class shows the value of its first data row, and the two DOX types show fixed
                ' labels. Any other type, and an FMS class without data rows, leaves EL_ID as
                ' DBNull.
                Select Case CType(RowElement("EL_TYP_ID"), DBLayer.RGElementType)
                    Case DBLayer.RGElementType.RKVElem
                        drElement("EL_ID") = RowElement("EL_ID")
                    Case DBLayer.RGElementType.FMSClass
                        If DaRows.Length > 0 Then drElement("EL_ID") = DaRows(0).Item("EL_DATEN_WERT")
                    Case DBLayer.RGElementType.DOXElem
                        drElement("EL_ID") = "Element"
                    Case DBLayer.RGElementType.DOXMT
                        drElement("EL_ID") = "Wartung / Prüfung"
                End Select
                ' Jetzt ElementDaten in einen String stecken und ins EL_INFO-Feld schreiben
                Dim strElementInfo As String = ""
                If DaRows.Length > 0 Then
                    For Each DaRow As DataRow In DaRows
                        ' Each data row adds "name: value " using EL_DATEN_ANZ_NAME, or
                        ' EL_DATEN_NAME when that is empty or DBNull, since ToString of DBNull
                        ' gives an empty string. Example: rows (ANZ_NAME empty, NAME Farbe, WERT
                        ' rot) and (ANZ_NAME Höhe, WERT 2) give "Farbe: rot Höhe: 2 " with a
                        ' trailing space.
                        strElementInfo &= If(DaRow.Item("EL_DATEN_ANZ_NAME").ToString = String.Empty, DaRow.Item("EL_DATEN_NAME"), DaRow.Item("EL_DATEN_ANZ_NAME"))
                        strElementInfo &= ": " & DaRow.Item("EL_DATEN_WERT") & " "
                    Next
                End If
                drElement("EL_INFO") = strElementInfo
                DTRGElementsOutput.Rows.Add(drElement)
            Next
            ' The view is published first and then sorted by EL_ID; on an exception the previous
            ' view stays in place.
            CurrentRGElements = DTRGElementsOutput.DefaultView
            CurrentRGElements.Sort = "EL_ID"
        Catch ex As Exception
            TORTERIO.LogHandler.ShowError(GetType(EditRGElementsViewModel), "Fehler beim laden der Elemente." & vbNewLine & ex.Message, ex)
        End Try

    End Sub

    Private Sub OnDeleteRGElements()
        Try
            ' Nothing is deleted unless the user answers Yes.
            If MsgBox("Wollen Sie die Elemente sicher Löschen?", MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                DBLayer.DeleteRGElemente(m_ds, m_RgId)
                ' The local rows are cleared directly instead of reloading; this needs
                ' CurrentRGElements to hold a view from an earlier successful load.
                CurrentRGElements.Table.Rows.Clear()
            End If
        Catch ex As Exception
            TORTERIO.LogHandler.ShowError(GetType(EditRGElementsViewModel), "Fehler beim Löschen der Elemente." & vbNewLine & ex.Message, ex)
        End Try

    End Sub
#End Region
End Class
