Imports System.ComponentModel

Namespace Search

    ''' <summary>
    ''' Repräsentiert ein RKVElement innerhalb einer Suche.<br/>Diese Klasse ist die Basis einer unklassifizierten Suche.
    ''' </summary>
    Public Class RKVElement
        Implements IRKVElement

        ''' <summary>
        ''' Eine eindeutige ID für das Element (UID)
        ''' </summary>
        Public Property RkvId() As String Implements IRKVElement.RkvId
            Get
                Return m_RkvId
            End Get
            Set(ByVal value As String)
                m_RkvId = value
            End Set
        End Property
        ''' <summary>
        ''' No format or uniqueness check is made here, and the value is stored as given, Nothing
        ''' included.
        ''' </summary>
        Private m_RkvId As String
        ''' <summary>
        ''' Die HID des Elements.<br/>
        ''' Zu HID siehe Produktdefinition, Kapitel HID.
        ''' </summary>
        Public Property HID() As String Implements IRKVElement.HID
            Get
                Return m_HID
            End Get
            Set(ByVal value As String)
                m_HID = value
            End Set
        End Property
        Private m_HID As String
        ''' <summary>
        ''' Eindeutiges Element innerhalb eines Dokumentes in AutoCAD.
        ''' </summary>
        Public Property AcadHandle() As String Implements IRKVElement.AcadHandle
            Get
                Return m_AcadHandle
            End Get
            Set(ByVal value As String)
                m_AcadHandle = value
            End Set
        End Property
        Private m_AcadHandle As String
        ''' <summary>
        ''' Der Name des Elements der durch die Suche gefunden wurde.
        ''' </summary>
        Public Property Name() As String Implements IRKVElement.Name
            Get
                Return m_Name
            End Get
            Set(ByVal value As String)
                m_Name = value
            End Set
        End Property
        Private m_Name As String
        ''' <summary>
        ''' Die Gewerkskennung des Elements, dem das Element zugeordnet/gefunden werden soll.
        ''' </summary>
        Public Property GewerkId() As Integer Implements IRKVElement.GewerkId
            Get
                ' Only the three- and four-argument constructors assign this field. After the
                ' two-argument one, the string is still Nothing when it is first read.
                Return CInt(m_GewerkId)
            End Get
            Set(ByVal value As Integer)
                m_GewerkId = value
            End Set
        End Property

        ''' <summary>
        ''' GewerkId is kept as text rather than Integer. The setter stores the decimal string, for
        ''' example 42 becomes "42", and the getter parses it back with CInt.
        ''' </summary>
        Private m_GewerkId As String

        ''' <summary>
        ''' Zusatzinormation zum Element. Z.B. Explizite Ganglinienkennung wird hier erwartet.
        ''' </summary>
        Public Property Description() As String Implements IRKVElement.Description
            Get
                Return m_Description
            End Get
            Set(ByVal value As String)
                m_Description = value
            End Set
        End Property

        Private m_Description As String

        ''' <summary>
        ''' The field is typed Object and has no check on assignment, so any value, Nothing
        ''' included, is accepted and returned unchanged.
        ''' </summary>
        Private m_Command As Object
        ''' <summary>
        ''' Wird nur verwendet wenn das Element durch eine Suche (Suchinfo Objekt) gefunden wurde.<br/>Hier sollte immer ein Suchinfoobjekt angegeben werden.<br/>
        ''' Es muss im Fall eines Suchinfoobjektes die Kommandoinformation ganz oder weitesgehend enthalten sein.<br/>
        ''' Es sollten alle Parameter für die Ausführung eines Suchbefehles ausgefüllt sein.
        ''' </summary>
        Public Property ElementCommand() As Object Implements IAttachedBase.ElementCommand
            Get
                Return m_Command
            End Get
            Set(ByVal value As Object)
                m_Command = value
            End Set
        End Property


        ''' <summary>
        ''' No constructor sets DWFName or DWGName, so they stay Nothing until assigned through
        ''' their properties.
        ''' </summary>
        Public Property DWFName() As String Implements IRKVElement.DWFName
            Get
                Return m_DWFName
            End Get
            Set(ByVal value As String)
                m_DWFName = value
            End Set
        End Property
        Private m_DWFName As String


        Public Property DWGName() As String Implements IRKVElement.DWGName
            Get
                Return m_DWGName
            End Get
            Set(ByVal value As String)
                m_DWGName = value
            End Set
        End Property
        Private m_DWGName As String


        ''' <summary>
        ''' Erstellt ein neues Objetk
        ''' </summary>
        ''' <param name="Name">Der Name</param>
        ''' <param name="RkvId">UID</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal Name As String, ByVal RkvId As String)
            ' Only name and id are set. GewerkId, Description, HID, AcadHandle, ElementCommand and
            ' the file names stay unset until assigned.
            m_Name = Name
            m_RkvId = RkvId
        End Sub

        ''' <summary>
        ''' Erstellt ein neues Objetk
        ''' </summary>
        ''' <param name="Name">Der Name</param>
        ''' <param name="RkvId">UID</param>
        ''' <param name="GewerkId">Gewerk-ID</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal Name As String, ByVal RkvId As String, ByVal GewerkId As Integer)
            m_Name = Name
            m_RkvId = RkvId
            m_GewerkId = GewerkId
        End Sub

        ''' <summary>
        ''' Erstellt ein neues Objetk
        ''' </summary>
        ''' <param name="Name">Der Name</param>
        ''' <param name="RkvId">UID</param>
        ''' <param name="GewerkId">Gewerk-ID</param>
        ''' <param name="Description">Beschreibung/Hinweis</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal Name As String, ByVal RkvId As String, ByVal GewerkId As Integer, ByVal Description As String)
            ' The assignments are repeated in each overload rather than chained, so the overloads
            ' differ only in which fields they fill.
            m_Name = Name
            m_RkvId = RkvId
            m_GewerkId = GewerkId
            m_Description = Description
        End Sub

    End Class


End Namespace
