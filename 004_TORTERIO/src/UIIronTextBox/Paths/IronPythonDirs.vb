' The shared constructor computes two folder paths once, before first use: the folder holding the
' scripting hosting assembly, and a tutorial folder below the user's documents folder.
Imports System.IO
Imports Microsoft.Scripting.Hosting

Namespace UIIronTextBox.Paths
	Public Class IronPythonDirs

		Shared Sub New()
			Runtime = Path.GetDirectoryName(GetType(ScriptEngine).Assembly.Location)
			IronPython_Tutorial = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\Visual Studio 2008\Projects\IronPython-2.0B2\Tutorial"
		End Sub

		Public Shared Runtime As String
		Public Shared IronPython_Tutorial As String

	End Class
End Namespace
