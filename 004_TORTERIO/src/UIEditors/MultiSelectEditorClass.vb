Imports System.Drawing.Design
Imports System.Windows.Forms.Design


Namespace UIEditors
''' <summary>
''' UI editor for a multi select field
''' </summary>
Public Class MultiSelectEditorClass
    Inherits UITypeEditor


    ''' <summary>
    ''' Full list of choices for the drop-down. It is handed as is to every new editor, so it must
    ''' be set before editing starts.
    ''' </summary>
    Private pAllValues() As String

    Public Property AllValues() As String()
        Get
            Return pAllValues
        End Get
        Set(ByVal value() As String)
            pAllValues = value
        End Set
    End Property


    Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As UITypeEditorEditStyle

        ' Use drop down editing
        If context IsNot Nothing Then
            Return UITypeEditorEditStyle.DropDown
        End If

        Return MyBase.GetEditStyle(context)

    End Function

    ''' <summary>
    ''' Same flow as LongTextEditorClass: a fresh editor per call, and the result is read after the
    ''' drop-down closes. The unchanged value is returned on any failure, or when no service or
    ''' instance is available.
    ''' </summary>
    Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object

        ' try to get an instance of IWindowsFormsEditorService which can display the drop-down editor
        Dim editorService As IWindowsFormsEditorService = DirectCast(provider.GetService(GetType(System.Windows.Forms.Design.IWindowsFormsEditorService)), IWindowsFormsEditorService)

        ' check whether service exists
        If editorService IsNot Nothing AndAlso context.Instance IsNot Nothing Then

            Try

                ' create custom control and give value to display
                Using editor As New MultiSelectEditor

                    ' The choices are assigned before the current selection.
                    editor.AllItems = AllValues
                    ' value is passed uncast, so its type must suit the editor's SelectedItems
                    ' property.
                    editor.SelectedItems = value

                    ' display drop-down editor
                    editorService.DropDownControl(editor)

                    ' when returning, the editor holds the selected items
                    ' return these items as new value
                    Return editor.SelectedItems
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
