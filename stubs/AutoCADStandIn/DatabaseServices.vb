' Stand-in for the AutoCAD .NET API, namespace Autodesk.AutoCAD.DatabaseServices (AcDbMgd): an in-memory drawing
' database with block and layer tables, entities, block references with attributes and transactions that undo the
' objects they created unless committed. Drawing files are the stand-in's own XML (blocks with their attribute
' definitions, and layers), not DWG.
Imports System.Xml.Linq
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
        ForNotify = 2
    End Enum

    Public Enum DuplicateRecordCloning
        Ignore = 1
    End Enum

    Public Enum DwgVersion
        Current = 0
    End Enum

    Public Structure ObjectId
        Friend ReadOnly Db As Database
        Friend ReadOnly Handle As Long

        Friend Sub New(db As Database, handle As Long)
            Me.Db = db : Me.Handle = handle
        End Sub

        Public ReadOnly Property IsNull As Boolean
            Get
                Return Db Is Nothing
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return Not IsNull AndAlso Db.Lookup(Me).IsErased
            End Get
        End Property

        Public Function GetObject(mode As OpenMode, Optional openErased As Boolean = False, Optional forceOpenOnLockedLayer As Boolean = False) As DBObject
            If IsNull Then Throw New InvalidOperationException("eNullObjectId")
            Dim obj = Db.Lookup(Me)
            If obj.IsErased AndAlso Not openErased Then Throw New InvalidOperationException("eWasErased")
            Return obj
        End Function

        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.Db Is b.Db AndAlso a.Handle = b.Handle
        End Operator

        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return Not a = b
        End Operator
    End Structure

    Public Class DBObject
        Implements IDisposable
        Public Property ObjectId As ObjectId
        Public Property OwnerId As ObjectId
        Public Property IsErased As Boolean

        Public ReadOnly Property Database As Database
            Get
                Return ObjectId.Db
            End Get
        End Property

        Public Sub [Erase](Optional erasing As Boolean = True)
            IsErased = erasing
        End Sub

        Public Sub UpgradeOpen()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Entity
        Inherits DBObject
        Public Property Layer As String = "0"
    End Class

    Public Class Polyline
        Inherits Entity
        Private ReadOnly m_Vertices As New List(Of Point2d)
        Public Property Closed As Boolean

        Public Sub AddVertexAt(index As Integer, pt As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            m_Vertices.Insert(index, pt)
        End Sub

        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return m_Vertices.Count
            End Get
        End Property

        Public Function GetPoint2dAt(index As Integer) As Point2d
            Return m_Vertices(index)
        End Function
    End Class

    Public Class AttributeDefinition
        Inherits Entity
        Public Property Tag As String
        Public Property TextString As String = ""
        Public Property Position As Point3d
    End Class

    Public Class AttributeReference
        Inherits Entity
        Public Property Tag As String
        Public Property TextString As String = ""
        Public Property Position As Point3d
    End Class

    Public Class AttributeCollection
        Implements IEnumerable
        Private ReadOnly m_Owner As BlockReference
        Private ReadOnly m_Ids As New List(Of ObjectId)

        Friend Sub New(owner As BlockReference)
            m_Owner = owner
        End Sub

        Public Function AppendAttribute(attr As AttributeReference) As ObjectId
            Dim id = m_Owner.Database.Register(attr, m_Owner.ObjectId)
            m_Ids.Add(id)
            Return id
        End Function

        Friend Sub Remove(id As ObjectId)
            m_Ids.Remove(id)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_Ids.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Ids.ToList().GetEnumerator()
        End Function
    End Class

    Public Class BlockReference
        Inherits Entity
        Public Property Position As Point3d
        Public Property BlockTableRecord As ObjectId
        Public Property ScaleFactors As New Scale3d(1, 1, 1)
        Public Property Rotation As Double
        Public ReadOnly Property AttributeCollection As AttributeCollection

        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            Me.Position = position
            Me.BlockTableRecord = blockTableRecord
            AttributeCollection = New AttributeCollection(Me)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return CType(BlockTableRecord.GetObject(OpenMode.ForRead), BlockTableRecord).Name
            End Get
        End Property
    End Class

    Public Class SymbolTableRecord
        Inherits DBObject
        Public Property Name As String
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord
    End Class

    ''' <summary>
    ''' A block definition (or model/paper space): its entities in order.
    ''' </summary>
    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable
        Public Const ModelSpace As String = "*Model_Space"
        Public Const PaperSpace As String = "*Paper_Space"
        Private ReadOnly m_Ids As New List(Of ObjectId)

        Public Function AppendEntity(ent As Entity) As ObjectId
            Dim id = Database.Register(ent, ObjectId)
            m_Ids.Add(id)
            Return id
        End Function

        Friend Sub Remove(id As ObjectId)
            m_Ids.Remove(id)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Ids.ToList().GetEnumerator()
        End Function
    End Class

    Public Class SymbolTable
        Inherits DBObject
        Implements IEnumerable
        Private ReadOnly m_Records As New Dictionary(Of String, ObjectId)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Throws when no record has this name, as AutoCAD does.
        ''' </summary>
        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                If Not m_Records.ContainsKey(name) Then Throw New ArgumentException("eKeyNotFound: " & name)
                Return m_Records(name)
            End Get
        End Property

        Public Function Has(name As String) As Boolean
            Return m_Records.ContainsKey(name)
        End Function

        Public Function Add(record As SymbolTableRecord) As ObjectId
            If Has(record.Name) Then Throw New ArgumentException("eDuplicateRecordName: " & record.Name)
            Dim id = Database.Register(record, ObjectId)
            m_Records.Add(record.Name, id)
            Return id
        End Function

        Friend Sub Remove(record As SymbolTableRecord)
            m_Records.Remove(record.Name)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Records.Values.ToList().GetEnumerator()
        End Function
    End Class

    Public Class BlockTable
        Inherits SymbolTable
    End Class

    Public Class LayerTable
        Inherits SymbolTable
    End Class

    Public Class ObjectIdCollection
        Inherits ObjectModel.Collection(Of ObjectId)
    End Class

    Public Class IdMapping
    End Class

    Public Class Database
        Implements IDisposable
        Private ReadOnly m_Objects As New Dictionary(Of Long, DBObject)
        Private m_NextHandle As Long = 1
        Public ReadOnly Property BlockTableId As ObjectId
        Public ReadOnly Property LayerTableId As ObjectId
        Public ReadOnly Property TransactionManager As TransactionManager

        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            TransactionManager = New TransactionManager(Me)
            BlockTableId = Register(New BlockTable(), Nothing)
            LayerTableId = Register(New LayerTable(), Nothing)
            If buildDefaultDrawing Then
                Dim bt As BlockTable = BlockTableId.GetObject(OpenMode.ForWrite)
                bt.Add(New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace})
                bt.Add(New BlockTableRecord With {.Name = BlockTableRecord.PaperSpace})
                CType(LayerTableId.GetObject(OpenMode.ForWrite), LayerTable).Add(New LayerTableRecord With {.Name = "0"})
            End If
        End Sub

        Friend Function Register(obj As DBObject, owner As ObjectId) As ObjectId
            Dim id As New ObjectId(Me, m_NextHandle)
            m_NextHandle += 1
            m_Objects.Add(id.Handle, obj)
            obj.ObjectId = id
            obj.OwnerId = owner
            Return id
        End Function

        Friend Function Lookup(id As ObjectId) As DBObject
            If id.Db IsNot Me OrElse Not m_Objects.ContainsKey(id.Handle) Then Throw New InvalidOperationException("eInvalidObjectId")
            Return m_Objects(id.Handle)
        End Function

        ''' <summary>
        ''' Takes an object out of the drawing again (a transaction that is not committed).
        ''' </summary>
        Friend Sub Unregister(obj As DBObject)
            If Not obj.OwnerId.IsNull Then
                Dim owner = Lookup(obj.OwnerId)
                If TypeOf owner Is BlockTableRecord Then CType(owner, BlockTableRecord).Remove(obj.ObjectId)
                If TypeOf owner Is SymbolTable Then CType(owner, SymbolTable).Remove(CType(obj, SymbolTableRecord))
                If TypeOf owner Is BlockReference Then CType(owner, BlockReference).AttributeCollection.Remove(obj.ObjectId)
            End If
            m_Objects.Remove(obj.ObjectId.Handle)
        End Sub

        ''' <summary>
        ''' Reads the block definitions (with their attribute definitions) and layers of a drawing file.
        ''' </summary>
        Public Sub ReadDwgFile(fileName As String, fileSharing As IO.FileShare, allowCPConversion As Boolean, password As String)
            Dim x As XDocument
            Using fs As New IO.FileStream(fileName, IO.FileMode.Open, IO.FileAccess.Read, fileSharing)
                x = XDocument.Load(fs)
            End Using
            Dim bt As BlockTable = BlockTableId.GetObject(OpenMode.ForWrite)
            Dim lt As LayerTable = LayerTableId.GetObject(OpenMode.ForWrite)
            For Each l In x.Root.Elements("Layer")
                If Not lt.Has(l.@Name) Then lt.Add(New LayerTableRecord With {.Name = l.@Name})
            Next
            For Each b In x.Root.Elements("Block")
                Dim btr As BlockTableRecord
                If bt.Has(b.@Name) Then
                    btr = bt(b.@Name).GetObject(OpenMode.ForWrite)
                Else
                    btr = New BlockTableRecord With {.Name = b.@Name}
                    bt.Add(btr)
                End If
                For Each a In b.Elements("AttributeDefinition")
                    btr.AppendEntity(New AttributeDefinition With {.Tag = a.@Tag, .TextString = a.@TextString, .Layer = a.@Layer,
                                     .Position = New Point3d(Double.Parse(a.@X, Globalization.CultureInfo.InvariantCulture), Double.Parse(a.@Y, Globalization.CultureInfo.InvariantCulture), 0)})
                Next
            Next
        End Sub

        ''' <summary>
        ''' Writes the layers and the block definitions with their attribute definitions.
        ''' </summary>
        Public Sub SaveAs(fileName As String, version As DwgVersion)
            Dim root As New XElement("Drawing")
            For Each id As ObjectId In CType(LayerTableId.GetObject(OpenMode.ForRead), LayerTable)
                root.Add(New XElement("Layer", New XAttribute("Name", CType(id.GetObject(OpenMode.ForRead), LayerTableRecord).Name)))
            Next
            For Each id As ObjectId In CType(BlockTableId.GetObject(OpenMode.ForRead), BlockTable)
                Dim btr As BlockTableRecord = id.GetObject(OpenMode.ForRead)
                Dim b As New XElement("Block", New XAttribute("Name", btr.Name))
                For Each eid As ObjectId In btr
                    Dim ad = TryCast(eid.GetObject(OpenMode.ForRead), AttributeDefinition)
                    If ad IsNot Nothing Then b.Add(New XElement("AttributeDefinition", New XAttribute("Tag", ad.Tag), New XAttribute("TextString", ad.TextString),
                        New XAttribute("Layer", ad.Layer), New XAttribute("X", ad.Position.X.ToString(Globalization.CultureInfo.InvariantCulture)),
                        New XAttribute("Y", ad.Position.Y.ToString(Globalization.CultureInfo.InvariantCulture))))
                Next
                root.Add(b)
            Next
            Call New XDocument(root).Save(fileName)
        End Sub

        ''' <summary>
        ''' Copies block definitions of another database into this block table; a name already defined here is kept.
        ''' </summary>
        Public Sub WblockCloneObjects(identifiers As ObjectIdCollection, id As ObjectId, mapping As IdMapping, cloning As DuplicateRecordCloning, deferTranslation As Boolean)
            Dim bt As BlockTable = id.GetObject(OpenMode.ForWrite)
            For Each srcId In identifiers
                Dim src As BlockTableRecord = srcId.GetObject(OpenMode.ForRead)
                If bt.Has(src.Name) Then Continue For
                Dim btr As New BlockTableRecord With {.Name = src.Name}
                bt.Add(btr)
                For Each eid As ObjectId In src
                    Dim ad = TryCast(eid.GetObject(OpenMode.ForRead), AttributeDefinition)
                    If ad IsNot Nothing Then btr.AppendEntity(New AttributeDefinition With {.Tag = ad.Tag, .TextString = ad.TextString, .Layer = ad.Layer, .Position = ad.Position})
                Next
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class TransactionManager
        Private ReadOnly m_Db As Database
        Friend Sub New(db As Database)
            m_Db = db
        End Sub

        Public Function StartTransaction() As Transaction
            Return New Transaction(m_Db)
        End Function
    End Class

    ''' <summary>
    ''' Objects handed to AddNewlyCreatedDBObject leave the drawing again unless Commit is called before Dispose.
    ''' </summary>
    Public Class Transaction
        Implements IDisposable
        Private ReadOnly m_Db As Database
        Private ReadOnly m_Created As New List(Of DBObject)
        Private m_Done As Boolean

        Friend Sub New(db As Database)
            m_Db = db
        End Sub

        Public Function GetObject(id As ObjectId, mode As OpenMode, Optional openErased As Boolean = False, Optional forceOpenOnLockedLayer As Boolean = False) As DBObject
            Return id.GetObject(mode, openErased, forceOpenOnLockedLayer)
        End Function

        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            If add Then m_Created.Add(obj)
        End Sub

        Public Sub Commit()
            m_Done = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If m_Done Then Exit Sub
            m_Done = True
            For i As Integer = m_Created.Count - 1 To 0 Step -1
                m_Db.Unregister(m_Created(i))
            Next
        End Sub
    End Class

End Namespace
