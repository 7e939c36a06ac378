' Static entry points that create a fresh serializer for each call and run it over a StringBuilder
' or Stream. Plain calls use SimpleSerialization with a ReflectionPropertyCache. The
' attribute-information calls use AttributeInfoMarkedSerializer with an
' AttributeInfoReflectionPropertyCache, whose Shared dictionary keeps type metadata across calls.
' Deserializing from text copies the text into a MemoryStream and delegates to the stream
' overload.
Imports System
Imports System.Text
Imports TORTERIO.Serialization.Interfaces

Public Class SerializerFacade

  Public Shared Function SerializeBasic(ByVal source As Object) As StringBuilder
    Dim jsonStringBuilder As StringBuilder = New StringBuilder
    Dim simpleSerializer As TORTERIO.Serialization.SimpleSerialization = New TORTERIO.Serialization.SimpleSerialization(New TORTERIO.Serialization.ReflectionPropertyCache)
    simpleSerializer.Serialize(jsonStringBuilder, source)
    Return jsonStringBuilder
  End Function
  Public Shared Function SerializeWithAttributeInformation(ByVal source As Object) As StringBuilder
    Dim jsonStringBuilder As StringBuilder = New StringBuilder
    Dim simpleSerializer As AttributeInfoMarkedSerializer = New AttributeInfoMarkedSerializer(New AttributeInfoReflectionPropertyCache)
    simpleSerializer.Serialize(jsonStringBuilder, source)
    Return jsonStringBuilder
  End Function

  ''' <summary>
  ''' Returns the same stream it was given, after the serializer has written into it.
  ''' </summary>
  Public Shared Function SerializeWithAttributeInformation(ByVal source As Object, ByVal stream As System.IO.Stream) As System.IO.Stream
    Dim jsonStringBuilder As StringBuilder = New StringBuilder
    Dim simpleSerializer As AttributeInfoMarkedSerializer = New AttributeInfoMarkedSerializer(New AttributeInfoReflectionPropertyCache)
    simpleSerializer.Serialize(stream, source)
    Return stream
  End Function

  Public Shared Function Serialize(ByVal source As Object, ByVal stream As System.IO.Stream) As System.IO.Stream
    Dim simpleSerializer As New Serialization.SimpleSerialization(New TORTERIO.Serialization.ReflectionPropertyCache())
    simpleSerializer.Serialize(stream, source)
    Return stream
  End Function

  Public Shared Function Deserialize(Of T)(ByVal stream As System.IO.Stream) As T
    Dim jsonStringBuilder As StringBuilder = New StringBuilder
    Dim simpleSerializer = New Serialization.SimpleSerialization(New TORTERIO.Serialization.ReflectionPropertyCache())
    Dim obj As Object = simpleSerializer.Deserialize(stream, GetType(T))
    Return CType(obj, T)
  End Function

  Public Shared Function Deserialize(Of T)(ByVal XML As String) As T
    Dim stream As New System.IO.MemoryStream
    Dim writer = New System.IO.StreamWriter(stream)
    writer.Write(XML)
    ' Flush pushes the buffered text into the MemoryStream; the writer is not disposed because
    ' disposing a StreamWriter also closes its underlying stream.
    writer.Flush()
    ' Rewind so the deserializer reads from the first byte rather than from the end where writing
    ' stopped.
    stream.Position = 0
    Return Deserialize(Of T)(stream)
  End Function

End Class
