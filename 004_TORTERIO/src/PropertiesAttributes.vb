''' <summary>
''' Holds named attributes in a string-to-string dictionary. Callers read and write them through the
''' default indexer or through Get and Set. A missing key yields Nothing from Get, and the indexer
''' turns that into an empty string through Convert.ToString.
''' </summary>
Public Class PropertiesAttributes
    Public Attributes As Dictionary(Of String, String)

    Default Public Property Item([property] As String) As String
        Get
            Return Convert.ToString([Get]([property]))
        End Get
        Set(ByVal value As String)
            [Set]([property], value)
        End Set
    End Property

    Public Sub New()
        Attributes = New Dictionary(Of String, String)()
    End Sub

    Public Function [Get]([property] As String) As Object
        If Not Attributes.ContainsKey([property]) Then
            Return Nothing
        Else
            Return Attributes([property])
        End If
    End Function

    Public Sub [Set]([property] As String, value As String)
        ' A new key is added. An existing key has its value replaced, so setting the same key
        ' twice never throws.
        If Not Attributes.ContainsKey([property]) Then
            Attributes.Add([property], value)
            Return
        End If

        Dim oldValue As String = CStr([Get]([property]))
        Attributes([property]) = value

    End Sub
End Class
