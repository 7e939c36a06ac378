' A name and value pair stored as two public string fields.
Namespace XMLTools
  Public Class XmlAttribute
    Public Name, Value As String
  End Class
End Namespace
