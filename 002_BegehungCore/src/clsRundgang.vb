' Builds the view-model for a WPF tree of tours (Rundgang) and their elements, plus a grid column
' that can be hidden and a set of localization key constants. RundgangBase nodes keep their
' children in Items and show them through SortedItems, sorted by Sort. Each node computes
' IsVisible from its own flags, from filter switches kept in shared fields, and from the
' visibility of its children. Changing any filter switch raises the shared UpdateVisibility event.
' Every subscribed node answers it by raising PropertyChanged for IsVisible and Header, so one
' setter call refreshes the whole tree. HideableGridViewColumn hides a column by forcing its Width
' to zero and brings back the saved width when it is shown again.
Imports TORTERIO.BLL
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media

''' <summary>
''' GridViewColumn has no visibility of its own, so this column is hidden by setting Width to 0 and
''' holding it there while Visibility is Hidden or Collapsed.
''' </summary>
Public Class HideableGridViewColumn
    Inherits GridViewColumn

#Region "DependencyProperty Visibility"
    Public Shared ReadOnly VisibilityProperty As DependencyProperty =
        DependencyProperty.Register("Visibility", GetType(Visibility), GetType(HideableGridViewColumn), New UIPropertyMetadata(Visibility.Visible, AddressOf OnVisibiliyChanged))
    ''' <summary>
    ''' Holds the ActualWidth from the moment the column last left Visible; it stays 0 until the
    ''' first hide.
    ''' </summary>
    Private m_OriginalWidth As Double

    Public Property Visibility() As Visibility
        Get
            Return CByte(Me.GetValue(VisibilityProperty))
        End Get

        Set(ByVal value As Visibility)
            Me.SetValue(VisibilityProperty, value)
        End Set

    End Property

    ''' <summary>
    ''' Runs only when the value really changes, so Visible to Visible never reaches the restore
    ''' branch.
    ''' </summary>
    Private Shared Sub OnVisibiliyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim Column As HideableGridViewColumn = CType(d, HideableGridViewColumn)

        If Column.Visibility = Visibility.Collapsed OrElse Column.Visibility = Visibility.Hidden Then
            ' The width is saved before it is zeroed so that a later switch back to Visible can
            ' restore it. A switch between Hidden and Collapsed keeps the width saved earlier.
            If CType(e.OldValue, Visibility) = Visibility.Visible Then
                Column.m_OriginalWidth = Column.ActualWidth
            End If
            ' This assignment also runs OnWidthChanged, which leaves a width of 0 alone, so the
            ' two callbacks do not loop.
            Column.Width = 0
        Else
            ' Restores the measured width as a fixed number, so a column that was Auto-sized
            ' before hiding has a fixed width after it is shown.
            Column.Width = Column.m_OriginalWidth
        End If
    End Sub
#End Region

