' Code-behind for a filter window. It hands its data grid, filter control and OK button to the
' base window through overridden properties. It also routes its button clicks and grid selection
' changes to the base class handlers.
Imports System.Windows
Imports System.Windows.Controls
Imports TORTERIO.BLL
Imports TORTERIO.Wpf
Imports Microsoft.Windows.Controls

Public Class FilterWindow  
    Inherits BaseFilterWindow

    Public Overrides ReadOnly Property dgSource As Microsoft.Windows.Controls.DataGrid
        Get
            Return dgItems
        End Get
    End Property

    Public Overrides ReadOnly Property bOK As Button
        Get
            Return btnOK
        End Get
    End Property

    Public Overrides ReadOnly Property dgSourceFilter As TORTERIO.Wpf.Controls.DataViewFilter
        Get
            Return dgFilter
        End Get
    End Property

    ''' <summary>
    ''' The base constructor runs before InitializeComponent, so dgItems, btnOK and dgFilter are
    ''' still Nothing while it runs, and the overridden properties return Nothing to it.
    ''' </summary>
    Public Sub New(ByVal itemsSource As DataView, ByVal cmb As ComboBox)
        MyBase.New(itemsSource, cmb)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    ''' <summary>
    ''' Same as the other constructor, plus a hiddenColumns string that is passed unchanged to the
    ''' base.
    ''' </summary>
    Public Sub New(ByVal ItemsSource As DataView, ByVal Cmb As ComboBox, ByVal hiddenColumns As String)
        MyBase.New(ItemsSource, Cmb, hiddenColumns)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        OK_Click(sender, e)
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        Cancel_Click(sender, e)
    End Sub

    Private Sub dgItems_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgItems.SelectionChanged
        dgSource_SelectionChanged(sender, e)
    End Sub

End Class
