Imports System.ComponentModel
Imports System.Globalization
Imports System.Xml

''' <summary>
''' Keyed value store behind PropertyService and IMementoCapable. Values are kept as given;
''' values read from XML are kept as invariant strings and converted on Get(Of T).
''' </summary>
Public Class Properties
    Private m_values As New Dictionary(Of String, Object)

    Public Event PropertyChanged As PropertyChangedEventHandler

    ''' <summary>
    ''' The value as invariant text, or an empty string for a missing key.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal key As String) As String
        Get
            Dim value As Object = Nothing
            If Not m_values.TryGetValue(key, value) OrElse value Is Nothing Then Return String.Empty
            Return ToInvariantString(value)
        End Get
    End Property

    Public Function [Get](Of T)(ByVal key As String, ByVal defaultValue As T) As T
        Dim value As Object = Nothing
        If Not m_values.TryGetValue(key, value) OrElse value Is Nothing Then Return defaultValue
        If TypeOf value Is T Then Return DirectCast(value, T)
        Try
            If TypeOf value Is String Then
                Dim text = DirectCast(value, String)
                If GetType(T).IsEnum Then Return CType([Enum].Parse(GetType(T), text), T)
                Return CType(TypeDescriptor.GetConverter(GetType(T)).ConvertFromInvariantString(text), T)
            End If
            Return CType(Convert.ChangeType(value, GetType(T), CultureInfo.InvariantCulture), T)
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

    ''' <summary>
    ''' Stores the value and raises PropertyChanged when it differs from the old one.
    ''' </summary>
    Public Sub [Set](Of T)(ByVal key As String, ByVal value As T)
        Dim oldValue As Object = Nothing
        m_values.TryGetValue(key, oldValue)
        If Object.Equals(oldValue, value) Then Return
        m_values(key) = value
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Me, key, oldValue, value))
    End Sub

    ''' <summary>
    ''' Reads Property elements (name, value) and nested Properties elements up to the end tag
    ''' named endElement.
    ''' </summary>
    Public Sub ReadProperties(ByVal reader As XmlReader, ByVal endElement As String)
        If reader.IsEmptyElement Then Return
        While reader.Read()
            Select Case reader.NodeType
                Case XmlNodeType.EndElement
                    If reader.LocalName = endElement Then Return
                Case XmlNodeType.Element
                    Dim name As String = reader.GetAttribute("name")
                    If reader.LocalName = "Properties" Then
                        Dim child As New Properties()
                        child.ReadProperties(reader, "Properties")
                        m_values(name) = child
                    ElseIf reader.LocalName = "Property" Then
                        m_values(name) = reader.GetAttribute("value")
                    End If
            End Select
        End While
    End Sub

    Public Sub WriteProperties(ByVal writer As XmlWriter)
        For Each entry In m_values
            If TypeOf entry.Value Is Properties Then
                writer.WriteStartElement("Properties")
                writer.WriteAttributeString("name", entry.Key)
                DirectCast(entry.Value, Properties).WriteProperties(writer)
                writer.WriteEndElement()
            ElseIf entry.Value IsNot Nothing Then
                writer.WriteStartElement("Property")
                writer.WriteAttributeString("name", entry.Key)
                writer.WriteAttributeString("value", ToInvariantString(entry.Value))
                writer.WriteEndElement()
            End If
        Next
    End Sub

    Private Shared Function ToInvariantString(ByVal value As Object) As String
        If TypeOf value Is String Then Return DirectCast(value, String)
        Return TypeDescriptor.GetConverter(value.GetType()).ConvertToInvariantString(value)
    End Function
End Class
