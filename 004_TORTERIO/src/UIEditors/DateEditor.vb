' Lets the user pick a date on a month calendar or mark it empty with a check box; DateValue reads
' Nothing while the box is checked, and the handler disables the calendar meanwhile.
Namespace UIEditors
Public Class DateEditor

    Public Property DateValue() As Date?
        Get
            If Me.chkDateEmpty.Checked Then
                Return Nothing
            Else
                ' SelectionStart is the first day, so a selected range yields its start date.
                Return Me.moncal.SelectionStart
            End If
        End Get

        Set(ByVal value As Date?)
            If value Is Nothing Then
                Me.chkDateEmpty.Checked = True
            Else
                ' A date only moves the selection; the check box keeps its state, and the getter
                ' returns Nothing while it stays checked.
                Me.moncal.SelectionStart = value.Value
            End If
        End Set

    End Property

    Private Sub chkDateEmpty_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkDateEmpty.CheckedChanged
        Me.moncal.Enabled = (Me.chkDateEmpty.Checked = False)
    End Sub
End Class
End Namespace
