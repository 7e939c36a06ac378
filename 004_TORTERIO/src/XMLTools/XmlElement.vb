' A node in an element tree: name, attribute set, child list and a Parent back-link.
Namespace XMLTools
  Public Class XmlElement
    Public IsInitialized As Boolean = False
    Public Name As String
    Friend Property Attributes As XmlAttributes = New XmlAttributes
    Public ChildElements As XmlElements = New XmlElements
    Public Parent As XmlElement = Nothing
  End Class
End Namespace
