Namespace Serialization.Interfaces

    Public Interface IReflectionPropertyCache

        Function GetCachedObjectInfo(ByVal source As Object, ByVal sourceType As Type, ByVal serializer As TORTERIO.ReflectionTools.Interfaces.ISimpleSerializer, ByVal basicTypes As IBasicTypes) As TORTERIO.ReflectionTools.ObjectInfo

    End Interface

End Namespace
