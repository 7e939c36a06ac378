Imports System.Drawing.Design
Imports System.Windows.Forms.Design
Imports System.ComponentModel


''' <summary>
''' Editor for long text values with multiline option
''' </summary>
Public Class LongTextEditor
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Shadows the inherited Text so the value is read from and written to the inner multiline text
    ''' box, not the control's own caption.
    ''' </summary>
    Public Property Text As String
        Get
            Return txtText.Text
        End Get
        Set(value As String)
            txtText.Text = value
        End Set
    End Property
End Class


Namespace UIEditors
''' <summary>
''' UI editor for long text values with multiline option
''' </summary>
Public Class LongTextEditorClass
    Inherits UITypeEditor


    ''' <summary>
    ''' Drop-down editing is offered only when a context is supplied; without one the base style
    ''' applies.
    ''' </summary>
    Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle

        ' Use drop down editing
        If context IsNot Nothing Then
            Return UITypeEditorEditStyle.DropDown
        End If

        Return MyBase.GetEditStyle(context)

    End Function

    ''' <summary>
    ''' The edited text is read only after DropDownControl returns, that is, once the drop-down
    ''' closes. If there is no editor service, no instance or any exception, the unchanged value is
    ''' returned.
    ''' </summary>
    Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object

        ' try to get an instance of IWindowsFormsEditorService which can display the drop-down editor
        Dim editorService As IWindowsFormsEditorService = DirectCast(provider.GetService(GetType(System.Windows.Forms.Design.IWindowsFormsEditorService)), IWindowsFormsEditorService)

        ' check whether service exists
        If editorService IsNot Nothing AndAlso context.Instance IsNot Nothing Then

            Try

                ' create custom control and give value to display
                Using editor As New LongTextEditor

                    ' value is assigned uncast, so a non-string value goes through implicit
                    ' conversion, and a failure there returns the original value.
                    editor.Text = value

                    ' display drop-down editor
                    editorService.DropDownControl(editor)

                    ' when returning, the editor holds the edited text
                    ' return this text as new value
                    Return editor.Text
                End Using

            Catch ex As Exception

                ' catch all. theoretically the drop-down editor should work fine
                Return value

            End Try

        End If

        ' return passed value as it obviously couldn't be edited
        Return value

    End Function

End Class
End Namespace
