' A name and value pair held as two string properties.
Namespace XMLTools.Interfaces
  Public Class IXmlAttribute
    Public Property Name As String
    Public Property Value As String
  End Class
End Namespace
