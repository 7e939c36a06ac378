Imports System.Windows.Controls
Imports System.Windows.Input

''' <summary>
''' Interaction logic for ucStoffe.xaml
''' </summary>
Partial Public Class ucStoffe

    Private Sub Label_MouseEnter(sender As Object, e As MouseEventArgs)
    End Sub


End Class
