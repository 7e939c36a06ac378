' Code-behind for a control whose constructor only loads its XAML.
Partial Public Class UserControl1

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
