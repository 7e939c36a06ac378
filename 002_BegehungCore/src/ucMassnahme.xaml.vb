''' <summary>
''' Empty user control whose content comes from its XAML.
''' </summary>
Public Class ucMassnahme
    Inherits System.Windows.Controls.UserControl

End Class
