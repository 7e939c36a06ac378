' Caches ObjectInfo reflection data per Type and builds an entry on the first request for that
' type. Two lookups exist: one builds entries with a serializer and a basic-type source, the other
' builds them without. Once an instance has served the serializer-aware lookup, its plain lookup
' throws, so one instance never mixes the two kinds of entry it creates.
Imports TORTERIO.ReflectionTools
Imports TORTERIO.ReflectionTools.Interfaces
Imports TORTERIO.Serialization.Interfaces


Namespace Serialization
    Public Class ReflectionPropertyCache
        Implements IReflectionPropertyCache

        ''' <summary>
        ''' Shared by all instances and private to this class, so an entry built through one
        ''' instance is returned by every other instance for the same type.
        ''' </summary>
        Private Shared objectInfoList As New Dictionary(Of Type, ObjectInfo)
        Private isUsingSerializer As Boolean
        Sub New()
            isUsingSerializer = False
        End Sub


        Public Function GetCachedObjectInfo(source As Object, sourceType As Type, serializer As ISimpleSerializer, basicTypes As IBasicTypes) As ObjectInfo Implements IReflectionPropertyCache.GetCachedObjectInfo
            ' Stays True for this instance's lifetime; nothing shown resets it.
            isUsingSerializer = True
            Dim info As ObjectInfo = Nothing
            If objectInfoList.ContainsKey(source.GetType) Then

                info = objectInfoList(sourceType)
            Else
                info = New ObjectInfo(sourceType, source, serializer, basicTypes)
                objectInfoList.Add(sourceType, info)

            End If

            Return info
        End Function

        Public Function GetCachedObjectInfo(ByVal source As Object, sourceType As Type) As ObjectInfo
            'Checke if Reflection with SimpleSerializer is already initialized
            If isUsingSerializer Then Throw New InvalidOperationException("You can not Initialize the Cache with dependancies to serialization and without dependancies or reflection info will not initialized correctly for serialization.")

            Dim info As ObjectInfo = Nothing
            If objectInfoList.ContainsKey(source.GetType) Then
                info = objectInfoList(sourceType)
            Else
                info = New ObjectInfo(source, sourceType)
                objectInfoList.Add(sourceType, info)
            End If
            Return info
        End Function
    End Class
End Namespace
