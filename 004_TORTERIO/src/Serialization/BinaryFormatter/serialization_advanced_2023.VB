Namespace Serialization.BinaryFormatter
#Region "TORTERIO Serialization.BinaryFormatter Structs"

    Friend Enum BinaryTypeCode As Byte
        [Boolean] = 1
        [Byte] = 2
        [Char] = 3
        [Decimal] = 5
        [Double] = 6
        Int16 = 7
        Int32 = 8
        Int64 = 9
        [SByte] = 10
        [Single] = 11
        TimeSpan = 12
        DateTime = 13
        UInt16 = 14
        UInt32 = 15
        UInt64 = 16
        Null = 17
        [String] = 18
    End Enum

    Friend Enum MethodFlags
        NoArguments = 1
        PrimitiveArguments = 2
        ArgumentsInSimpleArray = 4
        ArgumentsInMultiArray = 8
        ExcludeLogicalCallContext = 16
        IncludesLogicalCallContext = 64
        IncludesSignature = 128
        FormatMask = 15
        GenericArguments = 32768
        NeedsInfoArrayMask = 32972
    End Enum

    Friend Enum ObjectRecordStatus As Byte
        Unregistered = 0
        ReferenceUnsolved = 1
        ReferenceSolved = 2
    End Enum

    Friend Enum ReturnTypeTag As Byte
        Null = 2
        PrimitiveType = 8
        ObjectType = 16
        Exception = 32
    End Enum

    Friend Enum TypeTag As Byte
        PrimitiveType = 0
        [String] = 1
        ObjectType = 2
        RuntimeType = 3
        GenericType = 4
        ArrayOfObject = 5
        ArrayOfString = 6
        ArrayOfPrimitiveType = 7
    End Enum

#End Region
#Region "TORTERIO Serialization.BinaryFormatter Interfaces"

    Friend Interface IInternalMessage
#Region "PROPERTIES"
        Property TargetIdentity() As System.Object
        Property Uri() As String
#End Region
    End Interface

#End Region
#Region "TORTERIO Serialization.BinaryFormatter Arrays"

    Friend Enum ArrayStructure As Byte
        SingleDimensional = 0
        Jagged = 1
        MultiDimensional = 2
    End Enum

#End Region
End Namespace

Namespace Serialization.Interfaces
''' <summary>
''' Liste der zusätzlich zu den vorhandenen primitiven Datentypen zu berücksichtigenden Datentypen
''' </summary>
Public Interface IBasicTypes
    Function GetBasicTypes() As List(Of System.Type)
End Interface 'IBasicTypes
End Namespace
