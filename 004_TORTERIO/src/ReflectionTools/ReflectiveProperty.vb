' Wraps one reflected property with what reading and writing it need: whether it is a collection,
' its markup attributes, getter and setter helpers, and a QuickType chosen once at construction.
' Write routes a collection to WriteList, an attribute-type value to the serializer's attribute
' writer and anything else to WriteObject. SetValue passes text and the cached QuickType to the
' SetterMethod, which parses and assigns it.
Imports System
Imports System.Collections
Imports System.Reflection
Imports System.Text
Imports TORTERIO.ReflectionTools.Interfaces

Namespace ReflectionTools
  Public Class ReflectiveProperty
    ''' <summary>
    ''' ObjectInfo sets this on one entry of its property dictionary.
    ''' </summary>
    Public IsLastBasicTypeAttribute As Boolean = False

#Region "Properties"
    Public isList As Boolean = False
    Public info As PropertyInfo
    Public ClassMarkUpAttributesXml As Attributes
#Region "Getter/Setter related functionality"
    Public getter As GetterMethod
    Public setter As SetterMethod
#End Region
#End Region
#Region "OPtimization members"
    Public type As QuickType
#End Region
    Public Sub New(ByVal propertyInfo As PropertyInfo, ByVal isList As Boolean,
                   classMarkUpAttributesXml As Attributes, getter As GetterMethod, setter As SetterMethod)
      info = propertyInfo
      Me.isList = isList
      Me.ClassMarkUpAttributesXml = classMarkUpAttributesXml
      Me.getter = getter
      Me.setter = setter
      ' Computed once here so each read and write switches on an enum instead of comparing Type
      ' objects.
      InitializeQuickType()
    End Sub

    Private Sub InitializeQuickType()
      Dim type_ As Type = info.PropertyType
      ' Nullable types map to their underlying type: a Nullable(Of Integer) property gets
      ' QuickType.Int32.
      If info.PropertyType.IsGenericType AndAlso
       info.PropertyType.GetGenericTypeDefinition() Is GetType(Nullable(Of )) Then
        type_ = info.PropertyType.GetGenericArguments()(0)
      End If

      ' A type matching none of these branches keeps UnDefinedObject, the enum's first member and
      ' so the field's default.
      If type_ Is GetType(Boolean) Then
        Me.type = QuickType.Boolean
      ElseIf type_ Is GetType(Byte) Then
        Me.type = QuickType.Byte
      ElseIf type_ Is GetType(SByte) Then
        Me.type = QuickType.SByte
      ElseIf type_ Is GetType(Char) Then
        Me.type = QuickType.Char
      ElseIf type_ Is GetType(Decimal) Then
        Me.type = QuickType.Decimal
      ElseIf type_ Is GetType(Double) Then
        Me.type = QuickType.Double
      ElseIf type_ Is GetType(Single) Then
        Me.type = QuickType.Single
      ElseIf type_ Is GetType(Integer) Then
        Me.type = QuickType.Int32
      ElseIf type_ Is GetType(UInteger) Then
        Me.type = QuickType.UInt32
      ElseIf type_ Is GetType(Long) Then
        Me.type = QuickType.Int64
      ElseIf type_ Is GetType(ULong) Then
        Me.type = QuickType.UInt64
      ElseIf type_ Is GetType(Short) Then
        Me.type = QuickType.Int16
      ElseIf type_ Is GetType(UShort) Then
        Me.type = QuickType.UInt16
      ElseIf type_ Is GetType(String) Then
        Me.type = QuickType.String
      ElseIf type_ Is GetType(Date) Then
        Me.type = QuickType.DateTime
      End If
    End Sub

    Public Enum QuickType
      UnDefinedObject
      [Double]
      [Int32]
      [String]
      [DateTime]
      [Boolean]
      [Byte]
      [SByte]
      [Char]
      [Decimal]
      [Single]
      [UInt32]
      [Int64]
      [UInt64]
      [Int16]
      [UInt16]
    End Enum


    Public Sub SetValue(ByVal parentObject As Object, value As String)
      setter.SetValue(Me.type, parentObject, value)
    End Sub

    Public Overridable Sub Write(ByVal stringStream As StringBuilder, ByVal source As Object, ByVal serializer As ISimpleSerializer)
      If Me.isList Then
        WriteList(stringStream, source, serializer)
      Else
        ' The check uses the declared property type, not the unwrapped one used for QuickType.
        If serializer.GetAttributeTypes.Contains(info.PropertyType) Then
          serializer.WriteXmlAttribute(stringStream, Me, Me.getter.GetStringValue(Me.type, source), info.Name)
        Else
          WriteObject(stringStream, source, serializer)
        End If
      End If
    End Sub

    Public Overridable Sub WriteObject(ByVal stringStream As StringBuilder, ByVal source As Object, ByVal serializer As ISimpleSerializer)
      Dim propertyValue As Object = getter.objectGetter(source)
      ' A Nothing value writes no output at all for this property.
      If propertyValue IsNot Nothing Then
        serializer.Serialize(stringStream, propertyValue)
      End If
    End Sub

    Public Overridable Sub WriteList(ByVal stringStream As StringBuilder, ByVal source As Object, ByVal serializer As ISimpleSerializer)
      ' A property Items holding two elements becomes <Items>, each element serialized in turn,
      ' then </Items>; a Nothing collection makes the For Each throw NullReferenceException.
      stringStream.AppendFormat("<{0}>", info.Name)
      Dim collectionInstance As Object = getter.objectGetter(source)
      For Each element As Object In (CType(collectionInstance, IEnumerable))
        serializer.Serialize(stringStream, element)
      Next
      stringStream.AppendFormat("</{0}>", info.Name)
    End Sub
  End Class
End Namespace
