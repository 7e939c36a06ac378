' Collects per-type metadata for serialization: a ReflectiveProperty for each public property,
' keyed by property name, and the type's custom attributes. The serializer-aware constructor adds
' properties whose types the serializer writes as attributes first and the rest after, flagging
' the last attribute-type entry. The other constructor adds them in reflection order and flags the
' final one. Both create entries through the overridable CreatePropertyType.
Imports System.Collections.Generic
Imports System.Reflection
Imports TORTERIO.ReflectionTools.Interfaces
Imports TORTERIO.Serialization.Interfaces

Namespace ReflectionTools
  Public Class ObjectInfo
    Private usedNonSerializerCtor As Boolean = False

    Public classAttributes As Attributes
    Public propertyInfoDic As New System.Collections.Generic.Dictionary(Of String, ReflectiveProperty)

    Public Sub New(ByVal sourceType As System.Type, ByVal source As Object,
                   serializer As ISimpleSerializer, basicTypes As IBasicTypes)
      If usedNonSerializerCtor Then
        Throw New InvalidOperationException("You can only use one ctor for creation of object info as they instantiate differently. Clear the cache and rebuild it or create a separate cache entity")
      End If
      Dim properties As PropertyInfo() = sourceType.GetProperties
      Dim advancedTypes As New System.Collections.Generic.List(Of ReflectiveProperty)
      For intPropIndex = 0 To properties.Length() - 1
        ' A property counts as a list when its type implements IList or some IEnumerable(Of T),
        ' except String, which implements IEnumerable(Of Char): List(Of Integer) and Integer()
        ' give True, String gives False.
        Dim reflectedProperty As ReflectiveProperty = CreatePropertyType(properties(intPropIndex), (GetType(System.Collections.IList).IsAssignableFrom(properties(intPropIndex).PropertyType) _
                                                  OrElse IsIEnumerableOfT(properties(intPropIndex).PropertyType)) AndAlso properties(intPropIndex).PropertyType IsNot GetType(String),
                                                  New Attributes(properties(intPropIndex)),
                                                  New GetterMethod(properties(intPropIndex), source),
                                                  New SetterMethod(properties(intPropIndex)))
        If Not serializer.GetAttributeTypes.Contains(properties(intPropIndex).PropertyType) Then
          advancedTypes.Add(reflectedProperty)
        Else
          ' Add throws ArgumentException when two reflected properties share a name, which
          ' GetProperties can return when a derived type hides a base property.
          propertyInfoDic.Add(reflectedProperty.info.Name, reflectedProperty)
        End If
      Next
      ' The flag is set before the held-back properties are added, so it lands on the last
      ' attribute-type entry; with no such property Last throws InvalidOperationException.
      propertyInfoDic.Values.Last.IsLastBasicTypeAttribute = True
      For Each reflectiveProperty As ReflectiveProperty In advancedTypes
        propertyInfoDic.Add(reflectiveProperty.info.Name, reflectiveProperty)
      Next
      classAttributes = New Attributes(sourceType.GetCustomAttributes(True))
    End Sub

    Public Sub New(ByVal source As Object, ByVal sourceType As System.Type)
      usedNonSerializerCtor = True
      For Each propertyInfo As PropertyInfo In sourceType.GetProperties

        Dim isList As Boolean = (GetType(System.Collections.IList).IsAssignableFrom(propertyInfo.PropertyType) OrElse
                                           IsIEnumerableOfT(propertyInfo.PropertyType)) AndAlso propertyInfo.PropertyType IsNot GetType(String)
        Dim propertyAttributes = New Attributes(propertyInfo.GetCustomAttributes(True))
        ' A write-only property gets no getter and a read-only one no setter, so users of these
        ' entries must expect Nothing.
        Dim getter As GetterMethod = If(propertyInfo.CanRead, New GetterMethod(propertyInfo, source), Nothing)
        Dim setter As SetterMethod = If(propertyInfo.CanWrite, New SetterMethod(propertyInfo), Nothing)
        Dim reflectedProperty = CreatePropertyType(propertyInfo, isList, propertyAttributes, getter, setter)
        propertyInfoDic.Add(reflectedProperty.info.Name, reflectedProperty)
      Next
      propertyInfoDic.Values.Last.IsLastBasicTypeAttribute = True
      classAttributes = New Attributes(sourceType.GetCustomAttributes(True))
    End Sub

    ''' <summary>
    ''' Called from both constructors, so an override runs before a derived class's own constructor
    ''' body and cannot rely on fields that body sets.
    ''' </summary>
    Public Overridable Function CreatePropertyType(ByVal propertyInfo As PropertyInfo, ByVal isList As Boolean,
                                                   classMarkUpAttributesXml As Attributes, getter As GetterMethod,
                                                   setter As SetterMethod) As ReflectiveProperty
      Return New ReflectiveProperty(propertyInfo, isList, classMarkUpAttributesXml, getter, setter)
    End Function

    ''' <summary>
    ''' Only interfaces the type implements are inspected, so a type declared exactly as
    ''' IEnumerable(Of T) yields False here while List(Of T) yields True.
    ''' </summary>
    Public Shared Function IsIEnumerableOfT(ByVal type As System.Type) As Boolean
      Return type.GetInterfaces().Any(Function(t) _
                                        t.IsGenericType AndAlso
                                        t.GetGenericTypeDefinition() Is GetType(IEnumerable(Of)))
    End Function
  End Class
End Namespace
