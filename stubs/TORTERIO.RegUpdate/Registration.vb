' Stand-in for TORTERIO.RegUpdate (the registration service the programs report their start to).
' Plain stand-in: no server is contacted and nothing is registered; the start is always refused,
' so no licence or trial check can be unlocked through it.
Namespace Registration
    Public Class Registration
        ''' <summary>
        ''' Reports a program start. Always answers False (not registered).
        ''' </summary>
        Public Shared Function AppStart(appName As String, appId As String, customer As String, userName As String, version As String, buildDate As String) As Boolean
            Return False
        End Function
    End Class
End Namespace
