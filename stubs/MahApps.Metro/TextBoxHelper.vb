' Stand-in for MahApps.Metro's TextBoxHelper (not served by the package feed): the ButtonCommand
' attached property Begehung.Core's search boxes set; here the Enter key runs the command.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace MahApps.Metro.Controls
    Public Class TextBoxHelper
        Public Shared ReadOnly ButtonCommandProperty As DependencyProperty = DependencyProperty.RegisterAttached("ButtonCommand", GetType(ICommand), GetType(TextBoxHelper), New PropertyMetadata(Nothing, AddressOf OnButtonCommandChanged))

        Public Shared Sub SetButtonCommand(obj As DependencyObject, value As ICommand)
            obj.SetValue(ButtonCommandProperty, value)
        End Sub

        Public Shared Function GetButtonCommand(obj As DependencyObject) As ICommand
            Return CType(obj.GetValue(ButtonCommandProperty), ICommand)
        End Function

        Private Shared Sub OnButtonCommandChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim tb = TryCast(d, TextBox)
            If tb Is Nothing OrElse e.OldValue IsNot Nothing Then Return
            AddHandler tb.KeyDown, Sub(s, k)
                                       Dim cmd = GetButtonCommand(tb)
                                       If k.Key = Key.Enter AndAlso cmd IsNot Nothing AndAlso cmd.CanExecute(tb) Then cmd.Execute(tb)
                                   End Sub
        End Sub
    End Class
End Namespace
