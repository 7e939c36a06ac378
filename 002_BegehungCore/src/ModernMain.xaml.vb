' Main WPF window that takes its data source and starting Rundgang either from application
' properties (online mode) or from constructor arguments, and stores them in shared state. Once
' loaded, it replaces its own content with a new Root control. Shared properties and the shared
' RundgangAdded event let other code read the starting Rundgang, customer name and user ID, and be
' told when AddRundgang is called. A zoom click handler scales the element below the window.
' Closing stops a shared ManagementEventWatcher, and once closed the whole process exits.
Imports System.Management
Imports System.Windows
Imports System.Windows.Media.Animation
Imports TORTERIO.BLL.Localization
Imports TORTERIO.Localization
Imports System.ComponentModel

Public Class ModernMain

    ''' <summary>
    ''' Declared Shared, so handlers subscribe once for the class rather than per window, and
    ''' AddRundgang on any instance reaches them all.
    ''' </summary>
    Public Shared Event RundgangAdded(ByVal RG_ID As Guid)

    Private m_Root As Root

    Public Shared Property FirstRundgang As Guid

    Public Shared Property CustomerName As String

    Public Shared Property UserID As Integer?

    Public Sub New()
        InitializeComponent()
        ' Dieser Aufruf ist für den Designer erforderlich.

        If Not System.Windows.Application.Current Is Nothing Then
            With System.Windows.Application.Current
                ' Only when the IsOnline flag is set are the title, data source and start Rundgang
                ' taken from application properties; a missing CustomerName becomes an empty
                ' string and a missing UserId stays Nothing.
                If .Properties.Contains("IsOnline") AndAlso .Properties("IsOnline") = True Then
                    .MainWindow.Title = CType(TORTERIOResourceManager.SR, ResourceManager).GetResource("BGH.OnlineEdit.Title$ONLINE_EDIT")
                    DBLayer.DataSource = CType(.Properties("DataSource"), TORTERIO.XMLStructure.TORTERIODataSource)
                    FirstRundgang = CType(.Properties("RgId"), Guid)
                    CustomerName = If(.Properties.Contains("CustomerName"), CType(.Properties("CustomerName"), String), "")
                    UserID = If(.Properties.Contains("UserId"), CType(.Properties("UserId"), Integer?), Nothing)
                End If

            End With
        End If


        ' Initialisierungen nach dem InitializeComponent() Aufruf hinzufügen.
    End Sub

    Public Sub New(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource, ByVal rgid As Guid)
        ' The parameterless constructor runs first, so the arguments given here overwrite any data
        ' source and Rundgang it took from application properties.
        Me.New()
        DBLayer.DataSource = ds
        FirstRundgang = rgid
    End Sub

    Public Sub AddRundgang(rgid As Guid)
        RaiseEvent RundgangAdded(rgid)
    End Sub

    Private Sub ModernMain_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Try
            ' The assembly version is appended to whatever title is already set, including the
            ' online-edit title.
            Title = Title & " " & My.Application.Info.Version.ToString
            m_Root = New Root
            Me.Content = m_Root
        Catch ex As Exception
            TORTERIO.LogHandler.ShowError(GetType(ModernMain), "Fehler beim Laden des Fensters.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' 25.08.94 für die Zoomfuktionalität
    ''' </summary>
    Private Sub OnZoomButtonClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            Dim slctObject As System.Windows.DependencyObject
            Dim tmpObject As System.Windows.DependencyObject
            Dim uitmpControl As System.Windows.Controls.Grid

            ' Walks up the visual tree from the content until the window itself is reached;
            ' tmpObject then holds the topmost element just below the window.
            slctObject = System.Windows.Media.VisualTreeHelper.GetParent(CType(Me.Content, System.Windows.DependencyObject))
            tmpObject = Nothing

            While Not TypeOf (slctObject) Is ModernMain
                tmpObject = slctObject
                slctObject = System.Windows.Media.VisualTreeHelper.GetParent(slctObject)
            End While

            ' Only a Grid at that position is scaled; otherwise the click does nothing.
            If TypeOf (tmpObject) Is System.Windows.Controls.Grid Then
                If TypeOf (sender) Is System.Windows.Controls.Button Then
                    Dim ButtonValue As Double = 1
                    uitmpControl = DirectCast(tmpObject, System.Windows.Controls.Grid)
                    ' The button's content selects the factor. "150%" gives 1.5, and any other
                    ' text leaves 1, which resets the zoom to 100%.
                    Select Case DirectCast(sender, System.Windows.Controls.Button).Content
                        Case "125%"
                            ButtonValue = 1.25
                        Case "150%"
                            ButtonValue = 1.5
                        Case "200%"
                            ButtonValue = 2
                    End Select
                    'Erzeuge die Transformationshinzufügen
                    ScaleTransform = New System.Windows.Media.ScaleTransform(ButtonValue, ButtonValue)
                    'Transformation der Grid hinzufügen
                    uitmpControl.LayoutTransform = ScaleTransform
                    'Layout neu berechnen, anstatt 'grdMain.InvalidateArrange
                    uitmpControl.UpdateLayout()
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Holds the transform applied by the most recent zoom click; each click replaces it with a new
    ''' one.
    ''' </summary>
    Public Shared ScaleTransform As System.Windows.Media.Transform

    Protected Overrides Sub OnManipulationBoundaryFeedback(ByVal e As System.Windows.Input.ManipulationBoundaryFeedbackEventArgs)
        ' Sperrt das BounceVerhalten auf dem Touch PC
        e.Handled = True
    End Sub

    Friend Shared ManagementEventWatcher As ManagementEventWatcher

    Private Sub ModernMain_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' The watcher stays Nothing unless other code assigned it, so there may be nothing to
        ' stop.
        If ManagementEventWatcher IsNot Nothing Then
            ManagementEventWatcher.Stop()
            ManagementEventWatcher.Dispose()
        End If
    End Sub

    Private Sub cmdTree_Click(sender As Object, e As RoutedEventArgs)
        ' m_Root is assigned in the Loaded handler; it stays Nothing if creating it failed there.
        If m_Root IsNot Nothing Then m_Root.ShowHideElementTree()
    End Sub

    Private Sub ModernMain_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' Ends the process with exit code 0 as soon as this window is closed, even if other
        ' windows or threads are still running.
        Environment.Exit(0)
    End Sub

End Class
