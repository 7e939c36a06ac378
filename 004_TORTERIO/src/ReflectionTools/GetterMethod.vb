Imports System.Reflection
Imports System.Linq.Expressions

Namespace ReflectionTools
  ''' <summary>
  ''' Compiled getter delegate for one property, the counterpart of SetterMethod.
  ''' </summary>
  Public Class GetterMethod
    Public objectGetter As Func(Of Object, Object)
    Public IsNullable As Boolean

    Sub New(info As PropertyInfo, source As Object)
      IsNullable = info.PropertyType.IsGenericType AndAlso info.PropertyType.GetGenericTypeDefinition() Is GetType(Nullable(Of ))
      Dim method As MethodInfo = info.GetGetMethod()
      If method Is Nothing OrElse method.GetParameters().Length > 0 Then
        objectGetter = Function(instance As Object) Nothing
        Return
      End If
      Dim instanceParameter = Expression.Parameter(GetType(Object), "instance")
      Dim lambda = Expression.Lambda(Of Func(Of Object, Object))(
          Expression.Convert(
              Expression.Call(If(method.IsStatic, Nothing, Expression.Convert(instanceParameter, method.ReflectedType)), method),
              GetType(Object)),
          instanceParameter)
      objectGetter = lambda.Compile()
    End Sub

    ''' <summary>
    ''' The value as text in the current culture, which SetterMethod parses back. Nothing gives
    ''' an empty string.
    ''' </summary>
    Public Function GetStringValue(ByVal type As ReflectiveProperty.QuickType, ByVal source As Object) As String
      Dim value As Object = objectGetter(source)
      If value Is Nothing Then Return String.Empty
      Return Convert.ToString(value)
    End Function
  End Class

  ''' <summary>
  ''' ObjectInfo whose properties take their XML names from attribute metadata.
  ''' </summary>
  Public Class AttributeInfoObjectInfo
    Inherits ObjectInfo

    Public Sub New(ByVal sourceType As System.Type, ByVal source As Object,
                   serializer As Interfaces.ISimpleSerializer, basicTypes As Serialization.Interfaces.IBasicTypes)
      MyBase.New(sourceType, source, serializer, basicTypes)
    End Sub

    Public Overrides Function CreatePropertyType(ByVal propertyInfo As PropertyInfo, ByVal isList As Boolean,
                                                 classMarkUpAttributesXml As Attributes, getter As GetterMethod,
                                                 setter As SetterMethod) As ReflectiveProperty
      Return New AttributeInfoReflectiveProperty(propertyInfo, isList, classMarkUpAttributesXml, getter, setter)
    End Function
  End Class
End Namespace
