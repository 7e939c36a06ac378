' Turns XML fragment strings into this namespace's element structures, into an XPath selection, or
' into a DataSet. GetElements builds a tree by streaming through an XmlReader and keeping one
' current-element pointer. The pointer moves down on start tags and back up on end tags and
' self-closing tags. GetFlattenedElements instead yields a flat list of only the elements that
' carry attributes. ToDataSet builds on that flat list.
Imports System.Xml
Imports System.IO
Imports System.Text
Imports System.Xml.XPath

Namespace XMLTools
Public Class XmlHelpers

    ''' <summary>
    ''' Returns whichever element is current when reading ends, which is normally the root. Example:
    ''' for &lt;a&gt;&lt;b x="1"/&gt;&lt;/a&gt;, a is created first. b is then added as a child of a
    ''' and gets attribute x. Because b is empty, a becomes current again, and the end tag of a
    ''' leaves a current.
    ''' </summary>
    Public Shared Function GetElements(ByVal XmlFragement As String) As XmlElement
        Dim nodeElements As XmlElements = New XmlElements()

        Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(XmlFragement)
        Dim mem_stream As Stream = New MemoryStream(byteArray)

        Dim reader As XmlReader = XmlReader.Create(mem_stream)
        Dim CurrentElement As XmlElement = Nothing

        While reader.Read()
            If reader.NodeType = XmlNodeType.Element Then

                ' The first start tag creates the root. Its IsInitialized flag is still False at
                ' this point, so the check below does not also add the root as its own child.
                If CurrentElement Is Nothing Then CurrentElement = New XmlElement With {.Name = reader.Name}
                ' Every later start tag finds the current element initialized, so it becomes a new
                ' child and then the current element.
                If CurrentElement.IsInitialized Then

                    Dim newElement As XmlElement = New XmlElement With {.Name = reader.Name, .Parent = CurrentElement}
                    CurrentElement.ChildElements.Add(newElement)
                    CurrentElement = newElement
                End If
                If reader.HasAttributes Then
                    While reader.MoveToNextAttribute()
                        CurrentElement.Attributes.Add(reader.Name, reader.Value)
                    End While
                    ' Returning to the element node lets the IsEmptyElement check below test the
                    ' element rather than its last attribute.
                    reader.MoveToElement() ' get us back on track.
                End If

                CurrentElement.IsInitialized = True
                ' A self-closing element has no end tag, so its parent becomes current again.
                If reader.IsEmptyElement AndAlso CurrentElement.Parent IsNot Nothing Then CurrentElement = CurrentElement.Parent
            ElseIf reader.NodeType = XmlNodeType.EndElement Then
                ' The root has no parent, so its end tag leaves it current, and it is what the
                ' method returns.
                If CurrentElement.Parent IsNot Nothing Then
                    CurrentElement = CurrentElement.Parent
                End If
            End If
        End While


        Return CurrentElement
    End Function

    Private Shared Sub GetElements(ByVal reader As XmlReader, ByVal element As XmlElement)
        Dim currElement As XmlElement = element

        While reader.Read()

            GetAttributes(reader, currElement)

        End While
    End Sub

    Private Shared Sub GetAttributes(ByVal reader As XmlReader, ByVal currElement As XmlElement)
        For i = 0 To (reader.AttributeCount - 1)
            If reader.IsStartElement Then
                Dim newElement As XmlElement = New XmlElement
                currElement.ChildElements.Add(newElement)
                newElement.Name = reader.Name
                GetAttributes(reader, newElement)
            Else
                reader.MoveToNextAttribute()

                currElement.Attributes.Add(reader.Name, reader.Value)

            End If
        Next
    End Sub

    ''' <summary>
    ''' Yields one element per start tag that has at least one attribute, in document order. The
    ''' elements have no parent or child links, and elements without attributes are dropped.
    ''' </summary>
    Public Shared Function GetFlattenedElements(ByVal XmlFragement As String) As XmlElements
        Dim nodeElements As XmlElements = New XmlElements

        Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(XmlFragement)
        Dim mem_stream As Stream = New MemoryStream(byteArray)

        Dim reader As XmlReader = XmlReader.Create(mem_stream)

        While reader.Read()

            If reader.IsStartElement Then

                Dim attributeCount As Integer = reader.AttributeCount

                Dim currElement As XmlElement = Nothing

                ' For an element without attributes, the loop below runs zero times, so the
                ' Nothing in currElement is never used.
                If (attributeCount > 0) Then

                    currElement = New XmlElement With {.Name = reader.Name}
                    nodeElements.Add(currElement)

                End If

                For i = 0 To (reader.AttributeCount - 1)

                    ' Each call advances to the next attribute in order. The following Read
                    ' continues from the element after this one.
                    reader.MoveToNextAttribute()

                    currElement.Attributes.Add(reader.Name, reader.Value)

                Next
            End If
        End While
        Return nodeElements
    End Function

    ''' <summary>
    ''' Concatenates the outer XML of every node the XPath selects inside one &lt;root&gt; element,
    ''' so several matches still form a single fragment. No match gives &lt;root&gt;&lt;/root&gt;.
    ''' </summary>
    Public Shared Function GetElementString(ByVal XPath As String, ByVal XmlFragment As String) As String
        Dim xmlDoc = New XmlDocument
        xmlDoc.LoadXml(XmlFragment)
        Dim itor As XPathNodeIterator = xmlDoc.CreateNavigator.Select(XPath)
        Dim sb As StringBuilder = New StringBuilder
        Call sb.Append("<root>")
        While (itor.MoveNext())
            Call sb.Append(itor.Current.OuterXml)
        End While
        Call sb.Append("</root>")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Expects at least one element with attributes. Columns come only from the first such element,
    ''' so later elements should use only attribute names found there.
    ''' </summary>
    Public Shared Function ToDataSet(ByVal xmlFragment As String) As System.Data.DataSet
        Dim elements As XmlElements = XmlHelpers.GetFlattenedElements(xmlFragment)
        Dim result As New DataSet()
        result.Tables.Add()

        For k As Integer = 0 To elements(0).Attributes.Count - 1
            Dim column As New DataColumn(elements(0).Attributes(k).Name)
            result.Tables(0).Columns.Add(column)
        Next

        For i As Integer = 0 To elements.Count - 1
            ' Row i is added just before it is filled, which keeps row indexes in step with
            ' element indexes. Example: <r><i a="1" b="2"/><i a="3"/></r> gives columns a and b,
            ' with rows (1, 2) and (3, null), because r has no attributes and is skipped.
            result.Tables(0).Rows.Add()
            For j As Integer = 0 To elements(i).Attributes.Count - 1
                result.Tables(0).Rows(i)(elements(i).Attributes(j).Name) = elements(i).Attributes(j).Value
            Next
        Next

        Return result
    End Function
End Class
End Namespace
