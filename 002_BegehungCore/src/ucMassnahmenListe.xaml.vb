' Code-behind for a control whose constructor only loads its XAML.
Partial Public Class ucMassnahmenListe

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
