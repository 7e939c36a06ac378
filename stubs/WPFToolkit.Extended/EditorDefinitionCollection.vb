' Stand-in for the old Extended WPF Toolkit (WPFToolkit.Extended, not served by the package feed):
' TORTERIOPropertyGrid only creates an EditorDefinitionCollection.
Namespace Microsoft.Windows.Controls.PropertyGrid
    Public Class EditorDefinition
        Public Property TargetType As System.Type
        Public Property EditorTemplate As System.Windows.DataTemplate
    End Class

    Public Class EditorDefinitionCollection
        Inherits System.Collections.ObjectModel.ObservableCollection(Of EditorDefinition)
    End Class
End Namespace
