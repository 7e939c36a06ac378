' Partial code-behind for the ucGeraeteIntern WPF control, declaring mouse handlers that XAML
' event attributes can reference.
Option Strict Off
Imports System.Windows.Input

Partial Public Class ucGeraeteIntern


    Private Sub Label_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)

    End Sub


    Private Sub ElDat_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

    End Sub

End Class
