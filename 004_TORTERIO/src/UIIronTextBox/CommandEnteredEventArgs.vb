' Event data carrying one command string, fixed at construction and exposed read-only through
' Command.
Namespace UIIronTextBox
	Public Class CommandEnteredEventArgs
		Inherits EventArgs

		Private m_command As String

		Public Sub New(ByVal command As String)
			Me.m_command = command
		End Sub

		Public ReadOnly Property Command() As String
			Get
				Return Me.m_command
			End Get
		End Property
	End Class
End Namespace
