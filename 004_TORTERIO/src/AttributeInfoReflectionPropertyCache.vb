' Hands out one ObjectInfo per type, building an AttributeInfoObjectInfo on the first request and
' returning the stored one afterwards. The dictionary is Shared, so entries outlive any cache
' instance, and the arguments of a type's first request decide what every later request gets.
Imports TORTERIO.ReflectionTools.Interfaces
Imports TORTERIO.Serialization.Interfaces

Public Class AttributeInfoReflectionPropertyCache
  Implements IReflectionPropertyCache

  Private Shared objectInfoList As Dictionary(Of Type, ReflectionTools.ObjectInfo) = New Dictionary(Of Type, ReflectionTools.ObjectInfo)

  Public Function GetCachedObjectInfo(source As Object, sourceType As System.Type, serializer As ReflectionTools.Interfaces.ISimpleSerializer, basicTypes As IBasicTypes) As ReflectionTools.ObjectInfo _
      Implements Serialization.Interfaces.IReflectionPropertyCache.GetCachedObjectInfo
    Dim objectInfo As ReflectionTools.ObjectInfo = Nothing
    If objectInfoList.ContainsKey(sourceType) Then
      objectInfo = objectInfoList(sourceType)
    Else
      objectInfo = New ReflectionTools.AttributeInfoObjectInfo(sourceType, source, serializer, basicTypes)
      objectInfoList.Add(sourceType, objectInfo)
    End If
    Return objectInfo
  End Function
End Class
