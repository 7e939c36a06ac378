' Hosts the template configuration tree and works out which tree nodes a chosen Bewertungsart
' assigns a template to. When the control loads, it takes its view model from the first
' application space's Unity container. One shared Bewertungsart id is set through
' SetBewertungsart, and its shared event makes every subscribed node reload its AssignType from
' the database. IsAssigned then carries an assignment from a node down to its descendants. Child
' building also adds one leaf node for each type-assigned definition of the element's type.
Imports DOX.Framework.Core
Imports DOX.Framework.Core.UI
Imports System.ComponentModel
Imports Microsoft.Practices.Unity
Imports System.Runtime.CompilerServices
Imports TORTERIO.Wpf.Controls.VTreeView
Imports TORTERIO.XMLStructure
Imports System.Linq
Public Class TemplateConfig


    Private Sub TemplateConfig_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        ' Binds only once, because later Loaded events find a ViewModel already set, and only when
        ' at least one application space exists.
        If trvTemplates.ViewModel Is Nothing AndAlso Infrastructure.AppSpaces IsNot Nothing AndAlso Infrastructure.AppSpaces.Count > 0 Then
            ' The view model is resolved from the container of whichever application space comes
            ' first in the Values collection.
            Dim vm As Begehung.Core.TemplateConfigViewModel = Infrastructure.AppSpaces.Values(0).UnityContainer.Resolve(Of Begehung.Core.TemplateConfigViewModel)()
            AddHandler vm.PropertyChanged, AddressOf OnViewModelPropertyChanged
            trvTemplates.ViewModel = vm
            Me.DataContext = vm
        End If

    End Sub

    Private Sub OnViewModelPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        If e.PropertyName.ToLower() = "SelectedBewertungsart".ToLower() Then

        End If
    End Sub

End Class

Public Class TemplateConfigTreeNode
    Inherits PIDXNode
#Region "Events"
    Public Shared Event BewertungsartChanged()
#End Region

