' Stand-in for the WPF Toolkit 3.5 (WPFToolkit.dll, not served by the package feed): its DataGrid
' went into WPF 4 itself, so these names hand on to System.Windows.Controls.
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.microsoft.com/wpf/2008/toolkit", "Microsoft.Windows.Controls")>

Namespace Microsoft.Windows.Controls
    Public Class DataGrid
        Inherits System.Windows.Controls.DataGrid
    End Class
    Public Class DataGridTextColumn
        Inherits System.Windows.Controls.DataGridTextColumn
    End Class
    Public Class DataGridTemplateColumn
        Inherits System.Windows.Controls.DataGridTemplateColumn
    End Class
End Namespace
