' Closes this window when its MassnahmenErsatzViewModel data context raises CloseView, moving that
' subscription from the old context to the new one on every context change, so only the current
' view model can close it.
Imports System.Windows
Imports System.Windows.Forms

Public Class ucMassnahmenErsatz

    Private Sub ucMassnahmenErsatz_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If e.OldValue IsNot Nothing _
            AndAlso TypeOf e.OldValue Is MassnahmenErsatzViewModel Then
            ' Unsubscribing here keeps a replaced view model from still closing this window later.
            RemoveHandler CType(e.OldValue, MassnahmenErsatzViewModel).CloseView,
                         New MassnahmenErsatzViewModel.CloseViewEventHandler(AddressOf CloseView)
        End If

        If e.NewValue IsNot Nothing _
            AndAlso TypeOf Me.DataContext Is MassnahmenErsatzViewModel Then
            AddHandler CType(e.NewValue, MassnahmenErsatzViewModel).CloseView,
                         New MassnahmenErsatzViewModel.CloseViewEventHandler(AddressOf CloseView)
        End If

    End Sub

    ''' <summary>
    ''' Receives the view model's Windows Forms DialogResult and turns it into this window's result
    ''' before closing.
    ''' </summary>
    Private Sub CloseView(result As DialogResult)
        ' OK and Yes become True; every other DialogResult becomes False.
        Me.DialogResult = (result = System.Windows.Forms.DialogResult.OK OrElse result = System.Windows.Forms.DialogResult.Yes)
        Me.Close()
    End Sub
End Class
