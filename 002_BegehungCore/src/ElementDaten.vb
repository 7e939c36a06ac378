''' <summary>
''' Bundles a name, a display name and a string value, all filled in by its constructor.
''' </summary>
Public Class ElementDaten
    Property Name As String

    Property DisplayName As String

    Property Value As String


    Public Sub New(ByVal name As String, ByVal displName As String, ByVal value As String)

        Me.Name = name
        Me.DisplayName = displName
        Me.Value = value

    End Sub


End Class
