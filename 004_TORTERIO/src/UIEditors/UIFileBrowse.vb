' Provides a modal file chooser for a property grid. EditValue shows a hidden DummyForm through
' the grid's editor service. The form's Load handler opens an OpenFileDialog using Filter, records
' the result and closes itself. A confirmed choice returns the file name and any other outcome
' returns the original value; the dialog and the form are disposed afterwards either way.
Imports Microsoft.VisualBasic

Namespace UIEditors
Public Class UIFileBrowse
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
    ''' Hosting the dialog in a form lets the editor service show it modally; the form hides itself
    ''' before the dialog appears.
    ''' </summary>
    Private Class DummyForm
        Inherits System.Windows.Forms.Form

        Private pFileDialog As New System.Windows.Forms.OpenFileDialog
        Private pResult As System.Windows.Forms.DialogResult

        Public Property FileDialog() As System.Windows.Forms.OpenFileDialog
            Get
                Return pFileDialog
            End Get
            Set(ByVal value As System.Windows.Forms.OpenFileDialog)
                pFileDialog = value
            End Set
        End Property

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
            ' The result is stored before Close so that EditValue can read it after ShowDialog
            ' returns.
            pResult = pFileDialog.ShowDialog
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

            Dim Form As New DummyForm
            Try
                ' Filter uses the OpenFileDialog pattern syntax, with pairs such as Text|*.txt; an
                ' invalid pattern makes the setter throw.
                Form.FileDialog.Filter = pFilter
                editorService.ShowDialog(Form)
                If Form.FileDialogResult = System.Windows.Forms.DialogResult.OK Then
                    Return Form.FileDialog.FileName
                End If
            Finally
                ' Finally also runs for the early Return, so the dialog and the form are disposed
                ' on every path.
                Form.FileDialog.Dispose()
                Form.Dispose()
            End Try

        End If

        Return value

    End Function

    Public Sub New()

        MyBase.New()

    End Sub


End Class
End Namespace
