' Keeps one process-wide set of properties behind shared members and stores them as an XML file
' named after the properties name. InitializeService must run first: it creates the store, records
' the directories and file name, and forwards the store's change notifications. Until then, Get
' returns an empty string or the given default, Set does nothing and Load throws. Load reads the
' copy in the config directory and falls back to an options folder under the data directory. Save
' writes only to the config directory.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml

Partial Public Class PropertyService
    ''' <summary>
    ''' The private constructor means the class is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    Private Shared m_propertyFileName As String
    Private Shared m_propertyXmlRootNodeName As String

    Private Shared m_configDirectory As String
    Private Shared m_dataDirectory As String

    Private Shared m_properties As Properties

    ''' <summary>
    ''' Gets if the service is initialized.
    ''' </summary>
    Public Shared ReadOnly Property Initialized() As Boolean
        Get
            ' The store doubles as the initialization flag, because only InitializeService assigns
            ' it.
            Return m_properties IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Initializes the service.
    ''' </summary>
    ''' <param name="configDirectory">The configuration directory.</param>
    ''' <param name="dataDirectory">The data directory.</param>
    ''' <param name="propertiesName">The name to store the properties under.</param>
    Public Shared Sub InitializeService(configDirectory As String, dataDirectory As String, propertiesName As String)
        ' A null argument is rejected before any shared state changes, so the earlier state stays
        ' as it was.
        If configDirectory Is Nothing OrElse dataDirectory Is Nothing OrElse propertiesName Is Nothing Then
            Throw New ArgumentNullException()
        End If

        m_properties = New Properties()
        m_configDirectory = configDirectory
        m_dataDirectory = dataDirectory
        m_propertyXmlRootNodeName = propertiesName
        ' For example, the properties name "Settings" gives the root element Settings and the file
        ' Settings.xml.
        m_propertyFileName = propertiesName & ".xml"

        ' Each call creates a new store and attaches the handler to it; the previous store is no
        ' longer referenced here.
        AddHandler m_properties.PropertyChanged, New PropertyChangedEventHandler(AddressOf PropertiesPropertyChanged)
    End Sub

    Public Shared ReadOnly Property ConfigDirectory() As String
        Get
            Return m_configDirectory
        End Get
    End Property

    Public Shared ReadOnly Property DataDirectory() As String
        Get
            Return m_dataDirectory
        End Get
    End Property

    Public Shared Function [Get](ByVal [property] As String) As String
        If (Initialized) Then
            Return m_properties([property])
        Else
            Return String.Empty
        End If
    End Function

    Public Shared Function [Get](Of T)(ByVal [property] As String, ByVal defaultValue As T) As T
        If (Initialized) Then
            Return m_properties.[Get](Of T)([property], defaultValue)
        Else
            Return defaultValue
        End If
    End Function

    ''' <summary>
    ''' Sets the Property.
    ''' </summary>
    Public Shared Sub [Set](Of T)(ByVal [property] As String, ByVal value As T)
        If (Initialized) Then
            m_properties.[Set](Of T)([property], value)
        End If
    End Sub

    ''' <summary>
    ''' Loads the properties.
    ''' </summary>
    Public Shared Sub Load()
        If m_properties Is Nothing Then
            Throw New InvalidOperationException("Service is not initialized.")
        End If
        ' Create the directory if it does not exist.
        If Not Directory.Exists(m_configDirectory) Then
            Directory.CreateDirectory(m_configDirectory)
        End If
        Dim fileName As String = Path.Combine(m_configDirectory, m_propertyFileName)
        ' If the config-directory file exists and parses, loading stops here. Otherwise the
        ' options copy is tried, and its result is ignored, so the store keeps its current values
        ' if both fail.
        If LoadPropertiesFromStream(fileName) Then
            Return
        End If
        fileName = Path.Combine(Path.Combine(DataDirectory, "options"), m_propertyFileName)
        LoadPropertiesFromStream(fileName)
    End Sub

    Public Shared Function LoadPropertiesFromStream(ByVal fileName As String) As Boolean
        If File.Exists(fileName) = False Then
            Return False
        End If
        Try
            Using reader = New XmlTextReader(fileName)
                ' With no resolver, the reader does not fetch external DTDs or entities.
                reader.XmlResolver = Nothing
                While reader.Read()
                    If reader.IsStartElement() Then
                        ' Only the first start element is handed to the store, which reads it
                        ' under the root name. Returning right away leaves the rest of the file
                        ' unread by this loop.
                        m_properties.ReadProperties(reader, m_propertyXmlRootNodeName)
                        Return True
                    End If
                End While
            End Using
        Catch ex As XmlException
        End Try
        ' Reached for malformed XML or a file with no element, which lets Load try the fallback
        ' file.
        Return False
    End Function

    ''' <summary>
    ''' Saves the properties.
    ''' </summary>
    Public Shared Sub Save()
        Dim filename As String = Path.Combine(m_configDirectory, m_propertyFileName)

        ' Any existing file is overwritten, and all properties are nested in one root element
        ' named after propertiesName.
        Using writer = New XmlTextWriter(filename, System.Text.Encoding.UTF8)

            writer.Formatting = Formatting.Indented

            writer.WriteStartElement(m_propertyXmlRootNodeName)

            m_properties.WriteProperties(writer)

            writer.WriteEndElement()

        End Using
    End Sub

    Public Shared Event PropertyChanged As PropertyChangedEventHandler
    Private Shared Sub PropertiesPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        If PropertyChangedEvent IsNot Nothing Then
            ' The event is raised again with Nothing as the sender, so handlers get the original
            ' event arguments without a reference to the inner store.
            RaiseEvent PropertyChanged(Nothing, e)
        End If
    End Sub
End Class
