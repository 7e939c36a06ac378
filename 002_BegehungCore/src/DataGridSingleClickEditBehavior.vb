' Attached behavior that lets a WPF DataGrid start editing a cell, or toggle a check box, with a
' single left click. Setting SingleClickEdit to True hooks three grid events, and False unhooks
' them. The state lives in shared fields used by every grid. One field holds the last clicked
' cell, so an edit still open there is committed when another cell is clicked. Another holds the
' item selected around an edit, which is re-selected after a committed edit so the selection
' survives the commit.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports TORTERIO

Public Class DataGridSingleClickEditBehavior

    Shared m_DataGrid As DataGrid
    Shared m_DataGridCell As DataGridCell
    ''' <summary>
    ''' Item to re-select after a committed edit; it is set when editing begins and when a click
    ''' selects a row that was not selected.
    ''' </summary>
    Shared m_TempSelectedItem As Object

    Public Shared ReadOnly SingleClickEditProperty As DependencyProperty = DependencyProperty.RegisterAttached("SingleClickEdit", GetType(Boolean), GetType(DataGridSingleClickEditBehavior), New PropertyMetadata(False, AddressOf OnSingleClickEditChanged))

    Public Shared Function GetSingleClickEdit(obj As DependencyObject) As Boolean
        Return obj.GetValue(SingleClickEditProperty)
    End Function

    Public Shared Sub SetSingleClickEdit(obj As DependencyObject, value As Boolean)
        obj.SetValue(SingleClickEditProperty, value)
    End Sub

    ''' <summary>
    ''' Non-DataGrid targets are ignored; because the handlers are shared methods, each add and
    ''' remove pairs up for the same grid.
    ''' </summary>
    Private Shared Sub OnSingleClickEditChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        m_DataGrid = TryCast(d, DataGrid)
        If m_DataGrid Is Nothing Then
            Return
        End If

        If CBool(e.NewValue) Then
            AddHandler m_DataGrid.PreviewMouseLeftButtonDown, AddressOf DataGrid_PreviewMouseLeftButtonDown
            AddHandler m_DataGrid.BeginningEdit, AddressOf DataGrid_BeginningEdit
            AddHandler m_DataGrid.CellEditEnding, AddressOf DataGrid_CellEditEnding
        Else
            RemoveHandler m_DataGrid.PreviewMouseLeftButtonDown, AddressOf DataGrid_PreviewMouseLeftButtonDown
            RemoveHandler m_DataGrid.BeginningEdit, AddressOf DataGrid_BeginningEdit
            RemoveHandler m_DataGrid.CellEditEnding, AddressOf DataGrid_CellEditEnding
        End If
    End Sub

    Private Shared Sub DataGrid_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Try
            Dim dataGrid As DataGrid = TryCast(sender, DataGrid)
            If dataGrid Is Nothing Then
                Return
            End If
            ' Hit-tests the click position and walks up from the visual that was hit to the cell
            ' that contains it.
            Dim cell As DataGridCell = GetParentOfType(Of DataGridCell)(VisualTreeHelper.HitTest(dataGrid, e.GetPosition(dataGrid)).VisualHit)
            Dim row As DataGridRow = GetRowFromCell(cell, dataGrid)

            Dim curCellInfo As DataGridCellInfo = If(cell Is Nothing, Nothing, New DataGridCellInfo(cell))

            ' A click on another cell while the previously clicked cell is still editing ends that
            ' edit and commits it in that cell's own grid, which can differ from the clicked grid
            ' because the field is shared.
            If cell IsNot Nothing AndAlso m_DataGridCell IsNot Nothing AndAlso Not Object.ReferenceEquals(m_DataGridCell, cell) AndAlso m_DataGridCell.IsEditing Then
                Dim prevDataGrid As DataGrid = GetParentOfType(Of DataGrid)(m_DataGridCell)
                If prevDataGrid IsNot Nothing Then
                    m_DataGridCell.IsEditing = False
                    prevDataGrid.CommitEdit()
                End If
            End If

            ' Cell, row and cell info are recomputed from a fresh hit test after the possible
            ' commit above.
            Dim hitTestResults = VisualTreeHelper.HitTest(dataGrid, e.GetPosition(dataGrid))
            cell = GetParentOfType(Of DataGridCell)(hitTestResults.VisualHit)
            row = GetRowFromCell(cell, dataGrid)
            curCellInfo = If(cell Is Nothing, Nothing, New DataGridCellInfo(cell))

            ' Clicks on a button that has a command stay unhandled, so the button runs its command
            ' instead of starting an edit.
            Dim button = GetParentOfType(Of Button)(hitTestResults.VisualHit)
            If button IsNot Nothing AndAlso button.Command IsNot Nothing Then
                e.Handled = False
                Return
            End If

            If cell IsNot Nothing Then
                m_DataGridCell = cell
                ' Selecting the row here records its item, so CellEditEnding can restore the
                ' selection later.
                If row IsNot Nothing AndAlso Not row.IsSelected Then
                    row.IsSelected = True
                    m_TempSelectedItem = row.Item
                End If

                ' Check box cells are toggled directly and the binding is pushed to the source at
                ' once, so one click changes the value without entering edit mode; marking the
                ' event handled stops the grid's own click processing.
                If TypeOf cell.Column Is DataGridCheckBoxColumn OrElse TypeOf cell.Content Is CheckBox Then
                    Dim checkBox As CheckBox = TryCast(cell.Content, CheckBox)
                    If checkBox IsNot Nothing Then
                        checkBox.IsChecked = Not checkBox.IsChecked
                        Dim be As BindingExpression = checkBox.GetBindingExpression(CheckBox.IsCheckedProperty)
                        If be IsNot Nothing Then
                            be.UpdateSource()
                        End If
                    End If
                    e.Handled = True
                Else
                    ' Other cells become current and enter edit mode; a cell already editing lets
                    ' the click pass through to its editor.
                    If Not cell.IsEditing Then
                        dataGrid.CurrentCell = curCellInfo
                        dataGrid.BeginEdit()
                        e.Handled = True
                    End If
                End If

            End If
        Catch ex As Exception
            ' Exceptions are logged and not rethrown, so they do not propagate out of the mouse
            ' event handler.
            LogHandler.LogError(GetType(DataGridSingleClickEditBehavior), "DataGrid_PreviewMouseLeftButtonDown.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing for a Nothing cell; otherwise it returns the row container that holds the
    ''' cell inside this grid.
    ''' </summary>
    Public Shared Function GetRowFromCell(cell As DataGridCell, dataGrid As DataGrid) As DataGridRow
        If cell IsNot Nothing Then
            Return DirectCast(ItemsControl.ContainerFromElement(dataGrid, cell), DataGridRow)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Records the grid's selection as editing starts, which overwrites any item stored by the
    ''' click handler.
    ''' </summary>
    Private Shared Sub DataGrid_BeginningEdit(sender As Object, e As DataGridBeginningEditEventArgs)
        m_TempSelectedItem = DirectCast(sender, DataGrid).SelectedItem
    End Sub

    ''' <summary>
    ''' Only committed edits restore the selection; clearing SelectedItem and then setting it again
    ''' raises a selection change even when the same item was already selected.
    ''' </summary>
    Private Shared Sub DataGrid_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs)
        If e.EditAction = DataGridEditAction.Commit Then
            Dim dataGrid As DataGrid = DirectCast(sender, DataGrid)
            dataGrid.CommitEdit()

            Dim tempItem = m_TempSelectedItem
            If tempItem IsNot Nothing Then
                dataGrid.SelectedItem = Nothing
                dataGrid.SelectedItem = tempItem
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts at the element's parent, so the element itself is never returned; returns Nothing
    ''' when no ancestor is of type T.
    ''' </summary>
    Public Shared Function GetParentOfType(Of T As DependencyObject)(depObj As DependencyObject) As T
        If depObj Is Nothing Then
            Return Nothing
        End If

        Dim parent = VisualTreeHelper.GetParent(depObj)
        While parent IsNot Nothing AndAlso Not TypeOf parent Is T
            parent = VisualTreeHelper.GetParent(parent)
        End While
        Return TryCast(parent, T)
    End Function

End Class
