Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Global.TORTERIO.TORTERIOAcadConn

    Public Class TORTERIOMessaging
        ''' <summary>
        ''' Which messages a tool writes to the command line.
        ''' </summary>
        <Flags>
        Public Enum MsgTypes
            None = 0
            Errors = 1
            Info = 2
            All = 3
        End Enum
    End Class

    Public Class TORTERIOAcTools

        ''' <summary>
        ''' Inserts a reference of a defined block into btr, on the given layer (if not null), with its
        ''' attributes from the definition when withAttributes is set. Returns a null ObjectId when the block is
        ''' not defined.
        ''' </summary>
        Public Shared Function BlockRefInsert(ta As Transaction, doc As Document, btr As BlockTableRecord, blockName As String, position As Point3d,
                                              layerId As ObjectId, scale As Scale3d, rotation As Double, withAttributes As Boolean,
                                              msg As TORTERIOMessaging.MsgTypes) As ObjectId
            Dim bt As BlockTable = ta.GetObject(doc.Database.BlockTableId, OpenMode.ForRead)
            If Not bt.Has(blockName) Then
                If (msg And TORTERIOMessaging.MsgTypes.Errors) <> 0 Then doc.Editor.WriteMessage(vbLf & "Block {0} ist nicht definiert.", blockName)
                Return New ObjectId
            End If
            Dim def As BlockTableRecord = ta.GetObject(bt(blockName), OpenMode.ForRead)
            Dim br As New BlockReference(position, def.ObjectId) With {.ScaleFactors = scale, .Rotation = rotation}
            If Not layerId.IsNull Then br.Layer = CType(ta.GetObject(layerId, OpenMode.ForRead), LayerTableRecord).Name
            Dim id As ObjectId = btr.AppendEntity(br)
            ta.AddNewlyCreatedDBObject(br, True)
            If withAttributes Then
                For Each defId As ObjectId In def
                    Dim ad = TryCast(ta.GetObject(defId, OpenMode.ForRead), AttributeDefinition)
                    If ad Is Nothing Then Continue For
                    Dim ar As New AttributeReference With {.Tag = ad.Tag, .TextString = ad.TextString, .Layer = br.Layer,
                        .Position = New Point3d(position.X + ad.Position.X * scale.X, position.Y + ad.Position.Y * scale.Y, position.Z)}
                    br.AttributeCollection.AppendAttribute(ar)
                    ta.AddNewlyCreatedDBObject(ar, True)
                Next
            End If
            If (msg And TORTERIOMessaging.MsgTypes.Info) <> 0 Then doc.Editor.WriteMessage(vbLf & "Block {0} eingefügt.", blockName)
            Return id
        End Function

    End Class

End Namespace
