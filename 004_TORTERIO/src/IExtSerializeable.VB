Imports System.Runtime.Serialization

''' <summary>
''' Interface for Serialize own objects with <see cref="System.Runtime.Serialization"/>
''' </summary>
Public Interface IExtSerializeable

#Region "METHODEN"

    ''' <summary>
    ''' Method for Get Data for Serialization
    ''' </summary>
    ''' <param name="info">Info object that receives the serialized object data about this object.</param>
    ''' <param name="context">Context that describes the destination of the serialized stream.</param>
    Sub SetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)

#End Region

End Interface
