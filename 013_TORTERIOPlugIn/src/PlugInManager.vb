Imports Secure.Interface

Namespace Global.TORTERIO.PlugInLib

    ''' <summary>
    ''' The plug-in layer a host creates once: the security provider of the signed-in user, the reports
    ''' folder and the help.
    ''' </summary>
    Public Class PlugInManager

        Public Shared Property Instance As PlugInManager
        Public Shared Property ReportsPath As String

        Public Property SecurityProvider As ISecurityProvider

        Public Sub New(securityProvider As ISecurityProvider)
            Me.SecurityProvider = securityProvider
            Instance = Me
        End Sub

        ''' <summary>
        ''' Opens the help page (a file or address) through the shell.
        ''' </summary>
        Public Shared Sub ShowHelp(target As String)
            If String.IsNullOrEmpty(target) Then Exit Sub
            Process.Start(target)
        End Sub

    End Class

End Namespace
