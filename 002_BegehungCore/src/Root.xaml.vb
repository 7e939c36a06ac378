' Hosts the main editing page: a tree of inspection rounds, a template tree and a frame that shows
' the editor page for the selected tree item. Selecting an item picks a XAML page from the item's
' ContentFrame. It loads that round's templates through DBLayer when the round changes, and it
' hands the item to the page once navigation completes. A WMI watcher on the per-user TabletMode
' registry value is created on Loaded and stopped on Unloaded. It switches between desktop and
' tablet layout on the UI thread. In tablet mode, size changes swap the main grid between columns
' and rows, and the element tree can be collapsed through shared visibility state.
Imports System.ComponentModel
Imports System.Management
Imports System.Windows
Imports System.Windows.Controls
Imports TORTERIO.XMLStructure
Imports Microsoft.Win32

''' <summary>
''' Interaction logic for Root.xaml
''' </summary>
Partial Public Class Root
    Inherits Page

    Private m_ViewModel As MainWindowViewModel
    Private m_IsLoaded As Boolean = False
    Private m_Content_ElementBeurteilung As New ElementBeurteilung
    ''' <summary>
    ''' Shared by all Root instances and holds round IDs as strings. Each constructor adds the first
    ''' round's ID without a duplicate check, while RundgangAdded adds only IDs not already present.
    ''' </summary>
    Public Shared Property Rundgaenge As List(Of String) _
        = New List(Of String)
    ''' <summary>
    ''' Starts as Guid.Empty. It holds the round whose templates were last loaded, so moving between
    ''' items of the same round skips the reload; cmdTemplates_Click also opens the template window
    ''' for this round.
    ''' </summary>
    Private m_LastRGID As Guid = Nothing

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Root.Rundgaenge.Add(ModernMain.FirstRundgang.ToString())
        ' New rounds announced by ModernMain are recorded in the shared list, and the round tree
        ' is reloaded.
        AddHandler ModernMain.RundgangAdded, AddressOf RundgangAdded
    End Sub

    ''' <summary>
    ''' Shared and changed only by EnterTabletMode and ExitTabletMode; UpdateModeFromRegistry queues
    ''' a switch only when this flag differs from the registry value.
    ''' </summary>
    Friend Shared m_TabletMode As Boolean = False

    ''' <summary>
    ''' Records which layout gridHorizontal currently has. ChangeToHochformat and ChangeToQuerformat
    ''' rebuild only when it differs, and ShowHideElementTree uses it to choose column 0 or row 0.
    ''' </summary>
    Private m_ActualRatio As AspectRatio = AspectRatio.Querformat

    Private Sub Root_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) _
        Handles Me.Loaded

        If m_IsLoaded = False Then
            m_IsLoaded = True
        End If

        ' The catch is empty, so a failed registry read or WMI setup leaves the desktop layout in
        ' place and WindowManager.Initialize still runs.
        Try
            ' Applies the current mode once at load; the watcher only reports later changes.
            UpdateModeFromRegistry()

            Dim user = System.Security.Principal.WindowsIdentity.GetCurrent()
            If user IsNot Nothing AndAlso user.User IsNot Nothing Then
                ' RegistryValueChangeEvent cannot watch HKEY_CURRENT_USER, so the query targets
                ' the current user's hive under HKEY_USERS by SID. That is the same key
                ' UpdateModeFromRegistry reads through HKEY_CURRENT_USER. The doubled backslashes
                ' are WQL string escapes.
                Dim query As New EventQuery(String.Format("SELECT * FROM RegistryValueChangeEvent WHERE Hive='HKEY_USERS' AND KeyPath='{0}\\SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\ImmersiveShell' AND ValueName='TabletMode'", user.User.Value))
                ' Stored on ModernMain so that Root_Unloaded can stop and dispose it; each load
                ' creates a new watcher.
                ModernMain.ManagementEventWatcher = New ManagementEventWatcher(query)
                AddHandler ModernMain.ManagementEventWatcher.EventArrived, AddressOf ManagementEventWatcher_EventArrived
                ' When the watcher stops, the handler is detached so it no longer calls into this
                ' page.
                AddHandler ModernMain.ManagementEventWatcher.Stopped, Sub()
                                                                          RemoveHandler ModernMain.ManagementEventWatcher.EventArrived, AddressOf ManagementEventWatcher_EventArrived
                                                                      End Sub
                ' Events are raised on a WMI worker thread, which is why UpdateModeFromRegistry
                ' dispatches its layout changes.
                ModernMain.ManagementEventWatcher.Start()
            End If

        Catch ex As Exception

        End Try

        ' Hands ucWindowManager to WindowManager before any ShowModal call, such as the one in
        ' cmdTemplates_Click.
        WindowManager.Initialize(ucWindowManager)
    End Sub

    ''' <summary>
    ''' Chooses the page for the new selection, reloads templates only when the round changes, and
    ''' then navigates the frame; FrameContent_Navigated passes the item on to the page afterwards.
    ''' </summary>
    Private Sub OnSelectedItemChanged(sender As Object,
                                      e As System.EventArgs) _
        Handles trvRundgaenge.SelectedItemChanged
        ' Used when nothing is selected, when the item is not a RundgangBase, or when its
        ' ContentFrame is empty.
        Dim strContentPath As New Uri("/Begehung.Core;component/BegehungEdit/Content/EmptySelection.xaml",
                                      UriKind.Relative)

        If TypeOf trvRundgaenge.SelectedItem Is RundgangBase Then
            With TryCast(trvRundgaenge.SelectedItem, RundgangBase)
                If .ContentFrame <> String.Empty Then
                    ' With ContentFrame "/Content/X.xaml", the raw path
                    ' ".../BegehungEdit//Content/X.xaml" collapses to
                    ' ".../BegehungEdit/Content/X.xaml"; a value without a leading slash passes
                    ' through unchanged.
                    strContentPath = New Uri($"/Begehung.Core;component/BegehungEdit/{ .ContentFrame}".Replace("//",
                                                                                                      "/"),
                                             UriKind.Relative)
                End If
            End With
        End If

        If trvRundgaenge.SelectedItem IsNot Nothing Then
            ' Any non-null selection must be a RundgangBase, because DirectCast throws for other
            ' types.
            Dim actRG_ID As Guid = DirectCast(trvRundgaenge.SelectedItem,
                                              RundgangBase).RgId
            ' Example: selecting two elements of round A loads its templates once; switching to
            ' round B loads them again.
            If m_LastRGID <> actRG_ID Then
                m_LastRGID = actRG_ID
                Dim actualRundgang As Rundgang = (From Rundgang In trvRundgaenge.Rundgaenge
                                                  Where Rundgang.RgId = actRG_ID).FirstOrDefault

                ' An existing TORTERIOSqlServerDS is kept. Any other or missing source is replaced
                ' by a SQL CE source opened from the selected round's file.
                If DBLayer.DataSource Is Nothing OrElse Not TypeOf DBLayer.DataSource Is TORTERIOSqlServerDS Then
                    DBLayer.DataSource = New TORTERIOSqlCEServerDS(actualRundgang.FileName)
                End If

                ' Templates are read from whichever data source is current after the check above,
                ' filtered by the round ID.
                trvTemplates.LoadRGTemplates(DBLayer.DataSource,
                                             actRG_ID)
            End If
        End If

        ' Setting Frame.Source to the URI it already holds does not navigate, so Navigated would
        ' not fire. Calling the handler directly pushes the newly selected item into the page
        ' already shown.
        If FrameContent.Source IsNot Nothing AndAlso
           FrameContent.Source.ToString = strContentPath.ToString Then
            FrameContent_Navigated(Me,
                                   Nothing)
        End If
        FrameContent.Source = strContentPath
    End Sub

    ''' <summary>
    ''' Gives the new selection to pages that implement IContent. It also merges this page's
    ''' resource dictionaries into the loaded control; the Contains check stops duplicates when the
    ''' handler is called again for an unchanged page, and e may be Nothing then.
    ''' </summary>
    Private Sub FrameContent_Navigated(sender As Object, e As System.Windows.Navigation.NavigationEventArgs) _
        Handles FrameContent.Navigated
        If TypeOf FrameContent.Content Is IContent Then
            DirectCast(FrameContent.Content, IContent).Element = DirectCast(trvRundgaenge.SelectedItem, RundgangBase)
        End If

        If TypeOf FrameContent.Content Is Control Then
            For Each resDict As ResourceDictionary In Resources.MergedDictionaries
                If Not DirectCast(FrameContent.Content, Control).Resources.MergedDictionaries.Contains(resDict) Then
                    DirectCast(FrameContent.Content, Control).Resources.MergedDictionaries.Add(resDict)
                End If
            Next
        End If
    End Sub

    Private Sub muiFrameContent_Navigating(sender As Object, e As System.Windows.Navigation.NavigatingCancelEventArgs) _
        Handles FrameContent.Navigating
        ' Back navigation is cancelled, so the frame content changes only through tree selection.
        If e.NavigationMode = System.Windows.Navigation.NavigationMode.Back Then
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Adds the ID only if it is new, but reloads the round tree on every call.
    ''' </summary>
    Private Sub RundgangAdded(RG_ID As Guid)
        If Not Rundgaenge.Contains(RG_ID.ToString) Then
            Rundgaenge.Add(RG_ID.ToString)
        End If
        trvRundgaenge.ReloadRundgaenge()
    End Sub

    Private Sub Root_SizeChanged(sender As Object, e As SizeChangedEventArgs) _
        Handles Me.SizeChanged
        If m_TabletMode Then
            ' On the first layout the previous size is 0x0, so 0/0 gives NaN, which is treated as
            ' landscape. Example: 1280x800 gives 1.6, which is landscape; 800x1280 gives 0.625,
            ' which is portrait. A square counts as landscape.
            Dim prevRatio As Double = e.PreviousSize.Width/e.PreviousSize.Height
            Dim newRatio As Double = e.NewSize.Width/e.NewSize.Height

            If prevRatio >= 1 OrElse Double.IsNaN(prevRatio) Then
                'Prev: landscape
                If newRatio < 1 Then
                    'Changed to portrait
                    ChangeToHochformat()
                End If
            Else
                'Prev: portrait
                If newRatio >= 1 Then
                    'Changed to landscape
                    ChangeToQuerformat()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Replaces the column layout with three rows: element tree (2*), splitter (Auto) and content
    ''' (4*). Example: with 900 px left after the splitter, the tree gets 300 px and the content
    ''' gets 600 px. It runs only from landscape.
    ''' </summary>
    Private Sub ChangeToHochformat()
        If m_ActualRatio = AspectRatio.Querformat Then
            gridHorizontal.ColumnDefinitions.Clear()
            ' MaxHeight 5000 acts as unlimited and 0 hides the tree. These must match the values
            ' that ShowHideElementTree writes.
            gridHorizontal.RowDefinitions.Add(New RowDefinition _
                                                  With {.Height = New GridLength(2,
                                                                                 GridUnitType.Star),
                                                        .MaxHeight = If(Root.ElementTreeVisible,
                                                                        5000,
                                                                        0)})
            gridHorizontal.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength _
                                                                          (0,
                                                                           GridUnitType.Auto)})
            gridHorizontal.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength _
                                                                          (4,
                                                                           GridUnitType.Star)})
            ' In the row layout the splitter named splitVertical is the one shown.
            splitHorizontal.Visibility = Windows.Visibility.Collapsed
            splitVertical.Visibility = Windows.Visibility.Visible
            m_ActualRatio = AspectRatio.Hochformat
        End If
    End Sub

    Private Sub ChangeToQuerformat()
        If m_ActualRatio = AspectRatio.Hochformat Then
            gridHorizontal.RowDefinitions.Clear()
            gridHorizontal.ColumnDefinitions.Add(New ColumnDefinition _
                                                     With {.Width = New GridLength(2,
                                                                                   GridUnitType.Star),
                                                           .MaxWidth = If(Root.ElementTreeVisible,
                                                                          5000,
                                                                          0)})
            gridHorizontal.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength _
                                                                            (0,
                                                                             GridUnitType.Auto)})
            gridHorizontal.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength _
                                                                            (4,
                                                                             GridUnitType.Star)})
            splitVertical.Visibility = Windows.Visibility.Collapsed
            splitHorizontal.Visibility = Windows.Visibility.Visible
            m_ActualRatio = AspectRatio.Querformat
        End If
    End Sub

    ''' <summary>
    ''' Tablet layout: the inline template tree is replaced by the cmdTemplates button, the element
    ''' dock spans three rows, splitters widen from 6 to 10 px and the round tree's scrollbars are
    ''' hidden.
    ''' </summary>
    Private Sub EnterTabletMode()
        m_TabletMode = True

        splTemplates.Visibility = Windows.Visibility.Collapsed
        txtTemplates.Visibility = Windows.Visibility.Collapsed
        trvTemplates.Visibility = Windows.Visibility.Collapsed
        cmdTemplates.Visibility = Windows.Visibility.Visible
        dpElementTree.SetValue(Grid.RowSpanProperty, 3)
        splitHorizontal.Width = 10
        splitVertical.Height = 10
        trvRundgaenge.trvRundgaenge.SetValue(ScrollViewer.HorizontalScrollBarVisibilityProperty,
                                             System.Windows.Controls.ScrollBarVisibility.Hidden)
        trvRundgaenge.trvRundgaenge.SetValue(ScrollViewer.VerticalScrollBarVisibilityProperty,
                                             System.Windows.Controls.ScrollBarVisibility.Hidden)

        ' Orientation is checked immediately, because Root_SizeChanged reacts only to later size
        ' changes. A zero height yields NaN or Infinity here, and both keep the landscape layout.
        If (Me.ActualWidth/Me.ActualHeight) < 1 Then
            ChangeToHochformat()
        End If

        ' Entering tablet mode collapses the element tree if it is shown.
        If Root.ElementTreeVisible Then
            ShowHideElementTree()
        End If
    End Sub

    Private Sub ExitTabletMode()
        m_TabletMode = False

        splTemplates.Visibility = Windows.Visibility.Visible
        txtTemplates.Visibility = Windows.Visibility.Visible
        trvTemplates.Visibility = Windows.Visibility.Visible
        cmdTemplates.Visibility = Windows.Visibility.Collapsed
        dpElementTree.SetValue(Grid.RowSpanProperty, 1)
        splitHorizontal.Width = 6
        splitVertical.Height = 6
        trvRundgaenge.trvRundgaenge.SetValue(ScrollViewer.HorizontalScrollBarVisibilityProperty,
                                             System.Windows.Controls.ScrollBarVisibility.Auto)
        trvRundgaenge.trvRundgaenge.SetValue(ScrollViewer.VerticalScrollBarVisibilityProperty,
                                             System.Windows.Controls.ScrollBarVisibility.Auto)
        ' Desktop mode always returns to the column layout. This happens before
        ' ShowHideElementTree, so that it edits column 0 rather than a row that no longer exists.
        ChangeToQuerformat()

        ' Desktop mode always ends with the element tree visible.
        If Root.ElementTreeVisible = False Then
            ShowHideElementTree()
        End If
    End Sub

    Private Sub ManagementEventWatcher_EventArrived(sender As Object,
                                                    e As EventArrivedEventArgs)
        ' Runs on the WMI thread; only the registry read happens here, and the layout work is
        ' queued.
        UpdateModeFromRegistry() 'Do update 
    End Sub

    Private Sub UpdateModeFromRegistry()
        ' A missing key yields Nothing and a missing value yields the default 0; CInt turns both
        ' into 0, meaning desktop mode.
        If CInt(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\SOFTWARE\Microsoft\Windows\CurrentVersion\ImmersiveShell",
                                                  "TabletMode",
                                                  0)) = 1 Then
            If m_TabletMode = False Then
                ' Layout objects belong to the UI thread, so the switch is queued through the
                ' page's Dispatcher.
                Dispatcher.BeginInvoke(New Action(AddressOf EnterTabletMode))
            End If
        Else
            If m_TabletMode Then
                Dispatcher.BeginInvoke(New Action(AddressOf ExitTabletMode))
            End If
        End If
    End Sub

    ''' <summary>
    ''' The button is visible only in tablet mode. It opens the template tree for the last loaded
    ''' round, which is Guid.Empty if no round has been selected yet.
    ''' </summary>
    Private Sub cmdTemplates_Click(sender As Object, e As RoutedEventArgs)
        Dim window As New TemplateTreeWindow(m_LastRGID)
        ' Scrollbars are hidden in the window as well, to match the tablet styling of the round
        ' tree.
        If m_TabletMode Then
            window.ucTemplateTree.trvTemplates.SetValue(ScrollViewer.HorizontalScrollBarVisibilityProperty,
                                                 System.Windows.Controls.ScrollBarVisibility.Hidden)
            window.ucTemplateTree.trvTemplates.SetValue(ScrollViewer.VerticalScrollBarVisibilityProperty,
                                                 System.Windows.Controls.ScrollBarVisibility.Hidden)
        End If
        WindowManager.ShowModal(window,
                                600,
                                Double.NaN)
    End Sub

    ''' <summary>
    ''' Hochformat is the row layout used when width/height &lt; 1; Querformat is the column layout
    ''' used otherwise.
    ''' </summary>
    Private Enum AspectRatio
        Hochformat
        Querformat
    End Enum

    ''' <summary>
    ''' Shared flag read by the layout rebuilds when they size the first row or column; only
    ''' ShowHideElementTree toggles it.
    ''' </summary>
    Public Shared Property ElementTreeVisible As Boolean = True

    Private m_LastElementTreeHeight As Double
    Private m_LastElementTreeWidth As Double

    ''' <summary>
    ''' Hides or shows the element tree by setting the first column's MaxWidth (landscape) or the
    ''' first row's MaxHeight (portrait) to 0 or 5000 rather than removing it, so the other
    ''' definitions keep their star sizes. Both splitters are disabled while the tree is hidden, and
    ''' m_ActualRatio must match the current definitions.
    ''' </summary>
    Public Sub ShowHideElementTree()
        If ElementTreeVisible Then
            If m_ActualRatio = AspectRatio.Querformat Then
                gridHorizontal.ColumnDefinitions(0).MaxWidth = 0
            Else
                gridHorizontal.RowDefinitions(0).MaxHeight = 0
            End If

            splitVertical.IsEnabled = False
            splitHorizontal.IsEnabled = False
            ElementTreeVisible = False
        Else
            If m_ActualRatio = AspectRatio.Querformat Then
                gridHorizontal.ColumnDefinitions(0).MaxWidth = 5000
            Else
                gridHorizontal.RowDefinitions(0).MaxHeight = 5000
            End If

            splitVertical.IsEnabled = True
            splitHorizontal.IsEnabled = True
            ElementTreeVisible = True
        End If
    End Sub

    Private Sub Root_Unloaded(sender As Object, e As System.Windows.RoutedEventArgs) _
        Handles Me.Unloaded
        ' The watcher is recreated in Root_Loaded, so it is stopped and released here.
        Try
            If ModernMain.ManagementEventWatcher IsNot Nothing Then
                ' The Stopped lambda removes the same handler again; removing a handler that is
                ' not attached does nothing.
                RemoveHandler ModernMain.ManagementEventWatcher.EventArrived, AddressOf ManagementEventWatcher_EventArrived
                ModernMain.ManagementEventWatcher.Stop()
                ModernMain.ManagementEventWatcher.Dispose()
            End If
        Catch ex As Exception

        End Try
    End Sub


End Class

''' <summary>
''' Interaction logic for Settings.xaml
''' </summary>
Partial Public Class Settings
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' The settings page only loads its XAML.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