#Region "DependencyProperty OriginalHeader"
    Public Shared ReadOnly OriginalHeaderProperty As DependencyProperty =
        DependencyProperty.Register("OriginalHeader",
        GetType(String),
        GetType(HideableGridViewColumn),
        New PropertyMetadata(Nothing))

    Public Property OriginalHeader As String
        Get
            Return GetValue(OriginalHeaderProperty)
        End Get

        Set(value As String)
            SetValue(OriginalHeaderProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Overrides the Width metadata only for this type, so OnWidthChanged runs on every width
    ''' change of these columns, including a drag of the header gripper, while other GridViewColumns
    ''' are not affected.
    ''' </summary>
    Shared Sub New()
        WidthProperty.OverrideMetadata(GetType(HideableGridViewColumn),
                                       New UIPropertyMetadata(AddressOf OnWidthChanged))
    End Sub

    Private Shared Sub OnWidthChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim Column As HideableGridViewColumn = CType(d, HideableGridViewColumn)

        ' this should only protect against re-setting changes
        If Column.Visibility = Visibility.Collapsed OrElse Column.Visibility = Visibility.Hidden Then
            ' While hidden, any nonzero width is forced back to 0, for example a drag to 80 or an
            ' Auto width (NaN compares unequal to 0). A new value of 0 ends the chain.
            If e.NewValue <> 0 Then
                Column.Width = 0
            End If
        End If
    End Sub
#End Region
End Class
''' <summary>
''' liest alle Sprachtexte ueber LocalizationManager.GetString
''' vorher muss aber die Ressource geladen sein
''' </summary>
''' <remarks>Der Kontext wichti sonst gibt es eine Fehlermeldung
''' (also nicht LocalizationManager.GetString("BGH.Text.Pruefungen_Text_Abweichungen") 
''' oder nur den TEXT angeben (das was links vom $ ist ohne Klammern</remarks>
Public Class LocalizationResourceKeys

#Region "Constants"
    ''' <summary>
    ''' Most names mirror their key: the part before the double underscore is the dotted context,
    ''' and the rest is the text after $. For example, BGH_Text__RUNDGANG gives BGH.Text$RUNDGANG.
    ''' </summary>
    Public Const BGH_Text__RUNDGANG As String = "BGH.Text$RUNDGANG"
    Public Const BGH_Text__RUNDGAENGE As String = "BGH.Text$RUNDGAENGE"
    Public Const BGH_Text__RUNDGANGSART As String = "BGH.Text$RUNDGANGSART"
    Public Const BGH_Text__RUNDGANGSTYP As String = "BGH.Text$RUNDGANGSTYP"
    Public Const BGH_Text__RUNDGANGSLISTE As String = "BGH.Text$RUNDGANGSLISTE" 'lange Liste
    Public Const BGH_Text__SHOWDETAILS As String = "BGH.Text$SHOWDETAILS"
    Public Const BGH_Text__SHOWDELETED As String = "BGH.Text$SHOWDELETED"
    Public Const BGH_Text__SHOWCLOSED As String = "BGH.Text$SHOWCLOSED"
    Public Const BGH_DialogHeader__NEWRG As String = "BGH.DialogHeader$NEWRG"
    Public Const BGH_Text__NURLIEGMITRG As String = "BGH.Text$NURLIEGMITRG"
    Public Const BGH_Text__NURELEMENTMITRG As String = "BGH.Text$NURELEMENTMITRG"
    Public Const BGH_Text__ENABLEEMPTYRGFORGO As String = "BGH.Text$ENABLEEMPTYRGFORGO"
    Public Const BGH_Text__PLUGINTITLE As String = "BGH.Text$PLUGINTITLE"
    Public Const BGH_Text__Verantwortliche_Person As String = "BGH.Text$VERANTWPERSON"
    Public Const BGH_Text__Verantwortlicher_Text As String = "BGH.Text$VERANTWTEXT"

    Public Const BGH_Text__RG_Person_1 As String = "BGH.Text$RGPERS1"
    Public Const BGH_Text__RG_Person_2 As String = "BGH.Text$RGPERS2"
    Public Const BGH_Text__RG_Person_3 As String = "BGH.Text$RGPERS3"
    Public Const BGH_Text__RG_Person_4 As String = "BGH.Text$RGPERS4"

    Public Const BGH_Pruefungen_Text__Abweichungen As String = "BGH.Pruefungen.Text$ABWEICHUNGEN"
    Public Const BGH_Pruefungen_Text__Veranlassung As String = "BGH.Pruefungen.Text$VERANLASSUNG"

    Public Const BGH_OnlineEdit_Title__Online_Edit As String = "BGH.OnlineEdit.Title$ONLINE_EDIT"
    Public Const BGH_OnlineEdit_CheckBox_Visibility__SHOW_RELEVANTE As String = "BGH.ElementTree.CheckBox.Visibility$SHOW_RELEVANTE"
#End Region

End Class
''' <summary>
''' Basisklasse für Rundgang und RundgangElement mit den gemeinsamen Eigenschaften
''' </summary>
''' <remarks></remarks>
Public Class RundgangBase
    Implements INotifyPropertyChanged
#Region "Constructor"
    ''' <summary>
    ''' Leaves SortedItems with no Source and no sort order, and does not subscribe to Items; only
    ''' the other constructor wires these up.
    ''' </summary>
    Sub New()

    End Sub
    ''' <summary>
    ''' Items is already created by its property initializer before this body runs, so the
    ''' subscription and the Source assignment below always find a collection.
    ''' </summary>
    Sub New(ByVal rgId As System.Guid, ByVal rgTyp As FMBegehung.RundgangArt?, ByVal Parent As RundgangBase)
        Me.RgId = rgId
        RG_TYP_ID = rgTyp
        Me.Parent = Parent
        AddHandler Items.CollectionChanged, AddressOf OnCollectionChanged
        ' SortedItems shows Items through a view sorted on the string Sort, so the order is
        ' textual: Sort values "10" and "9" come out as "10" before "9".
        SortedItems.Source = Items
        SortedItems.SortDescriptions.Add(New SortDescription("Sort", ListSortDirection.Ascending))
    End Sub

    Private Sub OnCollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
    End Sub
#End Region

#Region "Events"
    ''' <summary>
    ''' This event is Shared, and every instance subscribes through Handles Me.UpdateVisibility, so
    ''' one raise refreshes IsVisible and Header on all nodes. Each instance stays reachable through
    ''' this shared event until ReleaseUpdateVisibility takes it off when the tree drops it.
    ''' </summary>
    Public Shared Event UpdateVisibility As EventHandler
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region

#Region "Members"
    Private m_Header As String
    Private m_IsExpanded As Boolean
    Private m_IsSelected As Boolean
    Private m_IsDeleted As Boolean
    Private m_IsBewertet As Boolean
    Private m_IsChecked As Boolean
    Private m_Sort As String
    Private m_IsRelevant As Boolean
    Private m_Checked As Boolean = False
    Private m_MustChecked As Boolean = False
#End Region

#Region "Properties"
    ''' <summary>
    ''' überschreibt den Header bei gelöschten Rundgängen/Elementen
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Wird in der GUI-Klasse gefüllt</remarks>
    Public Property Header As String
        Get
            ' Only the returned text carries the prefix. m_Header keeps the raw text, so clearing
            ' IsDeleted drops the prefix again and repeated reads never add it twice.
            Dim val As String = m_Header
            If IsDeleted Then
                Return "(gelöscht) " & val
            Else
                Return val
            End If
        End Get
        Set(ByVal value As String)
            m_Header = value
            OnPropertyChanged("Header")
        End Set
    End Property

    ''' <summary>
    ''' wird in der GUI-Klasse gefüllt
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property Sort As String
        Get
            Return m_Sort
        End Get
        Set(ByVal value As String)
            m_Sort = value
            OnPropertyChanged("Sort")
        End Set
    End Property


    Property RgId As Guid
    Property RG_TYP_ID As FMBegehung.RundgangArt?
    Property ContentFrame As String
    Property Items As New ObservableCollection(Of RundgangBase)
    Property SortedItems As New CollectionViewSource
    Property Parent As RundgangBase

    Property BeginDate As Date?

    Property IsExpanded As Boolean
        Get
            Return m_IsExpanded
        End Get
        Set(ByVal value As Boolean)
            m_IsExpanded = value
            OnPropertyChanged("IsExpanded")
        End Set
    End Property
    Property IsSelected As Boolean
        Get
            Return m_IsSelected
        End Get
        Set(ByVal value As Boolean)
            m_IsSelected = value
            OnPropertyChanged("IsSelected")
        End Set
    End Property
    Property IsDeleted As Boolean
        Get
            Return m_IsDeleted
        End Get
        Set(ByVal value As Boolean)
            ' IsVisible and Header both read IsDeleted, so bindings on them are notified too.
            m_IsDeleted = value
            OnPropertyChanged("IsDeleted")
            OnPropertyChanged("IsVisible")
            OnPropertyChanged("Header")
        End Set
    End Property


    Property IsBewertet As Boolean
        Get
            Return m_IsBewertet
        End Get
        Set(ByVal value As Boolean)
            ' IsVisible reads IsBewertet, so its bindings are refreshed along with it.
            m_IsBewertet = value
            OnPropertyChanged("IsBewertet")
            OnPropertyChanged("IsVisible")
        End Set
    End Property

    Property IsRelevant As Boolean
        Get
            Return m_IsRelevant
        End Get
        Set(ByVal value As Boolean)
            m_IsRelevant = value
            OnPropertyChanged("IsRelevant")
            OnPropertyChanged("IsVisible")
        End Set
    End Property

    ''' <summary>
    ''' es sind sichtbare Elemente enthalten.
    ''' Die eigentliche Sichtbarkeit wird erst anhand von geforderten bewerteten/nicht bewerteten
    ''' Elementen über ZUSÄTZLICH! abgefragt)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function HasVisibleItemsOrNoItems() As Boolean
        ' A node with no items returns False, so a leaf that fails the filters stays collapsed.
        ' Each child's IsVisible can call this again, so the test walks the subtree until it finds
        ' one visible descendant.
        If Items Is Nothing OrElse Items.Count < 1 Then Return False
        For Each item As RundgangBase In Items
            If item.IsVisible = Visibility.Visible Then Return True
        Next
        Return False
    End Function


    ''' <summary>
    ''' The result is worked out from scratch on each read and is not stored, so the view sees a
    ''' change only when PropertyChanged for IsVisible is raised.
    ''' </summary>
    ReadOnly Property IsVisible As Visibility
        Get
            ' Tours themselves are never filtered, even when deleted.
            If TypeOf Me Is Rundgang Then Return Visibility.Visible
            Dim AddMe As Boolean = False
            If ShowBewertetElements AndAlso IsBewertet Then AddMe = True
            If ShowNotBewertetElements AndAlso Not IsBewertet Then AddMe = True
            ' With neither Bewertet switch on, evaluation status does not filter at all.
            If Not ShowNotBewertetElements AndAlso Not ShowBewertetElements Then AddMe = True
            If AddMe AndAlso ShowRelevanteElemente AndAlso Not IsRelevant Then AddMe = False
            If AddMe AndAlso ShowToCheckElements AndAlso Not Me.MustChecked Then AddMe = False
            ' A node that fails its own filters is still shown when one of its descendants is
            ' visible, which keeps the path to that descendant open. Example: both Bewertet
            ' switches off, ShowRelevanteElemente on, and a node that is not relevant but has one
            ' relevant child. AddMe becomes True, then False, then True again through the child.
            If Not AddMe Then AddMe = HasVisibleItemsOrNoItems()

            ' The deleted test comes last. A deleted node therefore stays collapsed unless
            ' ShowDeletedElements is on, even when its children are visible.
            If AddMe AndAlso (ShowDeletedElements OrElse Not IsDeleted) Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If

        End Get

    End Property

    ''' <summary>
    ''' Being Shared, this setter raises only the shared event; no PropertyChanged for
    ''' ShowDeletedElements itself is raised.
    ''' </summary>
    Public Shared Property ShowDeletedElements As Boolean
        Get
            Return m_ShowDeletedElements
        End Get
        Set(ByVal value As Boolean)
            m_ShowDeletedElements = value
            RaiseEvent UpdateVisibility(Nothing, EventArgs.Empty)
        End Set
    End Property
    ''' <summary>
    ''' An instance property backed by a shared field. Setting it through any node changes the
    ''' filter for every node, but PropertyChanged for the switch reaches only bindings on that one
    ''' node.
    ''' </summary>
    Public Property ShowBewertetElements As Boolean
        Get
            Return m_ShowBewertetElements
        End Get
        Set(ByVal value As Boolean)
            m_ShowBewertetElements = value
            ' The two Bewertet switches exclude each other, and both names are raised because
            ' either one may have changed.
            If value Then
                m_ShowNotBewertetElements = False
            End If
            OnPropertyChanged("ShowBewertetElements")
            OnPropertyChanged("ShowNotBewertetElements")
            RaiseEvent UpdateVisibility(Nothing, EventArgs.Empty)
        End Set
    End Property

    Public Property ShowNotBewertetElements As Boolean
        Get
            Return m_ShowNotBewertetElements
        End Get
        Set(ByVal value As Boolean)
            m_ShowNotBewertetElements = value
            If value Then m_ShowBewertetElements = False
            OnPropertyChanged("ShowBewertetElements")
            OnPropertyChanged("ShowNotBewertetElements")
            RaiseEvent UpdateVisibility(Nothing, EventArgs.Empty)
        End Set
    End Property

    Public Property ShowRelevanteElemente As Boolean
        Get
            Return m_ShowRelevanteElemente
        End Get
        Set(ByVal value As Boolean)
            m_ShowRelevanteElemente = value
            OnPropertyChanged("ShowRelevanteElemente")
            RaiseEvent UpdateVisibility(Nothing, EventArgs.Empty)
        End Set
    End Property

    ''' <summary>
    ''' Setting this property to True clears both Bewertet switches. Turning a Bewertet switch on
    ''' leaves ShowToCheckElements unchanged, so the two filters can then apply together.
    ''' </summary>
    Public Property ShowToCheckElements As Boolean
        Get
            Return m_ShowToCheckElements
        End Get
        Set(ByVal value As Boolean)
            m_ShowToCheckElements = value
            If value Then
                m_ShowNotBewertetElements = False
                m_ShowBewertetElements = False
            End If
            OnPropertyChanged("ShowNotBewertetElements")
            OnPropertyChanged("ShowBewertetElements")
            OnPropertyChanged("ShowToCheckElements")
            RaiseEvent UpdateVisibility(Nothing, EventArgs.Empty)
        End Set
    End Property

    Public Property Checked As Boolean
        Get
            Return m_Checked
        End Get
        Set(ByVal value As Boolean)

            m_Checked = value
            OnPropertyChanged("Checked")
        End Set
    End Property

    Public Property MustChecked As Boolean
        Get
            Return m_MustChecked
        End Get
        Set(ByVal value As Boolean)

            m_MustChecked = value
            OnPropertyChanged("MustChecked")
        End Set
    End Property

    Private Shared m_ShowDeletedElements As Boolean = False
    Private Shared m_ShowBewertetElements As Boolean = False
    Private Shared m_ShowNotBewertetElements As Boolean = False
    Private Shared m_ShowRelevanteElemente As Boolean = False
    Private Shared m_ShowToCheckElements As Boolean = False
    ''' <summary>
    ''' These auto properties raise no PropertyChanged, so bound views are not told about later
    ''' changes to them.
    ''' </summary>
    Public Overridable Property CheckboxVisibility As Visibility = Visibility.Collapsed

    Public Overridable Property IconVisibility As Visibility = Visibility.Collapsed

    Public Overridable Property Icon As ImageSource

    Public Overridable Property IsChecked() As Boolean
        Get
            Return m_IsChecked
        End Get
        Set(ByVal value As Boolean)
            m_IsChecked = value
            OnPropertyChanged("IsChecked")
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Uses Me as the sender, including for the IsVisible and Header refreshes started by the
    ''' shared event.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Private Sub RundgangBase_UpdateVisibility(sender As Object, e As EventArgs) Handles Me.UpdateVisibility
        OnPropertyChanged("IsVisible")
        OnPropertyChanged("Header")
    End Sub

    ''' <summary>
    ''' Takes this node and its items off the shared UpdateVisibility event when the tree drops
    ''' them, so dropped nodes are neither kept alive nor refreshed.
    ''' </summary>
    Friend Sub ReleaseUpdateVisibility()
        ' Removing this instance's handler from the shared event affects only this node's
        ' subscription; the loop then releases every descendant in Items.
        RemoveHandler UpdateVisibility, AddressOf RundgangBase_UpdateVisibility
        For Each item As RundgangBase In Items
            item.ReleaseUpdateVisibility()
        Next
    End Sub

#Region "Shared"
    ''' <summary>
    ''' Suche das rekursiv en Element anhand der Historie-ID
    ''' </summary>
    ''' <param name="Element"></param>
    ''' <param name="RG_EL_HIST_ID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function FindChild(ByVal Element As RundgangBase, ByVal RG_EL_HIST_ID As System.Guid) As RundgangBase
        ' Searches depth-first: a RundgangElement is compared before its own children, and the
        ' first match is returned. Items that are not RundgangElement, such as a nested Rundgang,
        ' are skipped together with their whole subtree. The start node itself is never compared,
        ' and the result is Nothing when no element matches.
        For Each obj As RundgangBase In Element.Items
            If TypeOf obj Is RundgangElement Then
                Dim DesignElement As RundgangElement = CType(obj, RundgangElement)
                If DesignElement.ElemHistId = RG_EL_HIST_ID Then
                    Return DesignElement
                End If
                Dim Result As RundgangBase = FindChild(DesignElement, RG_EL_HIST_ID)
                If Result IsNot Nothing Then Return Result
            End If
        Next
        Return Nothing
    End Function
#End Region

End Class

''' <summary>
''' Klasse des Rundgangs
''' </summary>
''' <remarks></remarks>
Public Class Rundgang
    Inherits RundgangBase

    Public Sub New(fileName As String, rgId As Guid, Beschreibung As String, BeschreibungLang As String, contentFrame As String, Parent As RundgangBase, rgTypeId As FMBegehung.RundgangArt)
        ' rgTypeId is non-nullable here and widens into the nullable RG_TYP_ID, so a tour built
        ' this way always has a type.
        MyBase.New(rgId, rgTypeId, Parent)
        Me.FileName = fileName
        ' Header and Beschreibung start with the same short text; Header goes through its setter,
        ' so PropertyChanged is raised during construction.
        Header = Beschreibung
        Me.Beschreibung = Beschreibung
        Me.BeschreibungLang = BeschreibungLang
        Me.ContentFrame = contentFrame

    End Sub

#Region "Properties"
    Property FileName As String
    Property Beschreibung As String
    Property BeschreibungLang As String

#End Region

End Class
