' Provides a modal folder chooser for a property grid. EditValue shows a hidden DummyForm through
' the editor service. The form's Load handler opens a FolderBrowserDialog, stores the result and
' closes the form. On OK the selected path is returned; otherwise the original value is returned.
Imports Microsoft.VisualBasic

Namespace UIEditors
Public Class UIFolderBrowse
    Inherits System.Drawing.Design.UITypeEditor

    Private pFilter As String

#Region "Properties"

    Public Property Filter() As String
        Get
            Return pFilter
        End Get
        Set(ByVal value As String)
            pFilter = value
        End Set
    End Property

#End Region

#Region "Dummy Form"

    ''' <summary>
    ''' Wraps the folder dialog in a form so the editor service can show it modally; the form is
    ''' made invisible before the dialog opens.
    ''' </summary>
    Private Class DummyForm
        Inherits System.Windows.Forms.Form

        Private pFolderDialog As New System.Windows.Forms.FolderBrowserDialog
        Private pResult As System.Windows.Forms.DialogResult

        Public Property FolderDialog() As System.Windows.Forms.FolderBrowserDialog
            Get
                Return pFolderDialog
            End Get
            Set(ByVal value As System.Windows.Forms.FolderBrowserDialog)
                pFolderDialog = value
            End Set
        End Property

        ''' <summary>
        ''' Holds the folder dialog's result. It stays at the DialogResult default, None, until Load
        ''' runs.
        ''' </summary>
        Public ReadOnly Property FileDialogResult() As System.Windows.Forms.DialogResult
            Get
                Return pResult
            End Get
        End Property

        Public Sub New()

            AddHandler Me.Load, AddressOf Me.LoadForm

        End Sub

        Public Sub LoadForm(ByVal sender As Object, ByVal e As EventArgs)

            Me.Visible = False
            pResult = pFolderDialog.ShowDialog
            Me.Close()

        End Sub

    End Class

#End Region

    Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
        If (context IsNot Nothing) Then
            Return System.Drawing.Design.UITypeEditorEditStyle.Modal
        End If
    End Function

    Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object

        Dim editorService As System.Windows.Forms.Design.IWindowsFormsEditorService
        editorService = CType(provider.GetService(GetType(System.Windows.Forms.Design.IWindowsFormsEditorService)),  _
         System.Windows.Forms.Design.IWindowsFormsEditorService)
        If (editorService IsNot Nothing) AndAlso context.Instance IsNot Nothing Then

            Using Form As New DummyForm
                ' Both Using blocks dispose the dialog and the form, even when the Return inside
                ' leaves early.
                Using Form.FolderDialog
                    editorService.ShowDialog(Form)
                    If Form.FileDialogResult = System.Windows.Forms.DialogResult.OK Then
                        Return Form.FolderDialog.SelectedPath
                    End If
                End Using
            End Using

        End If

        ' Also the result when the dialog was cancelled or when no editor service or instance is
        ' available.
        Return value

    End Function

    Public Sub New()

        MyBase.New()

    End Sub

End Class
End Namespace
