Imports System.Text
Imports System.Xml.Serialization
Imports TORTERIO.ReflectionTools

''' <summary>
''' SimpleSerialization that names elements after XmlRoot/XmlType attributes when a type has them,
''' and properties after XmlAttribute/XmlArray (through AttributeInfoReflectiveProperty).
''' </summary>
Public Class AttributeInfoMarkedSerializer
  Inherits Serialization.SimpleSerialization

  Public Sub New(reflectionCache As Serialization.Interfaces.IReflectionPropertyCache)
    MyBase.New(reflectionCache)
  End Sub

  Public Overrides Sub WriteElementStart(stringStream As StringBuilder, sourceType As Type, objectInfo As ObjectInfo)
    stringStream.Append("<"c)
    stringStream.Append(GetElementName(sourceType))
  End Sub

  Public Overrides Sub WriteElementEnd(stringStream As StringBuilder, sourceType As Type, objectInfo As ObjectInfo)
    stringStream.Append("</")
    stringStream.Append(GetElementName(sourceType))
    stringStream.Append(">"c)
  End Sub

  Private Shared Function GetElementName(sourceType As Type) As String
    For Each attribute As Object In sourceType.GetCustomAttributes(True)
      If TypeOf attribute Is XmlRootAttribute AndAlso Not String.IsNullOrEmpty(DirectCast(attribute, XmlRootAttribute).ElementName) Then Return DirectCast(attribute, XmlRootAttribute).ElementName
      If TypeOf attribute Is XmlTypeAttribute AndAlso Not String.IsNullOrEmpty(DirectCast(attribute, XmlTypeAttribute).TypeName) Then Return DirectCast(attribute, XmlTypeAttribute).TypeName
    Next
    Return sourceType.Name
  End Function
End Class
