' Provides a WPF user control that wraps the internal ComboBox cmbInternal and fills it from
' DBLayer, either with lookup values for a LookupBereich/LookupSubBereich pair or, when
' UseSkalaTexts is set, with element texts read for the DataRowView in DataContext. LoadData is
' the only path that fills ItemsSource. It runs on Loaded while ItemsSource is still unset, on
' every non-null DataContext change, on FileName changes, on lookup key changes once both keys are
' set, and before the add window when ReloadItemSource is True. Each successful run ends by
' raising DataLoaded. The search and add buttons open a modal LookupWindow that receives the
' current ItemsSource and the control itself. In multi-select mode the combo shows an item
' template, and its Text collects display values through SelectItemCommand instead of keeping a
' single selection.
Imports TORTERIO.XMLStructure
Imports System.Windows
Imports Microsoft.Practices.Prism.Commands
Imports TORTERIO.LogHandler
Imports System.ComponentModel
Imports System.Windows.Controls

Partial Public Class LookupComboBox

#Region "DependencyProperties"
    ''' <summary>ItemsSource for ComboBox</summary>
    Public Shared ItemsSourceProperty As DependencyProperty = _
DependencyProperty.Register("ItemsSource", _
    GetType(System.Collections.IEnumerable), GetType(LookupComboBox))

    ''' <summary>Enthält den Id/Key des ausgewählten Items</summary>
    Public Shared SelectedValueProperty As DependencyProperty = _
        DependencyProperty.Register("SelectedValue", _
            GetType(Object), GetType(LookupComboBox), _
                New FrameworkPropertyMetadata(0, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, Sub(a, b) OnSelectedValueChanged(a, b)))

    ''' <summary>Enthält das ausgewählte Item</summary>
    Public Shared SelectedItemProperty As DependencyProperty = _
        DependencyProperty.Register("SelectedItem", _
            GetType(Object), GetType(LookupComboBox), _
                New FrameworkPropertyMetadata(0, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    ''' <summary>Enthält den Text des ausgewählten Items</summary>
    Public Shared SelectedTextProperty As DependencyProperty = _
        DependencyProperty.Register("SelectedText", _
            GetType(Object), GetType(LookupComboBox), _
                New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    ''' <summary>Titel des Popup Windows</summary>
    Public Shared WindowTitleProperty As DependencyProperty = _
        DependencyProperty.Register("WindowTitle", _
            GetType(String), GetType(LookupComboBox), _
                New FrameworkPropertyMetadata("Suche", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    ''' <summary>Muss auf True gesetzt werden, wenn ItemSource mit LoadData neu gesetzt werden muss, z.B. für ComboBox's die abhängig von anderen sind</summary>
    Public Shared ReloadItemSourceProperty As DependencyProperty = _
        DependencyProperty.Register("ReloadItemSource", _
            GetType(Boolean), GetType(LookupComboBox), _
                New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    ''' <summary>ValueSort wird mitgeliefert, wenn Wert True ist</summary>
    Public Shared ShowValueSortProperty As DependencyProperty = _
        DependencyProperty.Register("ShowValueSort", _
            GetType(Boolean), GetType(LookupComboBox), _
                New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    ''' <summary>LookupBereich, entspricht WORKFLOW_DEF</summary>
    Public Shared ReadOnly LookupBereichProperty As DependencyProperty = DependencyProperty.Register("LookupBereich", _
        GetType(String), GetType(LookupComboBox), New PropertyMetadata(Nothing, Sub(a, b) OnLookupSourceChanged(a, b)))
    ''' <summary>LookupSubBereich, entspricht GROUP_TYPE</summary>
    Public Shared ReadOnly LookupSubBereichProperty As DependencyProperty = DependencyProperty.Register("LookupSubBereich", _
        GetType(String), GetType(LookupComboBox), New PropertyMetadata(Nothing, Sub(a, b) OnLookupSourceChanged(a, b)))
    ''' <summary>Datei auswählen wenn <paramref name="LookupBereich"/> und <paramref name="LookupSubBereich"/> nicht gesetzt</summary>
    Public Shared ReadOnly FileNameProperty As DependencyProperty = DependencyProperty.Register("FileName", _
        GetType(String), GetType(LookupComboBox), New PropertyMetadata(Nothing, Sub(a, b) OnFileNameChanged(a, b)))
    ''' <summary>Falls True, werden Texte für Skala Elemente geladen</summary>
    Public Shared ReadOnly UseSkalaTextsProperty As DependencyProperty = DependencyProperty.Register("UseSkalaTexts", _
        GetType(Boolean), GetType(LookupComboBox), New PropertyMetadata(False))
    ''' <summary>Falls True, kann die ComboBox auch beschrieben werden</summary>
    Public Shared ReadOnly ComboEditableProperty As DependencyProperty = DependencyProperty.Register("ComboEditable", _
            GetType(Boolean), GetType(LookupComboBox), New PropertyMetadata(False, Sub(a, b) OnComboEditableChanged(a, b)))
    ''' <summary>Falls True, wird die Leeroption oben angezeigt</summary>
    Public Shared ReadOnly ShowEmptyElementProperty As DependencyProperty = DependencyProperty.Register("ShowEmptyElement", _
        GetType(Boolean), GetType(LookupComboBox), New PropertyMetadata(True))

#End Region

#Region "Properties"
    ''' <summary>
    ''' Holds the list shown in the combo; LoadData replaces it with the DefaultView of the loaded
    ''' table. Loaded only loads while this is Nothing, so a source supplied from outside suppresses
    ''' the first load.
    ''' </summary>
    Public Property ItemsSource() As System.Collections.IEnumerable
        Get
            Return GetValue(ItemsSourceProperty)
        End Get
        Set(value As System.Collections.IEnumerable)
            SetValue(ItemsSourceProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' When True, the add button reloads the data before opening the window, so the window receives
    ''' the current list rather than the one from the last load.
    ''' </summary>
    Public Property ReloadItemSource() As Boolean
        Get
            Return GetValue(ReloadItemSourceProperty)
        End Get
        Set(value As Boolean)
            SetValue(ReloadItemSourceProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Registered with the integer 0 as default rather than Nothing, and binds two-way unless the
    ''' binding says otherwise.
    ''' </summary>
    Public Property SelectedValue() As Object
        Get
            Return GetValue(SelectedValueProperty)
        End Get
        Set(value As Object)
            SetValue(SelectedValueProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Like SelectedValue, defaults to the integer 0 and binds two-way by default.
    ''' </summary>
    Public Property SelectedItem() As Object
        Get
            Return GetValue(SelectedItemProperty)
        End Get
        Set(value As Object)
            SetValue(SelectedItemProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Defaults to an empty string and binds two-way by default.
    ''' </summary>
    Public Property SelectedText() As Object
        Get
            Return GetValue(SelectedTextProperty)
        End Get
        Set(value As Object)
            SetValue(SelectedTextProperty, value)
        End Set
    End Property
    Public Property WindowTitle() As String
        Get
            Return GetValue(WindowTitleProperty)
        End Get
        Set(value As String)
            SetValue(WindowTitleProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Adds the VALUE_SORT column to the lookup query and is passed on to the LookupWindow opened
    ''' by the add button.
    ''' </summary>
    Public Property ShowValueSort() As Boolean
        Get
            Return GetValue(ShowValueSortProperty)
        End Get
        Set(value As Boolean)
            SetValue(ShowValueSortProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Only consulted when IsLookup is False; the lookup pair takes precedence.
    ''' </summary>
    Public Property UseSkalaTexts() As Boolean
        Get
            Return GetValue(UseSkalaTextsProperty)
        End Get
        Set(value As Boolean)
            SetValue(UseSkalaTextsProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Setting this goes through OnComboEditableChanged, which copies the value to
    ''' cmbInternal.IsEditable.
    ''' </summary>
    Public Property ComboEditable() As Boolean
        Get
            Return GetValue(ComboEditableProperty)
        End Get
        Set(value As Boolean)
            SetValue(ComboEditableProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Defaults to True and only affects the lookup path; the skala path inserts its empty row
    ''' regardless of this value.
    ''' </summary>
    Public Property ShowEmptyElement() As Boolean
        Get
            Return GetValue(ShowEmptyElementProperty)
        End Get
        Set(value As Boolean)
            SetValue(ShowEmptyElementProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Changes go to OnLookupSourceChanged, which this property shares with LookupSubBereich.
    ''' </summary>
    Public Property LookupBereich As String
        Get
            Return GetValue(LookupBereichProperty)
        End Get
        Set(value As String)
            SetValue(LookupBereichProperty, value)
        End Set
    End Property

    Public Property LookupSubBereich As String
        Get
            Return GetValue(LookupSubBereichProperty)
        End Get
        Set(value As String)
            SetValue(LookupSubBereichProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Changes go to OnFileNameChanged, which calls LoadData for a new non-empty name.
    ''' </summary>
    Public Property FileName As String
        Get
            Return GetValue(FileNameProperty)
        End Get
        Set(value As String)
            SetValue(FileNameProperty, value)
        End Set
    End Property

#End Region

#Region "Public Events"
    ''' <summary>
    ''' Raised at the end of every LoadData run that throws no exception, even when
    ''' DBLayer.DataSource is Nothing and nothing was loaded.
    ''' </summary>
    Public Event DataLoaded As EventHandler
#End Region

#Region "Eigenschaften"
    ''' <summary>Zugriff auf die interne ComboBox (readonly)</summary>
    Public ReadOnly Property InternalComboBox As ComboBox
        Get
            Return cmbInternal
        End Get
    End Property
    ''' <summary>
    ''' VB string comparison treats Nothing like "", so this is False when either key is Nothing or
    ''' empty, e.g. Bereich "X" with SubBereich Nothing gives False.
    ''' </summary>
    Public ReadOnly Property IsLookup As Boolean
        Get
            Return LookupBereich <> String.Empty AndAlso LookupSubBereich <> String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Kept in a field because cmbInternal only receives it while no ItemTemplate is set, since WPF
    ''' does not allow DisplayMemberPath and ItemTemplate together. OnAddItemToText,
    ''' OnTextBoxTextChanged and LookupComboBoxAttached read the field.
    ''' </summary>
    Public Property DisplayMemberPath As String
        Get
            Return m_DisplayMemberPath
        End Get
        Set(value As String)
            m_DisplayMemberPath = value
            If cmbInternal.ItemTemplate Is Nothing Then
                cmbInternal.DisplayMemberPath = m_DisplayMemberPath
            End If
        End Set
    End Property
    Private m_DisplayMemberPath As String

    ''' <summary>
    ''' Passes straight through to the internal combo; nothing is stored here.
    ''' </summary>
    Public Property SelectedValuePath As String
        Get
            Return cmbInternal.SelectedValuePath
        End Get
        Set(value As String)
            cmbInternal.SelectedValuePath = value
        End Set
    End Property

    Public Property SelectedIndex As Integer
        Get
            Return cmbInternal.SelectedIndex
        End Get
        Set(value As Integer)
            cmbInternal.SelectedIndex = value
        End Set
    End Property

    ''' <summary>
    ''' Read in the Loaded handler to switch to the item template, so it has to be set before the
    ''' control loads.
    ''' </summary>
    Public Property IsMultiSelect As Boolean
        Get
            Return m_IsMultiSelect
        End Get
        Set(value As Boolean)
            m_IsMultiSelect = value
        End Set
    End Property
    Private m_IsMultiSelect As Boolean

#End Region

#Region "Commands"
    ''' <summary>
    ''' Created in the constructor and bound to OnAddItemToText.
    ''' </summary>
    Public Property SelectItemCommand As DelegateCommand(Of Object)
#End Region

#Region "Ctors und Eventhandler"

    Public Sub New()
        MyBase.New()
        ' Must run before anything touches cmbInternal or the buttons, which it creates from the
        ' XAML.
        Me.InitializeComponent()

        ' The command has no CanExecute delegate, so it is always executable.
        SelectItemCommand = New DelegateCommand(Of Object)(AddressOf OnAddItemToText)


    End Sub
    ''' <summary>Wird in Loaded geladen, um DependencyProperties zu prüfen</summary>
    Private Sub LookupComboBox_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Each Loaded registers this handler and each Unloaded removes it, keeping the
        ' registrations paired across repeated load cycles.
        DependencyPropertyDescriptor.FromProperty(SelectedValueProperty, GetType(LookupComboBox)).AddValueChanged(Me, AddressOf OnSelectedValueChanged)
        If m_IsMultiSelect Then
            ' DisplayMemberPath is cleared before the template is assigned, because WPF refuses to
            ' have both set.
            cmbInternal.DisplayMemberPath = Nothing
            cmbInternal.ItemTemplate = DirectCast(TryFindResource("resComboItemTemplate"), DataTemplate)

            cmbInternal.SelectedItem = Nothing
            ' Watching the combo's Text lets OnTextBoxTextChanged turn a picked item back into
            ' plain text.
            Dim d As DependencyPropertyDescriptor = DependencyPropertyDescriptor.FromProperty(ComboBox.TextProperty, GetType(ComboBox))
            If d IsNot Nothing Then
                d.AddValueChanged(cmbInternal, AddressOf OnTextBoxTextChanged)
            End If
        End If
        ' An ItemsSource supplied by a binding or an earlier load skips this initial load.
        If ItemsSource Is Nothing Then
            LoadData()
        End If

    End Sub

    Private Sub LookupComboBox_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        DependencyPropertyDescriptor.FromProperty(SelectedValueProperty, GetType(LookupComboBox)).RemoveValueChanged(Me, AddressOf OnSelectedValueChanged)
        ' Removed regardless of IsMultiSelect, mirroring the conditional registration in the
        ' Loaded handler.
        Dim d As DependencyPropertyDescriptor = DependencyPropertyDescriptor.FromProperty(ComboBox.TextProperty, GetType(ComboBox))
        If d IsNot Nothing Then
            d.RemoveValueChanged(cmbInternal, AddressOf OnTextBoxTextChanged)
        End If
    End Sub

    ''' <summary>
    ''' Handles the ValueChanged event of the SelectedValue control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
    Private Sub OnSelectedValueChanged(sender As Object, e As EventArgs)

    End Sub

    Private Sub btnSearch_Click(sender As Object, e As RoutedEventArgs)

        ' Opens the same window as the add button, but with fixed False arguments instead of True
        ' and ShowValueSort.
        WindowManager.ShowModal(New LookupWindow(ItemsSource, Me, WindowTitle, False, False) With {.WindowStartupLocation = WindowStartupLocation.CenterScreen}, Double.NaN, Double.NaN)

    End Sub

    Private Sub cmbInternal_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbInternal.SelectionChanged
        'NOP
    End Sub
    Private Sub OnTextBoxTextChanged(sender As Object, e As EventArgs)
        ' When an item is picked in multi-select mode, its DisplayMemberPath value replaces the
        ' selection as text, e.g. picking a row whose WERT is "A" leaves Text "A" and no
        ' SelectedItem. The resulting Text change re-enters this handler, but SelectedItem is then
        ' Nothing, so it stops there.
        If IsMultiSelect AndAlso cmbInternal.SelectedItem IsNot Nothing Then
            Dim val As Object = cmbInternal.SelectedItem(DisplayMemberPath)
            cmbInternal.SelectedItem = Nothing
            cmbInternal.Text = val
        End If
    End Sub

    ''' <summary>Handles the Click event of the btnAddLookupValue control.</summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="RoutedEventArgs" /> instance containing the event data.</param>
    Private Sub btnAddLookupValue_Click_1(sender As Object, e As RoutedEventArgs)
        ' With ReloadItemSource set, the window gets freshly loaded values, for example for a
        ' combo whose list depends on another one.
        If ReloadItemSource Then LoadData()

        WindowManager.ShowModal(New LookupWindow(ItemsSource, Me, WindowTitle, True, ShowValueSort) With {.WindowStartupLocation = WindowStartupLocation.CenterScreen}, Double.NaN, Double.NaN)

    End Sub

    Public Sub LoadData()
        Try
            ' The add button is reset to visible on every load and hidden again further down
            ' for skala texts or missing lookup keys. btnSearch is shown again only when this
            ' method hid it, so a caller that hides it (FNewRG) keeps it hidden.
            btnAddLookupValue.Visibility = Visibility.Visible
            If m_SearchHiddenByLoad Then btnSearch.Visibility = Visibility.Visible
            m_SearchHiddenByLoad = False
            ' Without a data source the table stays Nothing and ItemsSource is kept, but the
            ' button visibility rules and DataLoaded below still run.
            If DBLayer.DataSource IsNot Nothing Then
                Dim DV As DataTable = Nothing

                'LOOKUP laden ========================================
                If IsLookup Then
                    'Lookup Werte laden
                    Dim Columns As String = "ID, VALUE_STR as WERT"
                    If ShowValueSort Then
                        Columns &= ", VALUE_SORT"
                    End If
                    ' VALUE_STR is aliased to WERT, so lookup rows expose ID and WERT, plus
                    ' VALUE_SORT when requested.
                    DV = DBLayer.SelectLookupValues(DBLayer.DataSource, LookupBereich, LookupSubBereich, Columns)

                    If ShowEmptyElement Then
                        Dim NewRow As DataRow = DV.NewRow
                        ' The placeholder row uses Guid.Empty as its ID and is inserted at index
                        ' 0, so it appears first.
                        NewRow("ID") = Guid.Empty
                        NewRow("WERT") = "Keine Auswahl"
                        DV.Rows.InsertAt(NewRow, 0)
                    End If
                Else
                    'SKALATEXTE laden ========================================
                    If UseSkalaTexts Then
                        btnAddLookupValue.Visibility = Visibility.Collapsed

                        ' Skala texts need a DataRowView context with ASSIGN_UID, DEF_UID and
                        ' TYPE_UID columns; the first two are parsed as Guids from their string
                        ' form. Any other context leaves the table Nothing and ItemsSource
                        ' unchanged.
                        If TypeOf Me.DataContext Is DataRowView Then
                            Dim DRV As DataRowView = DirectCast(Me.DataContext, DataRowView)
                            DV = DBLayer.SelectElementTextsForLookup(DBLayer.DataSource, 3, _
                                                                     New Guid(DRV("ASSIGN_UID").ToString), _
                                                                     New Guid(DRV("DEF_UID").ToString), _
                                                                     DRV("TYPE_UID"))
                            ' This placeholder only fills TEXT and is always inserted, independent
                            ' of ShowEmptyElement.
                            Dim NewRow As DataRow = DV.NewRow
                            NewRow("TEXT") = "Keine Auswahl"
                            DV.Rows.InsertAt(NewRow, 0)
                        End If
                    End If
                End If

                If DV IsNot Nothing Then
                    ' Commits the inserted placeholder row, so the exposed table holds no pending
                    ' added rows.
                    DV.AcceptChanges()
                    ItemsSource = DV.DefaultView
                End If
            End If

            ' This check uses the keys directly, so both buttons are collapsed whenever IsLookup
            ' is False, including in skala mode. The flag lets the next load show btnSearch again.
            If LookupBereich = String.Empty OrElse LookupSubBereich = String.Empty Then
                btnAddLookupValue.Visibility = Visibility.Collapsed
                btnSearch.Visibility = Visibility.Collapsed
                m_SearchHiddenByLoad = True
            End If

            RaiseEvent DataLoaded(Me, EventArgs.Empty)
        Catch ex As Exception
            ' A failure is only logged; DataLoaded is not raised, and ItemsSource keeps its
            ' previous value.
            LogError(GetType(LookupComboBox), ex.ToString, ex)
        End Try
    End Sub

    Private Shared Sub OnFileNameChanged(d As LookupComboBox, e As DependencyPropertyChangedEventArgs)
        ' The list reloads only for a non-empty name that differs from m_OldFileName. After
        ' a load the field holds the loaded name: changing "a" to "b" loads and leaves "b".
        If e.OldValue <> String.Empty Then
            d.m_OldFileName = e.OldValue
        End If
        If e.NewValue <> String.Empty AndAlso e.NewValue <> d.m_OldFileName Then
            d.LoadData()
            d.m_OldFileName = e.NewValue
        End If
    End Sub

    ''' <summary>Wird aufgerufen, wenn eine Property geändert wird</summary>
    Private Shared Sub OnLookupSourceChanged(d As LookupComboBox, e As DependencyPropertyChangedEventArgs)

        ' Reloads only once both keys are non-empty, e.g. setting Bereich and then SubBereich
        ' loads once, after the second assignment.
        If d.LookupBereich <> String.Empty AndAlso d.LookupSubBereich <> String.Empty Then
            d.LoadData()
        End If

    End Sub

    ''' <summary>Wird aufgerufen, wenn die Property SelectedValue geändert wird.</summary>
    ''' <param name="d">Die LookupComboBox, deren Property geändert wird.</param>
    ''' <param name="e">Die Ereignisargumente.</param>
    Private Shared Sub OnSelectedValueChanged(d As LookupComboBox, e As DependencyPropertyChangedEventArgs)
    End Sub

    Private Sub LookupComboBox_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' Skala texts are read from the DataContext row, so each new non-null context triggers a
        ' reload.
        If Me.DataContext IsNot Nothing Then
            LoadData()
        End If
    End Sub

    Private Shared Sub OnComboEditableChanged(d As LookupComboBox, e As DependencyPropertyChangedEventArgs)
        ' NewValue arrives as Object and is converted to Boolean on assignment.
        d.cmbInternal.IsEditable = e.NewValue
    End Sub

    ''' <summary>
    ''' Holds the last file name seen or loaded, which OnFileNameChanged compares against.
    ''' </summary>
    Private m_OldFileName As String
    ''' <summary>
    ''' True only while btnSearch is collapsed by LoadData itself, so LoadData never re-shows a
    ''' button that a caller hid.
    ''' </summary>
    Private m_SearchHiddenByLoad As Boolean

    ''' <summary>Command:AddItemCommand -> Wählt ein Item aus und fügt es als Wert der Combobox hinzu. (Function: add selected-item to value)</summary>
    ''' <param name="param">DataRowView -> ItemDataTemplate</param>
    Public Sub OnAddItemToText(param As Object)

        ' Appends the row's DisplayMemberPath value on a new line unless Text already contains it.
        ' For example, "" plus "A" gives "A", then adding "B" gives "A" CRLF "B", and adding "A"
        ' again changes nothing.
        If TypeOf param Is DataRowView Then
            Dim DRV As DataRowView = DirectCast(param, DataRowView)
            If DRV.Row.Table.Columns.Contains(DisplayMemberPath) AndAlso Not cmbInternal.Text.Contains(DRV(DisplayMemberPath)) Then
                cmbInternal.Text &= If(cmbInternal.Text = String.Empty, "", vbCrLf) & DRV(DisplayMemberPath)
            End If
        End If

    End Sub


#End Region


End Class
