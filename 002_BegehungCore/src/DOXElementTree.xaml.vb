' A user control that meets the dialog-part contract with minimal behaviour. The view model is
' just the control's DataContext, and the result and close-on-OK flags are plain auto-properties.
' DialogClosing never sets Cancel, so closing is never vetoed.
Imports System.Windows
Imports System.Windows.Controls
Imports DOX.Framework.Core
Imports DOX.Framework.Core.UI

Public Class DOXElementTree
	Inherits UserControl
	Implements IDialogUIPart

	Public Sub New()
		InitializeComponent()
	End Sub

    Public Event CloseDialog As EventHandler Implements IDialogUIPart.CloseDialog

    Public Property CloseOnOK As Boolean Implements IDialogUIPart.CloseOnOK

    Public Sub DialogClosing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Implements IDialogUIPart.DialogClosing
    End Sub

    Public Property DialogResult As Boolean? Implements IDialogUIPart.DialogResult


    ''' <summary>
    ''' Whatever is assigned here becomes the DataContext, so the XAML bindings see it directly.
    ''' </summary>
    Public Property ViewModel As Object Implements IDialogUIPart.ViewModel
        Get
            Return Me.DataContext
        End Get
        Set(value As Object)
            Me.DataContext = value
        End Set
    End Property

	Private Sub DOXSelectionTree_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
	End Sub

End Class
