' User control for one appointment. Releasing the mouse over it marks its Appointment data context
' selected and, when a Calendar is attached, reports it through UpdateSelection.
Imports System.Windows.Input

Namespace Calendar
Public Class AppointmentItem
    Inherits System.Windows.Controls.UserControl

    Friend Property Calendar As Calendar

    Private Sub AppointmentItem_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseUp

        If TypeOf Me.DataContext Is Appointment Then
            DirectCast(Me.DataContext, Appointment).IsSelected = True
            If Calendar IsNot Nothing Then
                Calendar.UpdateSelection(Nothing, DirectCast(Me.DataContext, Appointment))
            End If
        End If

    End Sub

End Class
End Namespace
