' Code-behind for a view whose constructor only loads its XAML.
Partial Public Class GePruefListView

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
