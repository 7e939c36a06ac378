' A WPF window that shows a copy of a lookup DataView in a grid and, in edit mode, lets the user
' add and delete rows. On OK it writes those rows back to the database and selects the chosen row
' in the owning LookupComboBox's inner ComboBox. Cancel offers to save first. Save picks the
' targets: with a SQL CE server data source, it writes to every .sdf file in the RGData folder
' that opens without error. Otherwise it writes once to DBLayer.DataSource. Save and SaveChanges
' share m_DeferAccept so row states survive until every file has been written.
Imports DOX.Framework.Core
Imports TORTERIO.XMLStructure
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class LookupWindow
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Backs ItemsSource as a dependency property typed DataView; Shadows hides any inherited
    ''' member of the same name.
    ''' </summary>
    Public Shared Shadows ItemsSourceProperty As DependencyProperty = DependencyProperty.Register("ItemsSource", GetType(DataView), GetType(LookupWindow))

    ''' <summary>
    ''' Registered without metadata, so IsEdit defaults to False; it gates Save, SaveChanges and the
    ''' delete command.
    ''' </summary>
    Public Shared IsEditProperty As DependencyProperty = DependencyProperty.Register("IsEdit", GetType(Boolean), GetType(LookupWindow))

    Public Shadows Property ItemsSource() As DataView
        Get
            Return GetValue(ItemsSourceProperty)
        End Get
        Set(ByVal value As DataView)
            SetValue(ItemsSourceProperty, value)
        End Set
    End Property

    Public Property IsEdit As Boolean
        Get
            Return CBool(GetValue(IsEditProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsEditProperty, value)
        End Set
    End Property

    Private m_ShowValueSort As Boolean = False
    ''' <summary>
    ''' Raises PropertyChanged; when True, SaveChanges passes the VALUE_SORT column to DBLayer,
    ''' otherwise Nothing.
    ''' </summary>
    Public Property ShowValueSort As Boolean
        Get
            Return m_ShowValueSort
        End Get
        Set(ByVal value As Boolean)
            m_ShowValueSort = value
            OnPropertyChanged("ShowValueSort")
        End Set
    End Property

    Private m_ComboBox As ComboBox
    Private m_LookupComboBox As LookupComboBox
    ''' <summary>
    ''' True while Save loops over several database files. SaveChanges then skips AcceptChanges,
    ''' because accepting after the first file would clear the Added/Deleted/Modified states and
    ''' later files would receive nothing.
    ''' </summary>
    Private m_DeferAccept As Boolean = False

    Public Sub New(ByVal ItemsSource As DataView _
                   , ByVal Cmb As LookupComboBox _
                   , ByVal windowTitle As String _
                   , Optional ByVal IsEdit As Boolean = False _
                   , Optional ByVal showValueSort As Boolean = False)
        InitializeComponent()

        ' A new DataView over the same table, filter, sort and row-state filter. SaveChanges can
        ' then switch RowStateFilter without touching the caller's view, while edits still land in
        ' the shared DataTable. If Nothing is passed, ItemsSource stays unset.
        Dim mItemsSource As DataView = ItemsSource
        If Not mItemsSource Is Nothing Then
            '##START## 71D53CC3-721C-426D-9A59-4B96573681A3 [ Constructor ]
            mItemsSource = New DataView(ItemsSource.Table, ItemsSource.RowFilter, ItemsSource.Sort, ItemsSource.RowStateFilter)
            Me.ItemsSource = mItemsSource
            '##ENDE## 71D53CC3-721C-426D-9A59-4B96573681A3 [ Constructor ]
        End If

        m_LookupComboBox = Cmb
        ' Cmb must not be Nothing; its inner ComboBox is where btnOK_Click selects the chosen row.
        m_ComboBox = Cmb.InternalComboBox
        Me.IsEdit = IsEdit
        Me.Title = windowTitle
        ShowValueSort = showValueSort
    End Sub

    ''' <summary>
    ''' Does nothing unless IsEdit is True.
    ''' </summary>
    Private Sub Save()
        If IsEdit Then
            If TypeOf DBLayer.DataSource Is TORTERIOSqlCEServerDS Then
                Dim app As Application = Application.Current
                Dim rgDataDbFilePath As String = String.Empty
                ' The folder comes from the application property RGDataPath if present. Otherwise
                ' it is AppData\RGData under the parent of the base directory, e.g. base
                ' C:\App\bin\ gives C:\App\AppData\RGData.
                If app.Properties.Contains("RGDataPath") Then
                    rgDataDbFilePath = CStr(app.Properties("RGDataPath"))
                Else
                    Dim di As IO.DirectoryInfo = New IO.DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
                    rgDataDbFilePath = IO.Path.Combine(di.Parent.FullName, "AppData\RGData")
                End If
                Dim DBPath As String = rgDataDbFilePath
                Dim files As String() = IO.Directory.GetFiles(DBPath, "*.sdf")
                ' With no .sdf files in the folder, changes go only to the main data source.
                If files.Length > 0 Then
                    Dim saved As Boolean = False
                    m_DeferAccept = True
                    Try
                        For Each iFile In files
                            Dim ds As New TORTERIOSqlCEServerDS(iFile)
                            ' Files that fail to open or report LastError are skipped, and saved
                            ' stays False unless at least one file was written.
                            If ds.OpenConnection() AndAlso ds.LastError Is Nothing Then
                                SaveChanges(ds)
                                saved = True
                            End If
                        Next
                    Finally
                        ' Clears the flag even if a write throws, so later single-source saves
                        ' accept changes again.
                        m_DeferAccept = False
                    End Try
                    ' Accepts once, after all files got the same pending rows; if no file opened,
                    ' the changes stay pending.
                    If saved Then ItemsSource.Table.AcceptChanges()
                Else
                    SaveChanges(DBLayer.DataSource)
                End If
            Else
                SaveChanges(DBLayer.DataSource)
            End If
        End If
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Captured before Save, because Save switches the view's RowStateFilter and so changes
        ' which rows the grid shows.
        Dim btnSelectedItem As Object = dgItems.SelectedItem
        Save()
        For Each Item As DataRowView In m_ComboBox.Items
            ' The combo's items wrap the same DataTable through a different view, so rows are
            ' matched by the underlying DataRow, not the DataRowView. With no match, the combo's
            ' selection is unchanged.
            If TypeOf btnSelectedItem Is DataRowView AndAlso Item.Row Is CType(btnSelectedItem, DataRowView).Row Then
                m_ComboBox.SelectedItem = Item
                Exit For
            End If
        Next
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If Not ItemsSource Is Nothing Then
            ' Looks for added, deleted or modified rows. Answering No closes without saving and
            ' without rejecting them, so they remain in the shared table.
            Dim dt As DataTable = ItemsSource.Table.GetChanges(System.Data.DataRowState.Added Or System.Data.DataRowState.Deleted Or System.Data.DataRowState.Modified)
            If Not dt Is Nothing Then
                If dt.Rows.Count > 0 Then
                    If MsgBox("Es existieren ungespeicherte Änderungen!" & vbNewLine & "Möchten Sie diese Änderungen speichern?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Speichern...") = MsgBoxResult.Yes Then
                        Save()
                    End If
                End If
            End If
        End If
        Me.Close()
    End Sub

    Private Sub dgItems_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles dgItems.SelectionChanged
        ' OK is enabled only when exactly one row is selected; zero or several disable it.
        If dgItems.SelectedItems.Count = 1 Then
            btnOK.IsEnabled = True
        Else
            btnOK.IsEnabled = False
        End If
    End Sub

    Private Sub FilterWindow_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

    End Sub

    ''' <summary>
    ''' Writes in three passes selected by RowStateFilter: added rows are inserted, deleted rows are
    ''' updated with True, modified rows with False. WERT is sent for both text arguments. E.g. one
    ''' new, one deleted and one edited row give one insert and two updates. Nothing happens when
    ''' not editing or ds is Nothing.
    ''' </summary>
    Private Sub SaveChanges(ByVal ds As TORTERIODataSource)
        If IsEdit And Not ds Is Nothing Then
            'Creates or updates the record into database table.


            ItemsSource.RowStateFilter = DataViewRowState.Added
            For Each Row As DataRowView In ItemsSource
                DBLayer.InsertLookupValue(ds, m_LookupComboBox.LookupBereich, m_LookupComboBox.LookupSubBereich, Row("WERT").ToString, Row("WERT").ToString, Row("ID"), If(ShowValueSort, Row("VALUE_SORT").ToString, Nothing))
            Next


            'for Deleted Records
            ItemsSource.RowStateFilter = DataViewRowState.Deleted
            ' Under the Deleted filter the DataRowView reads the rows' original values, so ID and
            ' WERT are still readable.
            For Each Row As DataRowView In ItemsSource
                DBLayer.UpdateLookupValue(ds, Row("ID"), Row("WERT").ToString, Row("WERT").ToString, True, If(ShowValueSort, Row("VALUE_SORT").ToString, Nothing))
            Next

            ItemsSource.RowStateFilter = DataViewRowState.ModifiedCurrent
            For Each Row As DataRowView In ItemsSource
                DBLayer.UpdateLookupValue(ds, Row("ID"), Row("WERT").ToString, Row("WERT").ToString, False, If(ShowValueSort, Row("VALUE_SORT").ToString, Nothing))
            Next

            ' Accepting resets all row states to Unchanged, so a second call would write nothing.
            If Not m_DeferAccept Then ItemsSource.Table.AcceptChanges()
        End If
    End Sub

    Private Sub Button_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' The new row gets a fresh Guid as ID so the Added pass has a key; other columns are left
        ' unset here.
        Dim Row As DataRowView = ItemsSource.AddNew()
        Row("ID") = Guid.NewGuid

    End Sub

    Private m_CommandDelete As New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnDelete, AddressOf OnCanDelete)
    Public ReadOnly Property CommandDelete As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
        Get
            Return (Me.m_CommandDelete)
        End Get
    End Property
    Private Sub OnDelete(ByVal param As Object)

    End Sub

    ''' <summary>
    ''' The delete command is executable only while IsEdit is True.
    ''' </summary>
    Private Function OnCanDelete(ByVal param As Object) As Boolean
        Return IsEdit
    End Function

    Private Sub Button_Click_1(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If Not dgItems.SelectedItem Is Nothing Then
            If TypeOf dgItems.SelectedItem Is DataRowView Then
                If MsgBox("Möchten Sie diesen Eintrag wirklich löschen?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Löschen...") = MsgBoxResult.Yes Then
                    Dim Item As DataRowView = dgItems.SelectedItem
                    ' Marks the row Deleted for the Deleted pass; a row added in this session is
                    ' removed outright instead, so it is never sent to the database.
                    Item.Delete()
                End If
            End If
        End If
    End Sub

#Region " --- INotifyPropertyChanged Implementation --- "

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Any exception thrown by a handler is caught and discarded, so a failing listener does not
    ''' propagate into the property setter.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal Name As String)
        Try
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(Name))
        Catch ex As Exception

        End Try
    End Sub

#End Region
End Class
