' A plain List of XmlElement, used as each element's child collection.
Namespace XMLTools
  Public Class XmlElements
    Inherits List(Of XmlElement)

  End Class
End Namespace
