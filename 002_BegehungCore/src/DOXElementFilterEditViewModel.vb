' Edits the element filters stored for one RgId: checking or unchecking a node in the embedded
' tree writes the filter row to the database at once through DBLayer, and assigning RgId reloads
' those rows and pushes them back into the tree as its checked nodes. The constructor resolves the
' tree view model, subscribes to its check changes, loads initial data and binds the dialog
' commands. m_RgId is shared state between the reload path and the check handler, so RgId has to
' be assigned before the user checks nodes, or rows are written against whatever id the field
' still holds.
Imports DOX.Framework.Core
Imports TORTERIO.XMLStructure
Imports Microsoft.VisualBasic
Imports System.Windows.Controls
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Unity
Imports DOX.Framework.Core.Interfaces
Imports TORTERIO.BLL.FMBegehung
Imports TORTERIO.BLL.FMBegehung.Interfaces
Imports LinqToXSD.XSDLinqTypes
Imports TORTERIO.Wpf.Controls.VTreeView

Public Class DOXElementFilterEditViewModel
    Inherits DialogViewModel

    ''' <summary>
    ''' Backing field read directly by FillInitData and the check handler; it stays Guid.Empty until
    ''' RgId is assigned.
    ''' </summary>
    Private m_RgId As Guid
    ''' <summary>
    ''' -1 means no element type has been chosen; OnAddFilter tests for exactly this value.
    ''' </summary>
    Private m_SelectedObjectType As Integer = -1
    Public Property ElementTypes As DataView  'Tabelle oder BO
    Public Property SelectedElementType() As Integer
        Get
            Return m_SelectedObjectType
        End Get
        Set(ByVal value As Integer)
            m_SelectedObjectType = value
            OnPropertyChanged("SelectedElementType")
        End Set
    End Property

    Public Property HIDFilter As String
    Public Property HIDScopeFilter As Integer
    Public Property FilterElements As System.Data.DataView
    Public Property SelectedFilter() As System.Data.DataRowView
    Public Property SelectedTabItem As Control
    Public Property ButtonName As String

    Public Property RgId As System.Guid
        Get
            Return m_RgId
        End Get
        Set(ByVal value As System.Guid)
            m_RgId = value
            ' Each assignment reloads the rows and re-syncs the tree, even when the same id is
            ' assigned again.
            RefreshFilterList(True)
        End Set
    End Property

    Public Property CommandOK() As DelegateCommand(Of Object)
    Public Property CommandAbort() As DelegateCommand(Of Object)
    Public Property CommandAddFilter() As DelegateCommand(Of Object)
    Public Property CommandRemoveFilter() As DelegateCommand(Of Object)
    Public Property CommandShowFilterList() As DelegateCommand(Of Object)
    Public Property SelectionTreeViewModel() As DOXElementTreeViewModel

    Sub New(ByVal eventaggregator As Microsoft.Practices.Prism.Events.IEventAggregator, ByVal appSpace As DOX.Framework.Core.ApplicationSpace, ByVal container As Microsoft.Practices.Unity.IUnityContainer, ByVal ds As TORTERIODataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)

        ' The handler is attached before FillInitData runs, so it is already in place when the
        ' initial checked nodes are handed to the tree.
        Me.SelectionTreeViewModel = m_Container.Resolve(Of DOXElementTreeViewModel)()
        AddHandler Me.SelectionTreeViewModel.CheckedNodesChanged, AddressOf OnHIDFilter_CheckedNodesChanged

        ' At this point m_RgId still holds its default Guid.Empty, so the query runs with that id;
        ' the real rows arrive once RgId is set.
        FillInitData()

        ButtonName = "Hinzufügen"

        Me.CommandOK = New DelegateCommand(Of Object)(AddressOf OnOK)
        Me.CommandAbort = New DelegateCommand(Of Object)(AddressOf OnAbort)
        Me.CommandAddFilter = New DelegateCommand(Of Object)(AddressOf OnAddFilter)
        ' Removal is enabled only while SelectedFilter is set, as evaluated whenever the command's
        ' CanExecute is queried.
        Me.CommandRemoveFilter = New DelegateCommand(Of Object)(AddressOf OnRemoveFilter, AddressOf OnCanRemoveFilter)

        Me.CommandShowFilterList = New DelegateCommand(Of Object)(AddressOf OnShowReferenceFilterList)
    End Sub

    Private Sub FillInitData()
        Dim dt As DataTable = DBLayer.SelectRGElementFilterDOX(m_ds, m_RgId)

        If Not dt Is Nothing Then
            Me.SelectionTreeViewModel.SetCheckedNodes(dt.DefaultView)
        End If
    End Sub

    ''' <summary>
    ''' Replaces FilterElements with the DefaultView of a freshly loaded table, and raises the
    ''' change notification last so bindings see the new view.
    ''' </summary>
    Private Sub RefreshFilterList(Optional SetCheckedNodes As Boolean = False)
        Me.FilterElements = DBLayer.SelectRGElementFilterDOX(m_ds, Me.RgId).DefaultView

        If SetCheckedNodes Then
            ' A separate view with empty filter and sort over the current rows gives the tree
            ' every row, whatever filtering or sorting is applied to FilterElements.
            Dim dv As New DataView(Me.FilterElements.Table, "", "", DataViewRowState.CurrentRows)
            Me.SelectionTreeViewModel.SetCheckedNodes(dv)
        End If

        OnPropertyChanged("FilterElements")
    End Sub

    Private Sub OnOK(ByVal param As Object)
        ' The base flags are set before the OK event is raised, so listeners read a true result
        ' and the close-on-OK request.
        MyBase.m_DialogResult = True
        MyBase.m_CloseOnOK = True
        MyBase.RaiseOKEvent(Me, EventArgs.Empty)
    End Sub

    Private Sub OnAbort(ByVal param As Object)
    End Sub

    Private Sub OnAddFilter(ByVal param As Object)
        ' Tag is compared as a string; a tab whose Tag matches neither case skips validation
        ' entirely.
        Select Case Me.SelectedTabItem.Tag
            Case "ELEMTYP"
                If Me.SelectedElementType = -1 Then
                    MsgBox("Bitte wählen Sie zuerst einen Elementtyp aus.", MsgBoxStyle.Exclamation, "Filter anlegen...")
                End If

            Case "HID"
                If Me.HIDFilter = String.Empty Then
                    MsgBox("Bitte füllen Sie zuerst den Schlüssel aus.", MsgBoxStyle.Exclamation, "Filter anlegen...")
                End If
        End Select

        ' The reload runs whether or not a validation message was shown.
        RefreshFilterList(False)
    End Sub

    Private Sub OnRemoveFilter(ByVal param As Object)
        Try
            ' Only a Yes answer reloads the list; any exception ends up in the user-visible error
            ' dialog.
            If MsgBox("Wollen Sie den Filtereintrag wirklich löschen?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Filter löschen...") = MsgBoxResult.Yes Then
                RefreshFilterList(False)
            End If
        Catch ex As Exception
            TORTERIO.LogHandler.ShowError(GetType(DOXElementFilterEditViewModel), "Fehler beim löschen des Filtereintrags.", ex)
        End Try
    End Sub

    Private Function OnCanRemoveFilter(ByVal param As Object) As Boolean
        Return Not SelectedFilter Is Nothing
    End Function

    ''' <summary>
    ''' A checked node inserts a filter row with the node's HID as text and its type id; an
    ''' unchecked node deletes the row by HID and RgId. A node that is not a PIDXNode fails the
    ''' cast, and that error is only logged, not shown.
    ''' </summary>
    Private Sub OnHIDFilter_CheckedNodesChanged(ByVal sender As Object, ByVal e As IsCheckedChangedEventArgs)
        Try
            Dim node As PIDXNode = CType(e.TreeNode, PIDXNode)

            If e.TreeNode.IsChecked Then

                DBLayer.InsertRGElementFilterDOX(m_ds, m_RgId, node.PIDXElement.HID.ToString, node.PIDXElement.TypeId, True)
            Else
                DBLayer.DeleteRGElementFilterDOX(m_ds, node.PIDXElement.HID.ToString, m_RgId)
            End If
        Catch ex As Exception
            TORTERIO.LogHandler.LogError(GetType(DOXElementFilterEditViewModel), "OnTreeNodeIsChekcedChanged", ex)
        End Try
    End Sub

    Private Sub OnShowReferenceFilterList(ByVal param As Object)

    End Sub
End Class
