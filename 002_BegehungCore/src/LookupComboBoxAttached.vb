' Defines an attached property that binds a TextBlock's Text to the column named by a
' LookupComboBox's DisplayMemberPath, so an item template can show the same value the combo would
' display.
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Controls

Public Class LookupComboBoxAttached
    Public Shared ReadOnly BindingDisplayMemberPathProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("BindingDisplayMemberPath", GetType(Object),
                GetType(LookupComboBoxAttached), New FrameworkPropertyMetadata(AddressOf OnSetBindingDisplayMemberPathCallback))

    Public Shared Function GetBindingDisplayMemberPath(ByVal element As DependencyObject) As Object
    End Function
    Public Shared Sub SetBindingDisplayMemberPath(ByVal element As DependencyObject, ByVal value As Object)
    End Sub

    ''' <summary>
    ''' Only a TextBlock target with a LookupComboBox value gets a binding; the path is read once on
    ''' change, so later DisplayMemberPath changes are not picked up.
    ''' </summary>
    Public Shared Sub OnSetBindingDisplayMemberPathCallback(ByVal element As DependencyObject, ByVal args As DependencyPropertyChangedEventArgs)
        If TypeOf (element) Is TextBlock Then
            Dim textBlock As TextBlock = DirectCast(element, TextBlock)

            Dim dmp As LookupComboBox = TryCast(args.NewValue, LookupComboBox)

            If dmp IsNot Nothing Then
                Dim binding As Binding = New Binding(dmp.DisplayMemberPath)
                textBlock.SetBinding(TextBlock.TextProperty, binding)
            End If
        End If

    End Sub
End Class
