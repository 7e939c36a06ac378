' Read-only shared properties that expose the current user, the machine name and standard folder
' paths from the environment.
Namespace Utilites
Public Class Info

    Public Shared ReadOnly Property UserName() As String
        Get
            Return Environment.UserDomainName & "\" & Environment.UserName
        End Get
    End Property

    Public Shared ReadOnly Property MachineName() As String
        Get
            Return Environment.MachineName
        End Get
    End Property

    Public Shared ReadOnly Property TempFolder() As String
        Get
            ' The framework's temp folder when the TEMP variable is not set.
            Return If(Environment.GetEnvironmentVariable("TEMP"), IO.Path.GetTempPath())
        End Get
    End Property

    Public Shared ReadOnly Property MyDocuments() As String
        Get
            ' SpecialFolder.Personal resolves to the user's Documents folder.
            Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal)
        End Get
    End Property
End Class
End Namespace
