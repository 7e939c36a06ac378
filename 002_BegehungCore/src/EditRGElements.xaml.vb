''' <summary>
''' Dialog UI part whose only code loads its XAML-defined layout in the constructor.
''' </summary>
Public Class EditRGElements
	Inherits DOX.Framework.Core.DialogUIPart
	Public Sub New()
        InitializeComponent()
    End Sub
	
End Class
