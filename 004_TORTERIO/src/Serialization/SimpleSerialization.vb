' Writes an object as XML text and reads such text back into new objects, using ObjectInfo
' reflection data for each type. Serialize looks up the ObjectInfo, writes an open start tag, lets
' each ReflectiveProperty write itself back through this class's Write methods, and then writes
' the closing tag. The text then goes to the stream through a StreamWriter. Deserialize parses the
' whole stream into an XmlElement tree and walks it recursively. Basic-type or nullable properties
' come from attributes, list properties come from the items under a child element named after the
' property, and other objects come from child elements named after their type.
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Text
Imports TORTERIO.ReflectionTools
Imports TORTERIO.ReflectionTools.Interfaces
Imports TORTERIO.Serialization.Interfaces
Imports TORTERIO.XMLTools

Namespace Serialization
    Public Class SimpleSerialization
        Implements IFormatter
        Implements ISimpleSerializer
        Implements IBasicTypes

        ''' <summary>
        ''' Initial character capacity for the two-argument Serialize. The builder still grows past
        ''' it when the text is longer.
        ''' </summary>
        Private Const StringBuilderDefaultCapacity As Integer = 64000
        Private m_binder As SerializationBinder
        Private m_context As StreamingContext
        Private m_surrogateSelector As ISurrogateSelector
        Private reflectionCache As IReflectionPropertyCache
        ''' <summary>
        ''' Filled once by GetAttributeTypes and reused afterwards. The same list decides both how a
        ''' property is written and whether Deserialize reads it from an attribute.
        ''' </summary>
        Protected basicTypes As List(Of Type) = Nothing
        Private parentDeserializeType As Type = Nothing
        Dim criticalSection As Object = New Object()

        ''' <summary>
        ''' The given cache serves Serialize. Deserialize makes its own ReflectionPropertyCache on
        ''' each call, and when the given cache is also a ReflectionPropertyCache, both read the
        ''' same shared dictionary.
        ''' </summary>
        Sub New(reflectionCache As IReflectionPropertyCache)
            Me.reflectionCache = reflectionCache
            m_context = New StreamingContext(StreamingContextStates.All)
            basicTypes = GetAttributeTypes()

        End Sub

        Public Overridable Function GetAttributeTypes() As List(Of Type) Implements ISimpleSerializer.GetAttributeTypes
            ' Every call after the first returns the stored list, so the fifteen types below are
            ' added only once.
            If basicTypes IsNot Nothing Then Return basicTypes Else basicTypes = New List(Of Type)

            ' Values of these types go into attributes of the start tag rather than into child
            ' elements.
            basicTypes.Add(GetType(Boolean))
            basicTypes.Add(GetType(Byte))
            basicTypes.Add(GetType(SByte))
            basicTypes.Add(GetType(Char))
            basicTypes.Add(GetType(Decimal))
            basicTypes.Add(GetType(Double))
            basicTypes.Add(GetType(Single))
            basicTypes.Add(GetType(Integer))
            basicTypes.Add(GetType(UInteger))
            basicTypes.Add(GetType(Long))
            basicTypes.Add(GetType(ULong))
            basicTypes.Add(GetType(Short))
            basicTypes.Add(GetType(UShort))
            basicTypes.Add(GetType(String))
            basicTypes.Add(GetType(DateTime))

            Return basicTypes
        End Function

        Public Function Deserialize(serializationStream As IO.Stream, type As Type) As Object
            parentDeserializeType = type
            ' Reads the stream to its end in one pass. The recursive overload only passes the
            ' stream along and never reads from it again.
            Dim element As XmlElement = XmlHelpers.GetElements(New IO.StreamReader(serializationStream).ReadToEnd)

            Return Deserialize(serializationStream, element, type)

        End Function

        Public Function Deserialize(serializationStream As IO.Stream, element As XMLTools.XmlElement, type As Type) As Object
            ' No constructor runs, so members keep their default values unless the XML supplies
            ' them.
            Dim resultObject As Object = FormatterServices.GetUninitializedObject(type)
            ' A fresh cache on each call, but its dictionary is shared, so an ObjectInfo built on
            ' an earlier call is reused.
            Dim reflectionPropertyCache As New ReflectionPropertyCache
            Dim objectInfo As ObjectInfo = reflectionPropertyCache.GetCachedObjectInfo(resultObject, type, Me, Me)
            For i As Integer = 0 To objectInfo.propertyInfoDic.Count - 1
                If objectInfo.propertyInfoDic.Values(i).isList Then
                    ' The list property's type needs a public parameterless constructor.
                    Dim obj As Object = System.Activator.CreateInstance(objectInfo.propertyInfoDic.Values(i).info.PropertyType)
                    ' The first generic argument is taken as the item type. For example, List(Of
                    ' Appointment) gives Appointment, and each item element is deserialized as an
                    ' Appointment.
                    Dim elementType As Type = objectInfo.propertyInfoDic.Values(i).info.PropertyType.GetGenericArguments()(0)

                    For idx As Integer = 0 To element.ChildElements.Count - 1

                        If objectInfo.propertyInfoDic.Values(i).info.Name = element.ChildElements(idx).Name Then
                            ' Stays Nothing when the matching element has no children, so an empty
                            ' list element leaves the property unset.
                            Dim conObj As System.Collections.IList = Nothing
                            For ie As Integer = 0 To element.ChildElements(idx).ChildElements.Count - 1
                                Dim elementObj As Object = Deserialize(serializationStream, element.ChildElements(idx).ChildElements(ie), elementType)
                                conObj = obj
                                conObj.Add(elementObj)
                            Next
                            If conObj IsNot Nothing Then objectInfo.propertyInfoDic.Values(i).setter.SetValue(objectInfo.propertyInfoDic.Values(i), resultObject, conObj)

                        End If

                    Next
                Else
                    ' Such properties are read from the element's attributes, looked up by
                    ' property name.
                    If GetAttributeTypes.Contains(objectInfo.propertyInfoDic.Values(i).info.PropertyType) OrElse objectInfo.propertyInfoDic.Values(i).getter.IsNullable Then
                        SetProperty(resultObject, objectInfo.propertyInfoDic.Values(i), element.Attributes)
                    Else
                        ' A child element matches when its name equals the property's type name,
                        ' which is the name WriteElementStart writes. If several children match,
                        ' each is deserialized and the last one set wins. Two properties of the
                        ' same type both receive that last match.
                        For p As Integer = 0 To element.ChildElements.Count - 1

                            If element.ChildElements(p).Name = objectInfo.propertyInfoDic.Values(i).info.PropertyType.Name Then
                                Dim propertyObject As Object = Deserialize(serializationStream, element.ChildElements(p), objectInfo.propertyInfoDic.Values(i).info.PropertyType)
                                objectInfo.propertyInfoDic.Values(i).setter.SetValue(objectInfo.propertyInfoDic.Values(i), resultObject, propertyObject)
                            End If

                        Next
                    End If
                End If
            Next

            Return resultObject
        End Function

        Private Sub SetProperty(objectTarget As Object, reflectiveInfo As ReflectiveProperty, attributes As XmlAttributes)
            ' The attribute is found by property name. When the lookup gives Nothing, the property
            ' keeps its default.
            Dim value As String = attributes(reflectiveInfo.info.Name)
            If value IsNot Nothing Then
                ' Passes the raw attribute text together with the property's stored type. Any
                ' conversion is left to the setter.
                reflectiveInfo.setter.SetValue(reflectiveInfo.type, objectTarget, value)
            End If
        End Sub


        Public Overridable Sub WriteElementStart(stringStream As StringBuilder, sourceType As Type, objectInfo As ObjectInfo) Implements ISimpleSerializer.WriteElementStart
            ' The start tag is left open with no '>' so that attributes can follow.
            ' WriteXmlAttribute closes it after the last basic-type attribute.
            stringStream.Append("<"c)
            stringStream.Append(sourceType.Name)
        End Sub

        ''' <summary>
        ''' Uses the short type name, so a Customer yields &lt;/Customer&gt;, the same name that
        ''' Deserialize compares child elements against.
        ''' </summary>
        Public Overridable Sub WriteElementEnd(stringStream As StringBuilder, sourceType As Type, objectInfo As ObjectInfo) Implements ISimpleSerializer.WriteElementEnd
            stringStream.Append("<"c)
            stringStream.Append("/"c)
            stringStream.Append(sourceType.Name)
            stringStream.Append(">"c)
        End Sub

        Protected Overridable Sub WriteObjectPropertiesToBuilder(stringStream As StringBuilder, source As Object, objectInfo As ObjectInfo)
            ' Properties are written in the dictionary's value order, the same order Deserialize
            ' walks when it reads them back.
            For i As Integer = 0 To objectInfo.propertyInfoDic.Count - 1
                objectInfo.propertyInfoDic.Values(i).Write(stringStream, source, Me)
            Next

        End Sub

        ''' <summary>
        ''' The value goes in as its ToString text, XML-escaped. Example: name Id and value 5 give `
        ''' Id="5" ` and, if last, `&gt; `.
        ''' </summary>
        Public Overridable Sub WriteXmlAttribute(ByVal stringStream As StringBuilder, infoEx As ReflectiveProperty, ByVal value As Object, ByVal attributeName As String) Implements ISimpleSerializer.WriteXmlAttribute
            stringStream.Append(" "c)
            stringStream.Append(attributeName)
            stringStream.Append("="c)
            stringStream.Append(""""c)
            stringStream.Append(Security.SecurityElement.Escape(value))
            stringStream.Append(""""c)
            stringStream.Append(" "c)
            If infoEx.IsLastBasicTypeAttribute Then
                stringStream.Append(">"c)
                stringStream.Append(" "c)
            End If
        End Sub

        Public Property SurrogateSelector As Runtime.Serialization.ISurrogateSelector Implements Runtime.Serialization.IFormatter.SurrogateSelector
            Get
                Return m_surrogateSelector
            End Get
            Set(value As Runtime.Serialization.ISurrogateSelector)
                m_surrogateSelector = value
            End Set
        End Property

        Public Property Binder As Runtime.Serialization.SerializationBinder Implements Runtime.Serialization.IFormatter.Binder
            Get
                Return m_binder
            End Get
            Set(value As Runtime.Serialization.SerializationBinder)
                m_binder = value
            End Set
        End Property

        Public Property Context As Runtime.Serialization.StreamingContext Implements Runtime.Serialization.IFormatter.Context
            Get
                Return m_context
            End Get
            Set(value As Runtime.Serialization.StreamingContext)
                m_context = value
            End Set
        End Property


        Public Sub Serialize(serializationStream As IO.Stream, source As Object) Implements IFormatter.Serialize
            Serialize(serializationStream, source, StringBuilderDefaultCapacity)
        End Sub


        Public Sub Serialize(serializationStream As IO.Stream, source As Object, initialCapacity As Integer)
            Dim stringStream As New StringBuilder
            ' The builder is still empty here, so only a negative capacity is rejected.
            stringStream.Capacity = initialCapacity
            Serialize(stringStream, source)

            Dim encoding As New UnicodeEncoding
            ' The writer uses its default encoding. It is flushed but not disposed, so the
            ' caller's stream stays open.
            Dim streamWriter As New IO.StreamWriter(serializationStream)
            streamWriter.Write(stringStream.ToString)
            streamWriter.Flush()
        End Sub


        Public Sub Serialize(stringStream As System.Text.StringBuilder, source As Object) Implements ISimpleSerializer.Serialize
            ' The source must not be Nothing, because its runtime type selects both the ObjectInfo
            ' and the element name.
            Dim sourceType As Type = source.GetType
            ' Passes itself as both the serializer and the basic-type source, so ObjectInfo is
            ' built against this instance and any overrides it has.
            Dim objectInfo As ObjectInfo = reflectionCache.GetCachedObjectInfo(source, sourceType, Me, Me)
            ' The order matters: the property writers append attributes to the start tag while it
            ' is still open, before WriteElementEnd adds the closing tag.
            WriteElementStart(stringStream, sourceType, objectInfo)
            WriteObjectPropertiesToBuilder(stringStream, source, objectInfo)
            WriteElementEnd(stringStream, sourceType, objectInfo)
        End Sub

        Public Function GetBasicTypes() As List(Of Type) Implements IBasicTypes.GetBasicTypes
            ' Returns the same list as GetAttributeTypes, including the result of any override in
            ' a derived class.
            Return GetAttributeTypes()
        End Function

        Public Function Deserialize(serializationStream As IO.Stream) As Object Implements IFormatter.Deserialize
            ' Deserializing without a target type is not supported; callers use the overloads that
            ' take a Type.
            Throw New NotImplementedException(" Use facade layer instead")
        End Function
    End Class
End Namespace
