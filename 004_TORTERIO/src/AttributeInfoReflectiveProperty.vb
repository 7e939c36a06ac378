' Writes a property using names taken from its markup attributes rather than only the property
' name. A collection becomes an element named by the array attribute value, with each item
' serialized inside it in turn. Any other property becomes an XML attribute when its type is an
' attribute type or an attribute name is found. Otherwise it is serialized as a nested object, and
' skipped when its value is Nothing.
Imports System
Imports System.Collections
Imports System.Reflection
Imports System.Text
Imports TORTERIO.ReflectionTools.Interfaces
Imports TORTERIO.Serialization.Interfaces

Public Class AttributeInfoReflectiveProperty
  Inherits ReflectionTools.ReflectiveProperty

  Public Sub New(ByVal propertyInfo As PropertyInfo, ByVal isList As Boolean,
                 classMarkUpAttributesXml As ReflectionTools.Attributes, getter As ReflectionTools.GetterMethod, setter As ReflectionTools.SetterMethod)
    MyBase.New(propertyInfo, isList, classMarkUpAttributesXml, getter, setter)
  End Sub

  Public Overrides Sub Write(ByVal stringStream As StringBuilder, ByVal source As Object, ByVal serializer As ISimpleSerializer)
    If Me.isList Then

      Dim xmlAttributeForThisInstance As Integer = 0
      stringStream.AppendFormat("<{0}>", Me.ClassMarkUpAttributesXml.GetXmlArrayAttributeValue(xmlAttributeForThisInstance))
      Dim collectionInstance As Object = getter.objectGetter(source)
      For Each element As Object In (CType(collectionInstance, IEnumerable))
        serializer.Serialize(stringStream, element)
      Next
      ' Reset to 0 so the closing tag is looked up with the same argument as the opening one.
      xmlAttributeForThisInstance = 0
      stringStream.AppendFormat("</{0}>", Me.ClassMarkUpAttributesXml.GetXmlArrayAttributeValue(xmlAttributeForThisInstance))
    Else

      Dim attributeCount As Integer = Me.ClassMarkUpAttributesXml.Count
      Dim xmlAttributeForThisInstance As Integer = 0
      Dim xmlAttributeValue As String = Me.ClassMarkUpAttributesXml.GetXmlAttributeAttribute(xmlAttributeForThisInstance)
      Dim strValue As String = Nothing
      ' Membership is tested on the exact declared type, so a Nullable(Of Integer) property only
      ' counts when that nullable type itself is listed.
      Dim isAttributeSerializable As Boolean = serializer.GetAttributeTypes.Contains(info.PropertyType)
      If isAttributeSerializable Then
        strValue = Me.getter.GetStringValue(Me.type, source)
      End If
      ' Any index other than -1 after the lookup writes under the looked-up name; strValue is
      ' Nothing there when the type is not an attribute type.
      If xmlAttributeForThisInstance <> -1 Then
        serializer.WriteXmlAttribute(stringStream, Me, strValue, xmlAttributeValue)
      Else
        If isAttributeSerializable Then
          serializer.WriteXmlAttribute(stringStream, Me, strValue, info.Name)
        Else
          Dim propertyValue As Object = getter.objectGetter(source)
          If propertyValue IsNot Nothing Then
            serializer.Serialize(stringStream, propertyValue)
          End If
        End If
      End If

    End If
  End Sub
End Class
