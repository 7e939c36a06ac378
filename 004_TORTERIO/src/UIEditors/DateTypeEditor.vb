' Supplies a drop-down date picker for property grid values that are dates, DBNull, Nothing or
' empty strings. EditValue opens a DateEditor in the grid's drop-down and returns the picked value
' in the same shape it received. String input comes back as a string formatted with
' CurrentDateFormat or the shared DateFormat; any other input comes back as the nullable date. Any
' other value is reported in a message box and returned unchanged.
Namespace UIEditors
Public Class DateTypeEditor
    Inherits System.Drawing.Design.UITypeEditor

    Public CurrentDateFormat As String
    Public Shared DateFormat As String = "dd.MM.yyyy"

    Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
        ' Without a context instance the base style is used, and the base style offers no
        ' drop-down.
        If context IsNot Nothing AndAlso context.Instance IsNot Nothing Then
            Return System.Drawing.Design.UITypeEditorEditStyle.DropDown
        End If
        Return MyBase.GetEditStyle(context)
    End Function

    Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider,
    ByVal value As Object) As Object
        Dim editorService As System.Windows.Forms.Design.IWindowsFormsEditorService =
            CType(provider.GetService(GetType(System.Windows.Forms.Design.IWindowsFormsEditorService)), System.Windows.Forms.Design.IWindowsFormsEditorService)

        If editorService IsNot Nothing AndAlso
            context.Instance IsNot Nothing Then

            Try
                Dim Dat As Nullable(Of Date)
                Dim FormatStr As String

                ' In Visual Basic a Nothing string also equals String.Empty, so an unset
                ' CurrentDateFormat falls back to the shared default.
                If CurrentDateFormat = String.Empty Then
                    FormatStr = DateTypeEditor.DateFormat
                Else
                    FormatStr = CurrentDateFormat
                End If


                If IsDate(value) OrElse
                    IsDBNull(value) OrElse
                    value Is Nothing OrElse value = String.Empty Then

                    Dat = New Nullable(Of Date)
                    If IsDate(value) Then
                        Dat = CDate(value)
                    End If

                    Dim DateEditor As New DateEditor
                    DateEditor.DateValue = Dat

                    editorService.DropDownControl(DateEditor)

                    ' String input yields a string result, which is empty when the picker was
                    ' cleared, so the property keeps its type.
                    If TypeOf value Is String Then
                        If DateEditor.DateValue IsNot Nothing AndAlso DateEditor.DateValue.HasValue Then
                            Return Format(DateEditor.DateValue, FormatStr)
                        Else
                            Return ""
                        End If
                    Else
                        Return DateEditor.DateValue
                    End If
                Else
                        MsgBox("Das Datum hat leider ein ungültiges Format!", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Datum editieren...")
                End If


            Catch ex As Exception

                MsgBox("Fehler beim Editieren des Datums!" & vbCrLf & ex.Message, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Datum editieren...")

            End Try
        End If

        ' Reached when no editor service or instance exists, when the value is invalid, or after
        ' an exception; in each case the grid keeps the old value.
        Return value

    End Function

End Class
End Namespace
