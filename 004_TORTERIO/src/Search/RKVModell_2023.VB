Namespace Search
''' <summary>
''' Interface for attached elements
''' </summary>
Public Interface IAttachedBase
    ''' <summary>
    ''' Gets or sets the command/method that will be executed, when a
    ''' </summary>
    ''' <value>The command that will be executed.</value>
    Property ElementCommand() As Object
End Interface

''' <summary>
''' Interface for external linked elements
''' </summary>
Public Interface IExternalLink
    Inherits IAttachedBase

#Region "PROPERTY"
    Property Tag() As Object
    Property Name() As String
#End Region

End Interface

''' <summary>
''' Interface for GuiElemente for RKV Elemente
''' </summary>
Public Interface IRKVElement
    Inherits IAttachedBase

#Region "PROPERTIES"

    Property RkvId() As String
    Property HID() As String
    Property AcadHandle() As String
    Property GewerkId() As Integer
    Property Name() As String
    Property Description() As String
    Property DWFName() As String
    Property DWGName() As String

#End Region

End Interface
End Namespace