#Region "Properties"

    ''' <summary>
    ''' MTTreeNode sets this to Collapsed so that definition leaves hide the assign control.
    ''' </summary>
    Public Property ChangeAssignVisibility As System.Windows.Visibility = Windows.Visibility.Visible

    ''' <summary>
    ''' The numeric values must match the XID values that LoadAssignType reads from the template
    ''' assign table.
    ''' </summary>
    Public Enum TemplateAssignType
        None = 0
        [Element] = 100
        [Children] = 120
        [SubTree] = 130
    End Enum

    Private m_AssignType As TemplateAssignType = TemplateAssignType.None

    Public Property AssignType As TemplateAssignType
        Get
            Return m_AssignType
        End Get
        Set(value As TemplateAssignType)
            m_AssignType = value
            OnPropertyChanged("AssignType")
        End Set
    End Property

    ''' <summary>
    ''' A single shared value used by every node, so one call to SetBewertungsart retargets the
    ''' whole tree.
    ''' </summary>
    Private Shared RG_BEWERTUNGSART_ID As Integer


#End Region

    ''' <summary>
    ''' Every node subscribed to the shared event reloads its AssignType, and an id of zero or below
    ''' resets those nodes to None.
    ''' </summary>
    Public Shared Sub SetBewertungsart(ByVal RG_BEWERTUNGSART_ID As Integer)
        TemplateConfigTreeNode.RG_BEWERTUNGSART_ID = RG_BEWERTUNGSART_ID
        RaiseEvent BewertungsartChanged()
    End Sub

    Public Sub New(ByVal parent As TreeNode)
        MyBase.New(parent)

    End Sub

    Public Sub New(ByVal Entry As PIDXEntry, ByVal parent As TORTERIO.Wpf.Controls.VTreeView.TreeNode, ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource, ByVal appSpace As ApplicationSpace, ByVal lazyLoading As Boolean)
        MyBase.New(Entry, parent, ds, appSpace, lazyLoading)
        ' Before any Bewertungsart has been chosen, a new node keeps None and waits for the event
        ' to load its assignment.
        If RG_BEWERTUNGSART_ID > 0 Then
            LoadAssignType()
        End If
    End Sub

    ''' <summary>
    ''' Lädt den AssignType des Elements nach der Bewertungsart
    ''' </summary>
    Friend Sub LoadAssignType()
        If RG_BEWERTUNGSART_ID > 0 AndAlso PIDXElement IsNot Nothing Then
            ' Only the first returned row counts, and its XID is stored directly as the enum
            ' value.
            Dim l As DataTable = DBLayer.SelectTemplateAssign(m_ds, RG_BEWERTUNGSART_ID, HID)
            If l.Rows.Count > 0 Then
                AssignType = CInt(l.Rows(0)("XID"))
            Else
                AssignType = TemplateAssignType.None
            End If
        Else
            AssignType = TemplateAssignType.None
        End If
    End Sub

    Public Function IsParent() As Boolean
        ' True for the top node of an assigned run, meaning its parent is missing or not assigned;
        ' the parent is cast to TemplateConfigTreeNode for this check.
        Return IsAssigned() AndAlso (Parent Is Nothing OrElse Not CType(Parent, TemplateConfigTreeNode).IsAssigned)
    End Function

    Public Overrides Sub UpdateChildren()
        UpdateChildrenGeneric(Of TemplateConfigTreeNode)()
    End Sub

    ''' <summary>
    ''' Entscheidet ob ein richtiger Assign vorliegt
    ''' </summary>
    Public Function IsAssigned() As Boolean
        If Me.AssignType = TemplateAssignType.SubTree _
            OrElse Me.AssignType = TemplateAssignType.Element Then
            Return True
        Else
            ' Children and SubTree keep passing the assignment down level by level, while Element
            ' stops it: if a node is Element, its child gets False because the parent's type is
            ' Element, and the grandchild gets False because its parent is not assigned.
            If Not Parent Is Nothing AndAlso TypeOf Parent Is TemplateConfigTreeNode Then
                With CType(Parent, TemplateConfigTreeNode)
                    Return .AssignType = TemplateAssignType.Children _
                        OrElse .AssignType = TemplateAssignType.SubTree _
                        OrElse (.IsAssigned AndAlso Not .AssignType = TemplateAssignType.Element)
                End With
            End If
            Return False
        End If
    End Function

    ''' <summary>
    ''' Handles on a shared event subscribes every instance, so each node has to be released
    ''' explicitly through ReleaseBewertungsart.
    ''' </summary>
    Private Sub TemplateConfigTreeNode_BewertungsartChanged() Handles MyClass.BewertungsartChanged
        LoadAssignType()
    End Sub

    ''' <summary>
    ''' Takes this node and its loaded children off the shared BewertungsartChanged event when the
    ''' tree drops them, so dropped nodes are neither kept alive nor reloaded.
    ''' </summary>
    Friend Sub ReleaseBewertungsart()
        RemoveHandler BewertungsartChanged, AddressOf TemplateConfigTreeNode_BewertungsartChanged
        If m_Children IsNot Nothing Then
            For Each child As TemplateConfigTreeNode In m_Children.OfType(Of TemplateConfigTreeNode)()
                child.ReleaseBewertungsart()
            Next
        End If
    End Sub

    Protected Overrides Sub UpdateChildrenGeneric(Of T As TreeNode)()
        MyBase.UpdateChildrenGeneric(Of T)()
        ' Guards against a base implementation that leaves m_Children unset, so definition nodes
        ' can still be appended.
        If m_Children Is Nothing Then
            m_Children = New List(Of TreeNode)
        End If

        If Not m_Children Is Nothing Then
            For Each ItemTypeRow As DataRow In DOX.Framework.Core.ModuleLayers.WI.DBLayerWI.SelectTypeAssignedDefinitions(m_ds, PIDXElement.TypeId).Rows
                ' The arguments match the Guid, Guid, Guid, String, parent constructor of
                ' TemplateConfigMTTreeNode, and the display name is NUMBER, NAME and COMMENT
                ' joined by spaces.
                Dim node As Object = Activator.CreateInstance(GetType(TemplateConfigMTTreeNode), New Object() {ItemTypeRow("ASSIGN_UID"), ItemTypeRow("DEF_UID"), ItemTypeRow("TYPE_UID"), ItemTypeRow.Item("NUMBER") & " " & ItemTypeRow.Item("NAME") & " " & ItemTypeRow.Item("COMMENT"), Me})
                m_Children.Add(node)
            Next
        End If
        ' Raised after the definition nodes are added, so the bound tree picks up the complete
        ' child list.
        OnPropertyChanged("HasChildren")
        OnPropertyChanged("Children")
    End Sub


End Class

Public Class TemplateConfigMTTreeNode
    Inherits TemplateConfigTreeNode

    Public Property AssignUID As Guid
    Public Property DefUID As Guid
    Public Property TypeUID As Guid

    Private _Visibility As System.Windows.Visibility = Windows.Visibility.Visible

    Public ReadOnly Property Visibility As System.Windows.Visibility
        Get
            Return _Visibility
        End Get
    End Property

    ''' <summary>
    ''' Uses the parent-only base constructor, so no AssignType is loaded at construction time.
    ''' </summary>
    Public Sub New(ByVal AssignUID As Guid, ByVal DefUID As Guid, ByVal TypeUID As Guid, ByVal Name As String, ByVal Parent As TemplateConfigTreeNode)
        MyBase.New(Parent)
        Me.AssignUID = AssignUID
        Me.DefUID = DefUID
        Me.TypeUID = TypeUID
        Me.Name = Name
        Me.ChangeAssignVisibility = Windows.Visibility.Collapsed
    End Sub


    ''' <summary>
    ''' Definition nodes are leaves, so these empty overrides stop any children from being built
    ''' under them.
    ''' </summary>
    Public Overrides Sub UpdateChildren()

    End Sub

    Protected Overrides Sub UpdateChildrenGeneric(Of T As TreeNode)()

    End Sub

End Class
