Namespace ReflectionTools.Interfaces
    Public Interface ISimpleSerializer
        Sub Serialize(ByVal stringStream As Text.StringBuilder, ByVal source As Object)
        Sub WriteElementStart(stringStream As Text.StringBuilder, sourceType As Type, objectInfo As ObjectInfo)
        Sub WriteElementEnd(stringStream As Text.StringBuilder, sourceType As Type, objectInfo As ObjectInfo)
        Sub WriteXmlAttribute(ByVal stringStream As Text.StringBuilder, ByVal infoEx As ReflectiveProperty, ByVal value As Object, ByVal attributeName As String)
        Function GetAttributeTypes() As List(Of Type)
    End Interface
End Namespace
