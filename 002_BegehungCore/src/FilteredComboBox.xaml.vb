' Wraps an inner combo box in a control whose base class does the filtering. Selection changes of
' the inner box are raised again through the base, and the search button calls the base search.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.DataVisualization.Charting
Imports TORTERIO.BLL
Imports Microsoft.Windows.Controls

Public Class FilteredComboBox 
    Inherits BaseFilteredComboBox

    Public Sub New()
        InitializeComponent()
        AddHandler cmbInternal.SelectionChanged, Sub(s As Object, e As SelectionChangedEventArgs) Me.RaiseSelectionChanged(s, e)
    End Sub

    Public Overrides ReadOnly Property InternalComboBox As System.Windows.Controls.ComboBox
        Get
            Return cmbInternal
        End Get
    End Property

    Private Sub btnSearch_Click(sender As Object, e As RoutedEventArgs)
        Search_Click()
    End Sub

End Class
