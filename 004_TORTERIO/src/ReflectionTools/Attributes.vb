Imports System.Reflection
Imports System.Xml.Serialization

Namespace ReflectionTools
  ''' <summary>
  ''' The custom attributes of a property or a type, with lookups for the XML naming attributes.
  ''' </summary>
  Public Class Attributes
    Private m_attributes As Object()
    Private m_propertyName As String

    Public Sub New(ByVal info As PropertyInfo)
      Me.New(info.GetCustomAttributes(True))
      m_propertyName = info.Name
    End Sub

    Public Sub New(ByVal attributes As Object())
      m_attributes = If(attributes, New Object() {})
    End Sub

    Public ReadOnly Property Count As Integer
      Get
        Return m_attributes.Length
      End Get
    End Property

    ''' <summary>
    ''' Element name of the first XmlArrayAttribute from index idx on; idx is set to its index.
    ''' Without one, idx is -1 and the property name is returned.
    ''' </summary>
    Public Function GetXmlArrayAttributeValue(ByRef idx As Integer) As String
      For i As Integer = Math.Max(idx, 0) To m_attributes.Length - 1
        Dim arrayAttribute = TryCast(m_attributes(i), XmlArrayAttribute)
        If arrayAttribute IsNot Nothing AndAlso Not String.IsNullOrEmpty(arrayAttribute.ElementName) Then
          idx = i
          Return arrayAttribute.ElementName
        End If
      Next
      idx = -1
      Return m_propertyName
    End Function

    ''' <summary>
    ''' Attribute name of the first XmlAttributeAttribute from index idx on; idx is set to its
    ''' index, or -1 (result Nothing) when there is none.
    ''' </summary>
    Public Function GetXmlAttributeAttribute(ByRef idx As Integer) As String
      For i As Integer = Math.Max(idx, 0) To m_attributes.Length - 1
        Dim attributeAttribute = TryCast(m_attributes(i), XmlAttributeAttribute)
        If attributeAttribute IsNot Nothing Then
          idx = i
          Return If(String.IsNullOrEmpty(attributeAttribute.AttributeName), m_propertyName, attributeAttribute.AttributeName)
        End If
      Next
      idx = -1
      Return Nothing
    End Function
  End Class
End Namespace
