' Stand-in for WindowsFormsIntegration's ElementHost (the WinForms control that hosts a WPF element), which Mono
' lacks. A plain control: it keeps the element it is given and shows nothing of it (there is no WPF here to draw it).
' Used by TORTERIOPropertyGrid (004) and FNewRG (002).
Namespace System.Windows.Forms.Integration
    Public Class ElementHost
        Inherits Control

        ''' <summary>The hosted WPF element (typed Object, so no WPF assembly is needed to load this control).</summary>
        Public Property Child As Object
    End Class
End Namespace
