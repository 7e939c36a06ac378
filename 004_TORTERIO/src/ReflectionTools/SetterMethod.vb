' Compiles, once per property, delegates that assign a value through the property's public setter
' without reflection on each call. The constructor asks for one delegate per supported value type
' plus an Object one. Only delegates whose type equals the property type, plus the Object one,
' come back non-Nothing, and none do without a public setter. SetValue with text parses it to the
' property's QuickType and calls the matching delegate, while the other overload assigns an
' already typed value by plain reflection.
Imports System.Reflection
Imports System.Linq.Expressions

Namespace ReflectionTools
  Public Class SetterMethod
    Private Delegate Sub SetPropertyValue(value As Object)
    Sub New(info As PropertyInfo)
      ' For an Integer property only int32Setter and objectSetter are built here; every other
      ' field stays Nothing.
      int32Setter = GetValueSetter(Of Int32)(info)
      boolSetter = GetValueSetter(Of Boolean)(info)
      byteSetter = GetValueSetter(Of Byte)(info)
      sbyteSetter = GetValueSetter(Of SByte)(info)
      charSetter = GetValueSetter(Of Char)(info)
      decimalSetter = GetValueSetter(Of Decimal)(info)
      doubleSetter = GetValueSetter(Of Double)(info)
      singleSetter = GetValueSetter(Of Single)(info)
      uInt32Setter = GetValueSetter(Of UInteger)(info)
      int64Setter = GetValueSetter(Of Long)(info)
      uint64Setter = GetValueSetter(Of Long)(info)
      int16Setter = GetValueSetter(Of Short)(info)
      uint16Setter = GetValueSetter(Of UShort)(info)
      stringSetter = GetValueSetter(Of String)(info)
      dateTimeSetter = GetValueSetter(Of Date)(info)
      ' Built for any property type with a public setter. It casts the value to the setter's parameter type at
      ' call time.
      objectSetter = GetValueSetter(Of Object)(info)
    End Sub
    Public int32Setter As Func(Of Object, Int32, Object)
    Public boolSetter As Func(Of Object, Boolean, Object)
    Public byteSetter As Func(Of Object, Byte, Object)
    Public sbyteSetter As Func(Of Object, SByte, Object)
    Public charSetter As Func(Of Object, Char, Object)
    Public decimalSetter As Func(Of Object, Decimal, Object)
    Public doubleSetter As Func(Of Object, Double, Object)
    Public singleSetter As Func(Of Object, Single, Object)
    Public uInt32Setter As Func(Of Object, UInteger, Object)
    Public int64Setter As Func(Of Object, Int64, Object)
    Public uint64Setter As Func(Of Object, Int64, Object)
    Public int16Setter As Func(Of Object, Int16, Object)
    Public uint16Setter As Func(Of Object, UInt16, Object)
    Public stringSetter As Func(Of Object, String, Object)
    Public dateTimeSetter As Func(Of Object, Date, Object)
    Public objectSetter As Func(Of Object, Object, Object)

    ''' <summary>
    ''' Accepts only properties whose QuickType is UnDefinedObject and otherwise throws
    ''' ArgumentException; it uses the given property's PropertyInfo, not this instance's delegates.
    ''' </summary>
    Public Sub SetValue(ByVal targetProperty As ReflectiveProperty, ByVal parentObject As Object, value As Object)
      If targetProperty.type <> ReflectiveProperty.QuickType.UnDefinedObject Then
        Throw New ArgumentException
      End If
      targetProperty.info.SetValue(parentObject, value, Nothing)
    End Sub

    Public Sub SetValue(ByVal type As ReflectiveProperty.QuickType, ByVal parentObject As Object, value As String)
      ' A property without a public setter has no delegates and keeps its value.
      If objectSetter Is Nothing Then Return
      ' Parsing uses the current culture, so numbers and dates written under one culture can fail
      ' with FormatException or read differently under another; Boolean.Parse takes True or False
      ' in any letter case and rejects 1 or 0.
      If type = ReflectiveProperty.QuickType.Boolean Then
        boolSetter(parentObject, Boolean.Parse(value))
      ElseIf type = ReflectiveProperty.QuickType.Int32 Then
        int32Setter(parentObject, Int32.Parse(value))

      ElseIf type = ReflectiveProperty.QuickType.Boolean Then
        boolSetter(parentObject, Boolean.Parse(value))

      ElseIf type = ReflectiveProperty.QuickType.Byte Then
        byteSetter(parentObject, Byte.Parse(value))
      ElseIf type = ReflectiveProperty.QuickType.SByte Then
        sbyteSetter(parentObject, SByte.Parse(value))
      ElseIf type = ReflectiveProperty.QuickType.Char Then
        charSetter(parentObject, Char.Parse(value))
      ElseIf type = ReflectiveProperty.QuickType.Decimal Then
        decimalSetter(parentObject, Decimal.Parse(value))
      ElseIf type = ReflectiveProperty.QuickType.Double Then
        doubleSetter(parentObject, Double.Parse(value))
      ElseIf type = ReflectiveProperty.QuickType.Single Then
        singleSetter(parentObject, Single.Parse(value))
      ElseIf type = ReflectiveProperty.QuickType.UInt32 Then
        uInt32Setter(parentObject, UInteger.Parse(value))
      ElseIf type = ReflectiveProperty.QuickType.Int64 Then
        int64Setter(parentObject, Int64.Parse(value))
      ElseIf type = ReflectiveProperty.QuickType.UInt64 Then
        ' UInt64 goes through objectSetter, whose delegate converts the boxed ULong to the
        ' setter's parameter type.
        objectSetter(parentObject, UInt64.Parse(value))
      ElseIf type = ReflectiveProperty.QuickType.Int16 Then
        int16Setter(parentObject, Int16.Parse(value))
      ElseIf type = ReflectiveProperty.QuickType.UInt16 Then
        uint16Setter(parentObject, UInt16.Parse(value))
      ElseIf type = ReflectiveProperty.QuickType.String Then
        stringSetter(parentObject, value)
      ElseIf type = ReflectiveProperty.QuickType.DateTime Then
        dateTimeSetter(parentObject, Date.Parse(value))
      ElseIf type = ReflectiveProperty.QuickType.UnDefinedObject Then
        ' The text is passed unchanged, so the conversion inside objectSetter throws
        ' InvalidCastException unless the setter's parameter type can hold a String.
        objectSetter(parentObject, value)
      Else
        Throw New NotImplementedException
      End If
    End Sub

    Private Shared Function GetValueSetter(Of T)(info As PropertyInfo) As Func(Of Object, T, Object)

      ' Delegates are built only when T is exactly the property type or Object, so the constructor
      ' never compiles a call whose argument type cannot bind to the setter.
      If GetType(T) IsNot info.PropertyType AndAlso GetType(T) IsNot GetType(Object) Then Return Nothing
      ' GetSetMethod with no arguments returns only a public setter, so a private or absent setter
      ' yields Nothing.
      Dim method As MethodInfo = info.GetSetMethod()
      If method Is Nothing Then Return Nothing

      Dim instanceParameter = Expression.Parameter(GetType(Object), "instance")
      Dim valueParameter = Expression.Parameter(GetType(T), "parameters")

      Dim parameters = method.GetParameters()
      Dim convertedParameters As New List(Of Expression)()
      Dim formalParameter As Expression
      ' For Object, the value is converted to the setter's parameter type inside the compiled
      ' body: an unbox for value types, a cast for reference types.
      If GetType(T) Is GetType(Object) Then
        formalParameter = (
        Expression.Convert(valueParameter, parameters(0).ParameterType))
        convertedParameters.Add(formalParameter)
      Else
        convertedParameters.Add(valueParameter)
      End If

      ' The instance is cast to the type the PropertyInfo was obtained from; a static setter is
      ' called with no instance, so the first argument is ignored.
      Dim lambda =
          Expression.Lambda(Of Action(Of Object, T))(
              Expression.Call(
                  If(
                      method.IsStatic, Nothing,
                      Expression.Convert(instanceParameter, method.ReflectedType)),
                  method,
                  convertedParameters),
              instanceParameter,
              valueParameter)


      ' Compiling is the costly step, done here once so later assignments run as ordinary delegate
      ' calls.
      Dim compiled = lambda.Compile()
      ' Wraps the Action so every field shares the Func(Of Object, T, Object) shape; the result is
      ' always Nothing.
      Return Function(instance As Object, value As T) As Object
               compiled(instance, value)
               Return Nothing
             End Function
    End Function
  End Class
End Namespace
