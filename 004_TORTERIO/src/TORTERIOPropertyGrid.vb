' Wraps a PropertyGridEx that fills the control and turns its PropertyValueChanged event into two
' events of its own, each carrying the property name, old value and new value. At construction
' each grid registers itself by name in a shared dictionary, so other code can reach it through
' Instance. When the changed descriptor is a cTORTERIOProperty, its OldValue is copied into the
' event arguments. A PropertyValueChangedExternal subscriber is notified first and can set Handled
' to stop PropertyValueChanged. IsMarkupActive calls the RefreshProperties callback on every
' assignment.
Imports TORTERIO.ReportEngine.cTORTERIOProperty

Public Class TORTERIOPropertyGrid

#Region "Variables"

    Private m_PropertyGrid As New PropertyGridEx.PropertyGridEx

    ''' <summary>
    ''' Shared across the process. A name points to the grid most recently registered under it.
    ''' </summary>
    Private Shared m_Instances As New Dictionary(Of String, TORTERIOPropertyGrid)

    Private m_IsMarkupActive As Boolean

#End Region

#Region "Properties"

    ReadOnly Property PropertyGrid() As PropertyGridEx.PropertyGridEx
        Get
            Return Me.m_PropertyGrid
        End Get
    End Property

    Public Property SelectedObject() As Object
        Get
            Return Me.m_PropertyGrid.SelectedObject
        End Get
        Set(value As Object)
            Me.m_PropertyGrid.SelectedObject = value
        End Set
    End Property

    ''' <summary>
    ''' Each read builds a new, empty collection, and the grid keeps none of it.
    ''' </summary>
    Public ReadOnly Property EditorDefinitions As Microsoft.Windows.Controls.PropertyGrid.EditorDefinitionCollection
        Get
            Return New Microsoft.Windows.Controls.PropertyGrid.EditorDefinitionCollection()
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for a name that was never registered, instead of throwing as the dictionary
    ''' indexer would.
    ''' </summary>
    Public Shared ReadOnly Property Instance(ByVal Name As String) As TORTERIOPropertyGrid

        Get
            If m_Instances.ContainsKey(Name) Then
                Return m_Instances(Name)
            Else
                Return Nothing
            End If
        End Get
    End Property

#End Region

#Region "Properties"

    Public Property IsMarkupActive() As Boolean

        Get
            Return Me.m_IsMarkupActive
        End Get
        Set(ByVal value As Boolean)
            Me.m_IsMarkupActive = value

            ' The callback runs on every assignment, even when the value does not change; with no
            ' callback set, the flag is only stored.
            If Not Me.RefreshProperties Is Nothing Then
                Me.RefreshProperties.Invoke()
            End If
        End Set
    End Property

    Public Property RefreshProperties As Action

#End Region

#Region "Construktor"

    Public Sub New(ByVal Name As String)

        Me.InitializeComponent()

        'Eindeutigen Namen übernehmen
        Me.Name = Name

        'wegen der dauerhaften Anzeige des DropDowns auch noch die ganzen dynamischen Controls entfernen
        Me.Controls.Clear()

        m_PropertyGrid.Dock = DockStyle.Fill
        ' After the clear, the docked grid is the only child control and takes the whole client
        ' area.
        Me.Controls.Add(m_PropertyGrid)

        'Instanz Dictionary anlegen und übernehmen
        If Not m_Instances.ContainsKey(Name) Then
            m_Instances.Add(Name, Me)
        Else
            ' If the name is already registered, this instance replaces the earlier one.
            m_Instances(Name) = Me
        End If

        ' Routes every value change in the inner grid through the handler below, which raises this
        ' class's own events.
        AddHandler m_PropertyGrid.PropertyValueChanged, AddressOf m_PropertyGrid_PropertyValueChanged

    End Sub

#End Region

#Region "Event"

    Public Class TORTERIOPropertyValueChangedEventArgs

        Property PropertyName() As String
        Property OldValue() As Object
        Property NewValue() As Object
        ''' <summary>
        ''' Starts False; a PropertyValueChangedExternal handler sets it to True to suppress
        ''' PropertyValueChanged.
        ''' </summary>
        Property Handled() As Boolean = False

        Sub New(ByVal PropertyName As String, ByVal NewValue As Object)
            Me.PropertyName = PropertyName
            Me.NewValue = NewValue
        End Sub

        Sub New(ByVal PropertyName As String, ByVal OldValue As Object, ByVal NewValue As Object)
            Me.PropertyName = PropertyName
            Me.OldValue = OldValue
            Me.NewValue = NewValue
        End Sub

    End Class

    Public Delegate Sub PropertyValueChangedEventHandler(sender As Object, e As TORTERIOPropertyValueChangedEventArgs)
    Public Shadows Event PropertyValueChanged As PropertyValueChangedEventHandler
    Public Delegate Sub PropertyValueChangedExternalEventHandler(sender As Object, e As TORTERIOPropertyValueChangedEventArgs)
    Public Shadows Event PropertyValueChangedExternal As PropertyValueChangedExternalEventHandler

    Private Sub m_PropertyGrid_PropertyValueChanged(ByVal sender As Object, ByVal e As Windows.Forms.PropertyValueChangedEventArgs)

        Dim Prop As System.ComponentModel.PropertyDescriptor
        Dim OldValue As Object = Nothing

        Prop = e.ChangedItem.PropertyDescriptor
        ' Only descriptors whose type name is cTORTERIOProperty supply an old value, read
        ' late-bound. For all others OldValue stays Nothing.
        If Not Prop Is Nothing AndAlso Prop.GetType.Name = "cTORTERIOProperty" Then
            OldValue = CObj(Prop).OldValue
        End If

        Dim EventArgs As New TORTERIOPropertyValueChangedEventArgs(e.ChangedItem.PropertyDescriptor.Name, OldValue, e.ChangedItem.Value)

        If Not EventArgs.Handled Then
            RaiseEvent PropertyValueChangedExternal(sender, EventArgs)
        End If

        ' Both events receive the same arguments object, so this check sees a Handled flag set by
        ' an external subscriber. If that handler sets it to True, PropertyValueChanged never
        ' fires for that change.
        If Not EventArgs.Handled Then
            RaiseEvent PropertyValueChanged(sender, EventArgs)
        End If

    End Sub

#End Region

End Class
