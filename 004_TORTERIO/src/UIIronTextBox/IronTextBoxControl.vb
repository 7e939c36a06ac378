Imports System.Text

Imports TORTERIO.Scripting.Irony

Namespace UIIronTextBox
    ''' <summary>
    ''' An interactive IronPython console: a text box that shows Prompt, runs the line typed after
    ''' it on Enter and writes the output below. A line ending in ":" opens a block that collects
    ''' lines in defBuilder until an empty line runs it.
    ''' </summary>
    Public Class IronTextBoxControl
        Inherits UserControl

        Public Event CommandEntered As EventCommandEntered

        Private WithEvents txtConsole As New TextBox With {.Name = "txtConsole", .Multiline = True, .Dock = DockStyle.Fill,
            .ScrollBars = ScrollBars.Both, .WordWrap = False, .AcceptsReturn = True, .AcceptsTab = True}
        Private m_Host As New ScriptHost(ScriptHost.ScriptLanguage.IronPython)
        Private m_Prompt As String = ">>>"
        Private m_LineStart As Integer

        Public Property defBuilder As New StringBuilder()

        Public Sub New()
            Controls.Add(txtConsole)
            WritePrompt()
        End Sub

        Public ReadOnly Property Scope As Microsoft.Scripting.Hosting.ScriptScope
            Get
                Return m_Host.Scope
            End Get
        End Property

        Public Property Prompt As String
            Get
                Return m_Prompt
            End Get
            Set(value As String)
                m_Prompt = value
                txtConsole.Clear()
                WritePrompt()
            End Set
        End Property

        Public Property ConsoleTextBackColor As Color
            Get
                Return txtConsole.BackColor
            End Get
            Set(value As Color)
                txtConsole.BackColor = value
            End Set
        End Property

        Public Property ConsoleTextForeColor As Color
            Get
                Return txtConsole.ForeColor
            End Get
            Set(value As Color)
                txtConsole.ForeColor = value
            End Set
        End Property

        Public Property ConsoleTextFont As Font
            Get
                Return txtConsole.Font
            End Get
            Set(value As Font)
                txtConsole.Font = value
            End Set
        End Property

        Private Sub WritePrompt()
            txtConsole.AppendText(If(defBuilder.Length > 0, "...", m_Prompt) & " ")
            m_LineStart = txtConsole.TextLength
        End Sub

        Private Sub txtConsole_KeyDown(sender As Object, e As KeyEventArgs) Handles txtConsole.KeyDown
            If e.KeyCode = Keys.Enter Then
                e.SuppressKeyPress = True
                Dim line = txtConsole.Text.Substring(Math.Min(m_LineStart, txtConsole.TextLength))
                txtConsole.AppendText(vbCrLf)
                DoCommand(line)
            ElseIf (e.KeyCode = Keys.Back OrElse e.KeyCode = Keys.Left) AndAlso txtConsole.SelectionStart <= m_LineStart Then
                e.SuppressKeyPress = True
            End If
        End Sub

        ''' <summary>
        ''' Runs one entered line (or completes a block) and writes its output and a new prompt.
        ''' Returns the output text.
        ''' </summary>
        Public Function DoCommand(ByVal line As String) As String
            RaiseEvent CommandEntered(Me, New CommandEnteredEventArgs(line))
            Dim code As String
            If defBuilder.Length > 0 Then
                If line.Trim() <> String.Empty Then
                    defBuilder.AppendLine(line)
                    WritePrompt()
                    Return String.Empty
                End If
                code = defBuilder.ToString()
                defBuilder.Clear()
            ElseIf line.TrimEnd().EndsWith(":") Then
                defBuilder.AppendLine(line)
                WritePrompt()
                Return String.Empty
            Else
                code = line
            End If

            Dim before = m_Host.OutputStream.OutputText.Length
            Dim output As String
            Try
                If code.Trim() <> String.Empty Then m_Host.RunScript(code, ScriptHost.SourceKind.InteractiveCode)
                output = m_Host.OutputStream.OutputText.Substring(before)
            Catch ex As Exception
                output = m_Host.OutputStream.OutputText.Substring(before) & ex.GetType().Name & ": " & ex.Message & vbLf
            End Try
            If output <> String.Empty Then txtConsole.AppendText(output.Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf))
            WritePrompt()
            Return output
        End Function
    End Class
End Namespace
