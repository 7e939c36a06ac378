''' <summary>
''' Plain data holders for a tree of monitored items. Node carries its identity as integer ids
''' (source, own id, parent id), text labels, a NodeType, a current value with its time and units,
''' and a history list of LogValues entries. Each LogValues entry pairs a value with a LogValueTypes
''' tag and a timestamp. Parent and child are linked only by matching ParentNodeId to NodeId, not by
''' object references. Properties pass values straight through with no checks. Because values are
''' stored as Object, nothing in this code makes Value agree with its ValueType tag.
''' </summary>
Public Class LogValues

    Private m_ValueType As LogValueTypes
    Private m_Value As Object
    Private m_ValueTime As DateTime

    Public Property ValueType As LogValueTypes
        Get
            Return m_ValueType
        End Get
        Set(value As LogValueTypes)
            m_ValueType = value
        End Set
    End Property


    Public Property Value As Object
        Get
            Return m_Value
        End Get
        Set(value As Object)
            m_Value = value
        End Set
    End Property


    Public Property ValueTime As DateTime
        Get
            Return m_ValueTime
        End Get
        Set(value As DateTime)
            m_ValueTime = value
        End Set
    End Property


    ''' <summary>
    ''' Assigns through the properties, so any later logic added to a setter also runs at
    ''' construction.
    ''' </summary>
    Sub New(ValueType As LogValueTypes, Value As Object, ValueTime As DateTime)
        Me.ValueType = ValueType
        Me.Value = Value
        Me.ValueTime = ValueTime
    End Sub

End Class

''' <summary>
''' No constructor sets NodeId, so it stays 0 until it is assigned. Only the second overload sets
''' ValueType; with the other two it stays 0, which matches no LogValueTypes member. Only the third
''' overload sets ParentNodeId; with the other two it stays 0.
''' </summary>
Public Class Node

    Private m_SourceId As Integer
    Private m_NodeId As Integer
    ''' <summary>
    ''' gives the nodeid to which the class is added as child
    ''' </summary>
    Private m_ParentNodeId As Integer
    Private m_Name As String
    Private m_DisplayName As String
    Private m_Description As String
    Private m_NodeType As NodeTypes
    Private m_ValueType As LogValueTypes
    ''' <summary>
    ''' Current value and its time are kept apart from LogValues. Setting Value adds nothing to the
    ''' history list.
    ''' </summary>
    Private m_Value As Object
    Private m_ValueTime As DateTime
    Private m_HID As String

    ''' <summary>
    ''' Created together with the node, so a new Node always starts with an empty list rather than
    ''' Nothing. The LogValues setter can still replace it with another list or with Nothing.
    ''' </summary>
    Private m_LogValues As New List(Of LogValues)
    ''' <summary>
    ''' Unit and UnitLong are never set by a constructor, so they stay Nothing until assigned.
    ''' </summary>
    Private m_Unit As String
    Private m_UnitLong As String

    Sub New(sourceId As Integer, name As String, displayName As String, description As String, nodeType As NodeTypes)
        m_SourceId = sourceId
        m_Name = name
        m_DisplayName = displayName
        m_Description = description
        m_NodeType = nodeType
    End Sub
    Sub New(sourceId As Integer, name As String, displayName As String, description As String, nodeType As NodeTypes, valueType As LogValueTypes)
        m_SourceId = sourceId
        m_Name = name
        m_DisplayName = displayName
        m_Description = description
        m_ValueType = valueType
        m_NodeType = nodeType
    End Sub
    Sub New(sourceId As Integer, parentId As Integer, name As String, displayName As String, description As String, nodeType As NodeTypes)
        m_SourceId = sourceId
        m_ParentNodeId = parentId
        m_Name = name
        m_DisplayName = displayName
        m_Description = description
        m_NodeType = nodeType
    End Sub
    Public Property SourceId As Integer
        Get
            Return m_SourceId
        End Get
        Set(value As Integer)
            m_SourceId = value
        End Set
    End Property
    Public Property NodeId As Integer
        Get
            Return m_NodeId
        End Get
        Set(value As Integer)
            m_NodeId = value
        End Set
    End Property
    Public Property ParentNodeId As Integer
        Get
            Return m_ParentNodeId
        End Get
        Set(value As Integer)
            m_ParentNodeId = value
        End Set
    End Property
    Public Property Name As String
        Get
            Return m_Name
        End Get
        Set(value As String)
            m_Name = value
        End Set
    End Property
    Public Property DisplayName As String
        Get
            Return m_DisplayName
        End Get
        Set(value As String)
            m_DisplayName = value
        End Set
    End Property
    Public Property Description As String
        Get
            Return m_Description
        End Get
        Set(value As String)
            m_Description = value
        End Set
    End Property
    Public Property NodeType As NodeTypes
        Get
            Return m_NodeType
        End Get
        Set(value As NodeTypes)
            m_NodeType = value
        End Set
    End Property

    Public Property ValueType As LogValueTypes
        Get
            Return m_ValueType
        End Get
        Set(value As LogValueTypes)
            m_ValueType = value
        End Set
    End Property


    Public Property Value As Object
        Get
            Return m_Value
        End Get
        Set(value As Object)
            m_Value = value
        End Set
    End Property


    Public Property ValueTime As DateTime
        Get
            Return m_ValueTime
        End Get
        Set(value As DateTime)
            m_ValueTime = value
        End Set
    End Property


    Public Property HID As String
        Get
            Return m_HID
        End Get
        Set(value As String)
            m_HID = value
        End Set
    End Property


    Public Property LogValues As List(Of LogValues)
        Get
            Return m_LogValues
        End Get
        Set(value As List(Of LogValues))
            m_LogValues = value
        End Set
    End Property

    Public Property Unit As String
        Get
            Return m_Unit
        End Get
        Set(value As String)
            m_Unit = value
        End Set
    End Property

    Public Property UnitLong As String
        Get
            Return m_UnitLong
        End Get
        Set(value As String)
            m_UnitLong = value
        End Set
    End Property

End Class
''' <summary>
''' Members start at 1, so an unset LogValueTypes field (0) is distinguishable from every valid tag.
''' </summary>
Public Enum LogValueTypes As Integer
    [Integer] = 1
    [Float] = 2
    [String] = 3
    [Bool] = 4
End Enum
''' <summary>
''' States are numbered in bands of 100000, and ALARM_VORALARM sits one above ALARM within the same
''' band. Comparing raw values therefore orders the states by band.
''' </summary>
Public Enum NodeStates As Integer
    Normal = 0
    ALARM = 100000
    ALARM_VORALARM = 100001
    STOERUNG = 200000
    ABSCHALTUNG = 300000
    AUSGELOEST = 400000
    WARTUNG = 500000
End Enum

''' <summary>
''' Every Node constructor takes a NodeTypes argument, so NodeType is set from the moment of
''' construction, unlike ValueType.
''' </summary>
Public Enum NodeTypes As Integer
    StateNode = 10
    ValueNode = 20
End Enum
