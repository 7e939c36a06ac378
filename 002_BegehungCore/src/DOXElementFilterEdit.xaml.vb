' Code-behind for a dialog part that forwards its two buttons: OK calls the inherited OnOK with
' empty event args, and remove-filter runs the view model's CommandRemoveFilter.
Imports XMLStructure
Imports weizen.integration.GraphicList
Imports weizen.integration.GraphicTree
Imports System.Windows
Imports System.Windows.Controls
Imports DOX.Framework.Core
Imports DOX.Framework.Core.DataFilter
Imports TORTERIO.Data.DataView
Imports DOX.Framework.Core.UI
Imports System.Windows.Automation.Peers
Imports System.Windows.Markup.Primitives
Imports TORTERIO.Data
Imports DOX.Documents.BLL.Entities

Public Class DOXElementFilterEdit
	Inherits DialogUIPart

	Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOK.Click
        OnOK(sender, System.EventArgs.Empty)
	End Sub

    Private Sub cmdRemoveFilter_Click(sender As Object, e As RoutedEventArgs)
        ' The ViewModel must be a DOXElementFilterEditViewModel, or DirectCast throws.
        DirectCast(ViewModel, DOXElementFilterEditViewModel).CommandRemoveFilter.Execute(Nothing)
    End Sub

End Class
