Imports System.Windows.Input

''' <summary>
''' Interaction logic for ucGeraete.xaml
''' </summary>
Partial Public Class ucGeraete


    ''' <summary>
    ''' The Label's MouseEnter in ucGeraete.xaml names this handler, so renaming it breaks the
    ''' build.
    ''' </summary>
    Private Sub Label_MouseEnter(sender As Object, e As MouseEventArgs)
    End Sub

End Class
