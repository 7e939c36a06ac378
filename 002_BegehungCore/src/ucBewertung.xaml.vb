' Code-behind for a control with the dgMassnahmen grid and groups of checkboxes that act as
' single-choice sets. While loaded, it listens to the application's Deactivated event and commits
' pending grid edits when the application loses activation. Checkbox clicks write straight to
' their bindings and clear sibling boxes. Grid selection is copied into the BewertungViewModel's
' SelectedMassnahmen list.
Imports System.Windows
Imports System.Windows.Controls

Public Class ucBewertung

    Private m_ViewModel As BewertungViewModel

    Public Shared ReadOnly AbschnittIDProperty As DependencyProperty = _
    DependencyProperty.Register("AbschnittID", GetType(String), GetType(ucBewertung), New PropertyMetadata(""))

    Public Property AbschnittID() As String
        Get
            Return CStr(GetValue(AbschnittIDProperty))
        End Get
        Set(ByVal value As String)
            SetValue(AbschnittIDProperty, value)
        End Set
    End Property

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Each CommitEdit call commits one level of editing, the cell first and then the row, so
    ''' repeated calls also finish an open row edit before focus leaves the application.
    ''' </summary>
    Private Sub Application_Deactivated(sender As Object, e As EventArgs)
        dgMassnahmen.CommitEdit()
        dgMassnahmen.CommitEdit()
        dgMassnahmen.CommitEdit()
    End Sub

    Private Sub ucBewertung_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If (Application.Current IsNot Nothing) Then
            ' Removing before adding keeps exactly one subscription if Loaded fires again, since
            ' Application.Current outlives this control.
            RemoveHandler Application.Current.Deactivated, AddressOf Application_Deactivated
            AddHandler Application.Current.Deactivated, AddressOf Application_Deactivated
        End If
    End Sub

    Private Sub ucBewertung_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        If (Application.Current IsNot Nothing) Then
            ' Unsubscribing stops the long-lived Application from keeping this control alive and
            ' committing edits to a grid that is no longer shown.
            RemoveHandler Application.Current.Deactivated, AddressOf Application_Deactivated
        End If
    End Sub

    ''' <summary>
    ''' Makes the CheckBoxes in one Panel act like radio buttons that cannot be cleared. Example:
    ''' boxes A, B and C with A checked; clicking B saves B as True, then sets A and C to False and
    ''' saves them. Clicking B again toggles it to False, so the Else branch sets it back to True.
    ''' </summary>
    Private Sub CheckBox_Click(sender As Object, e As RoutedEventArgs)
        If TypeOf (sender) Is CheckBox Then
            Dim chk As CheckBox = CType(sender, CheckBox)

            ' Pushes the clicked value to the source at once, whatever the binding's update
            ' trigger is.
            chk.GetBindingExpression(Primitives.ToggleButton.IsCheckedProperty).UpdateSource()

            If chk.IsChecked = True Then
                ' Requires the box's direct parent to be a Panel, whose CheckBox children form the
                ' group.
                For Each una In CType(chk.Parent, Panel).Children
                    If TypeOf (una) Is CheckBox AndAlso chk IsNot una Then
                        CType(una, CheckBox).IsChecked = False
                        CType(una, CheckBox).GetBindingExpression(Primitives.ToggleButton.IsCheckedProperty).UpdateSource()
                    End If
                Next
            Else
                ' Undoes a click that would uncheck the box, so one box in the group stays
                ' checked.
                chk.IsChecked = True
            End If
        End If
    End Sub

    Private Sub dgMassnahmen_LostFocus(sender As Object, e As RoutedEventArgs) Handles dgMassnahmen.LostFocus
    End Sub

    ''' <summary>
    ''' Builds a new list on every selection change and hands it to the view model, so it always
    ''' holds the current multi-selection; nothing happens when DataContext is not a
    ''' BewertungViewModel.
    ''' </summary>
    Private Sub dgMassnahmen_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgMassnahmen.SelectionChanged
        If TypeOf (Me.DataContext) Is BewertungViewModel Then
            Dim viewModel As BewertungViewModel = CType(Me.DataContext, BewertungViewModel)

            Dim myList As New List(Of DataRowView)

            For Each dataRowView In dgMassnahmen.SelectedItems
                ' The cast requires the grid items to be DataRowView, as they are when the grid is
                ' bound to a DataView.
                myList.Add(CType(dataRowView, DataRowView))
            Next


            viewModel.SelectedMassnahmen = myList
        End If
    End Sub
End Class
