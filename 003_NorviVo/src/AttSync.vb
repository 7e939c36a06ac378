' Imports room, door and window records for one level from a SQL Server table into the active
' AutoCAD drawing as closed outlines and attributed blocks. The NorviVo command locks the document
' and copies three block definitions from a template drawing in the drawing's folder. It then runs
' Do_RKV_Import inside one transaction and commits it at the end. For each row, Do_RKV_Import
' inserts a block, fills its attributes through InsertBlockInfo using a name mapping loaded once
' by GetAttUebersetzungDic, and draws the row's geometry as a polyline. Layers come from
' GetLayerByName, which creates any layer the drawing lacks.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.XMLStructure
Imports Microsoft.SqlServer.Types
Imports System.IO

''' <summary>
''' All members are Shared, and the constants pair each trade code handled in Do_RKV_Import with a
''' block name and two layers.
''' </summary>
Public Class AttSync
    ''' <summary>
    ''' InsertBlockDef resolves this file name against the folder of the active drawing, not the
    ''' working directory.
    ''' </summary>
    Private Const OeNormDwg As String = "OENORM_A6241-1_Prototyp_AR_2015-07-01.dwg"

    ''' <summary>
    ''' Each block name has a layer for its reference; the outline layers follow further down.
    ''' </summary>
    Private Const RoomBlockName As String = "AR_RA_RAUMBLOCK"
    Private Const RoomBlockLayer As String = "ARRAEINF-B-------4--"

    Private Const DoorBlockName As String = "AR_OT_TEXT-OBEN"
    Private Const DoorBlockLayer As String = "AROTEINF-B-------4--"

    Private Const WindowBlockName As String = "AR_OF_TEXT-LINKS"
    Private Const WindowBlockLayer As String = "AROFEINF-B-------4--"

    ''' <summary>
    ''' Layers for the closed outline polylines, used for trade codes 49, 47 and 46 respectively.
    ''' </summary>
    Private Const RoomLayer As String = "ARRARAID-G-------0--"
    Private Const DoorLayer As String = "AROTOEFF-G-------0--"
    Private Const WindowLayer As String = "AROFOEFF-G-------0--"

    <CommandMethod("NorviVo")> _
    Public Shared Sub NorviVo()
        Dim doc As Document
        Dim ta As Transaction = Nothing
        Dim docLock As DocumentLock = Nothing
        Try
            doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            ' The lock is held across both the definition cloning and the transaction, since both
            ' write to the document's database.
            docLock = doc.LockDocument()
            ' The definitions must exist before BlockRefInsert can reference them by name. Each
            ' call reads the template drawing again and clones outside the transaction.
            InsertBlockDef(doc, RoomBlockName)
            InsertBlockDef(doc, DoorBlockName)
            InsertBlockDef(doc, WindowBlockName)
            ta = doc.TransactionManager.StartTransaction()
            Do_RKV_Import(doc, ta)
            ta.Commit()
            ta.Dispose()
            ' Clearing the variable keeps the Catch block from disposing the transaction a second
            ' time if disposing the lock throws.
            ta = Nothing
            docLock.Dispose()
        Catch ex As System.Exception
            If ta IsNot Nothing Then
                ta.Dispose()
            End If
            docLock.Dispose()
            MsgBox("Es ist folgender Fehler aufgetreten:" & vbNewLine & ex.ToString)
        End Try
        MsgBox("Fertig!")
    End Sub

    Public Shared Sub Do_RKV_Import(doc As Document, ta As Transaction)
        Dim levelSelect As New LevelSelect
        levelSelect.LoadLevels()
        ' Nothing is imported unless the dialog returns OK. In that case the caller still commits
        ' an empty transaction.
        If levelSelect.ShowDialog() = DialogResult.OK Then
            Dim level As String = CStr(levelSelect.cmbLevel.SelectedValue)
            ' Only the level filter is applied, so rows from every drawing name and trade code on
            ' that level are imported.
            Dim dt As DataTable = GetData(level:=level)
            Dim bt As BlockTable = ta.GetObject(doc.Database.BlockTableId, OpenMode.ForRead)
            ' Model space is opened for write because both the block references and the outlines
            ' are appended to it.
            Dim btr_mdlspc As BlockTableRecord = ta.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite)

            ' Loaded once and reused for every row instead of querying the mapping table per
            ' block.
            Dim attuebersetzungDc As Dictionary(Of Integer, Dictionary(Of String, String)) = GetAttUebersetzungDic()

            If dt IsNot Nothing Then
                For Each row As DataRow In dt.Rows
                    Dim ebene As String = row.Item("EBENE").ToString.Replace(",", ".")
                    ' GEOM supplies the outline vertices and GEOMANN supplies the annotation point
                    ' where the block is placed.
                    Dim gemetrie As SqlGeometry = row.Item("GEOM")
                    Dim anzahlPunkte As Integer = gemetrie.STNumPoints()
                    Dim gemetrieann As SqlGeometry = row.Item("GEOMANN")
                    ' SqlGeometry point indices start at 1, so this is the first point of the
                    ' annotation geometry.
                    Dim punktann As SqlGeometry = gemetrieann.STPointN(1)
                    Dim objLayer As LayerTableRecord
                    Dim objBlockLayer As LayerTableRecord
                    Dim objId As ObjectId = New ObjectId
                    Dim obj As BlockReference = Nothing

                    ' The trade code selects the block name, the block layer and the outline
                    ' layer. Blocks are placed at the annotation point's X and Y with Z 0, unit
                    ' scale and no rotation.
                    Select Case CInt(row.Item("GEWERK"))
                        Case 46 'Fenster
                            objLayer = GetLayerByName(doc, ta, WindowLayer)
                            objBlockLayer = GetLayerByName(doc, ta, WindowBlockLayer)
                            objId = TORTERIOAcTools.BlockRefInsert(ta, doc, btr_mdlspc, WindowBlockName, New Point3d(punktann.STX, punktann.STY, 0), objBlockLayer.ObjectId, New Scale3d(1, 1, 1), 0.0, True, TORTERIOMessaging.MsgTypes.All)
                        Case 47 'Tür
                            objLayer = GetLayerByName(doc, ta, DoorLayer)
                            objBlockLayer = GetLayerByName(doc, ta, DoorBlockLayer)
                            objId = TORTERIOAcTools.BlockRefInsert(ta, doc, btr_mdlspc, DoorBlockName, New Point3d(punktann.STX, punktann.STY, 0), objBlockLayer.ObjectId, New Scale3d(1, 1, 1), 0.0, True, TORTERIOMessaging.MsgTypes.All)
                        Case 49 'Raum
                            objLayer = GetLayerByName(doc, ta, RoomLayer)
                            objBlockLayer = GetLayerByName(doc, ta, RoomBlockLayer)
                            objId = TORTERIOAcTools.BlockRefInsert(ta, doc, btr_mdlspc, RoomBlockName, New Point3d(punktann.STX, punktann.STY, 0), objBlockLayer.ObjectId, New Scale3d(1, 1, 1), 0.0, True, TORTERIOMessaging.MsgTypes.All)
                        ' For any other code no block is inserted, and the outline still gets
                        ' drawn on layer "0".
                        Case Else
                            objLayer = GetLayerByName(doc, ta, Nothing)
                            objBlockLayer = GetLayerByName(doc, ta, Nothing)
                    End Select

                    ' A default ObjectId is the null id, so rows for which BlockRefInsert returned
                    ' nothing skip attribute filling.
                    If objId <> New ObjectId Then
                        obj = ta.GetObject(objId, OpenMode.ForWrite)
                        If obj IsNot Nothing Then
                            obj.Layer = objBlockLayer.Name
                            InsertBlockInfo(obj, CStr(row.Item("ATTRIBUTES")), ta, CInt(row.Item("GEWERK")), attuebersetzungDc)
                        End If
                    End If

                    Using outlinePointsPoly As Autodesk.AutoCAD.DatabaseServices.Polyline = New Autodesk.AutoCAD.DatabaseServices.Polyline()
                        ' Each point is inserted at index 0, which reverses the order. Points P1,
                        ' P2, P3 become vertices P3, P2, P1.
                        For a As Integer = 1 To anzahlPunkte
                            Dim punkt As SqlGeometry = gemetrie.STPointN(a)
                            ' Zero bulge and zero widths give straight, thin segments.
                            outlinePointsPoly.AddVertexAt(0, New Autodesk.AutoCAD.Geometry.Point2d(punkt.STX, punkt.STY), 0.0, 0.0, 0.0)
                        Next
                        ' Closing joins the last vertex back to the first, so the outline forms a
                        ' ring.
                        outlinePointsPoly.Closed = True
                        outlinePointsPoly.Layer = objLayer.Name
                        btr_mdlspc.AppendEntity(outlinePointsPoly)
                        ta.AddNewlyCreatedDBObject(outlinePointsPoly, True)
                    End Using
                Next
            Else
                MsgBox("Es wurden keine Daten gefunden!")
            End If
        End If
    End Sub

    ''' <summary>
    ''' "where 1 = 1" lets every optional filter start with " and". For example, level "EG" alone
    ''' adds one line, and EBENE = 'EG'. Nothing and -1 are the defaults that leave a filter out.
    ''' </summary>
    Public Shared Function GetData(Optional dwgName As String = Nothing, Optional level As String = Nothing, Optional gewerk As Integer = -1) As DataTable
        Dim ds As TORTERIODataSource = New XMLStructure.TORTERIOSqlServerDS(My.Settings.DBServer, My.Settings.DBName, My.Settings.DBUser, My.Settings.DBPassword)
        Dim sqlstr = "select * from [RKV].[T_ITEMS_GEOM]" & vbNewLine
        sqlstr += "where 1 = 1" & vbNewLine

        If dwgName IsNot Nothing Then
            ' Doubling single quotes keeps a quote in the name from ending the SQL literal.
            sqlstr = sqlstr & " and DWG_NAME = '" & dwgName.Replace("'", "''") & "'" & vbNewLine
        End If

        If level IsNot Nothing Then
            sqlstr = sqlstr & " and EBENE = '" & level.Replace("'", "''") & "'" & vbNewLine
        End If

        If gewerk <> -1 Then
            sqlstr = sqlstr & " and GEWERK = '" & gewerk & "'" & vbNewLine
        End If

        Return ds.RunQuery(sqlstr)
    End Function

    ''' <summary>
    ''' Returns the mapping rows, optionally for one trade code, that GetAttUebersetzungDic turns
    ''' into a dictionary.
    ''' </summary>
    Public Shared Function GetAttUebersetzung(Optional gewerk As Integer = -1) As DataTable
        Dim ds As TORTERIODataSource = New XMLStructure.TORTERIOSqlServerDS(My.Settings.DBServer, My.Settings.DBName, My.Settings.DBUser, My.Settings.DBPassword)
        Dim sqlstr = "select * from [RKV].[T_RevitToAcadAttributes]" & vbNewLine
        sqlstr += "where 1 = 1" & vbNewLine

        If gewerk <> -1 Then
            sqlstr = sqlstr & " and GEWERK = " & gewerk & vbNewLine
        End If

        Return ds.RunQuery(sqlstr)
    End Function

    ''' <summary>
    ''' Returns the layer record for the name, opened for read. If the lookup throws, the Catch
    ''' block adds a new layer with default properties and returns that record instead.
    ''' </summary>
    Public Shared Function GetLayerByName(doc As Document, ta As Transaction, layerName As String) As LayerTableRecord
        Dim objLayerTable As LayerTable
        Dim objLayer As New LayerTableRecord
        Dim layerId As ObjectId
        ' Nothing falls back to layer "0", which the Case Else branch of Do_RKV_Import relies on.
        If layerName Is Nothing OrElse layerName Is String.Empty Then
            layerName = "0"
        End If

        Try
            objLayerTable = ta.GetObject(doc.Database.LayerTableId, OpenMode.ForRead, True, True)
            ' The LayerTable indexer throws when the name is absent, and that exception is what
            ' routes control into the Catch block.
            layerId = objLayerTable(layerName)
            ' An erased layer still resolves by name, so it is unerased with Erase(False) before
            ' being opened.
            If layerId.IsErased Then
                objLayerTable.UpgradeOpen()
                objLayerTable(layerName).GetObject(OpenMode.ForWrite, True, True).Erase(False)
            End If
            objLayer = ta.GetObject(layerId, OpenMode.ForRead)

        Catch ex As System.Exception
            ' The table is reopened for write through the id itself, and the new record is
            ' registered with the caller's transaction so it commits or aborts with the rest of
            ' the import.
            objLayerTable = doc.Database.LayerTableId.GetObject(OpenMode.ForWrite, True, True)
            objLayer.Name = layerName
            objLayerTable.Add(objLayer)
            ta.AddNewlyCreatedDBObject(objLayer, True)

            objLayerTable = ta.GetObject(doc.Database.LayerTableId, OpenMode.ForRead, False)
            layerId = objLayerTable(layerName)
        End Try

        Return objLayer
    End Function

    ''' <summary>
    ''' Returns True only when the template contains the block and the clone ran. A missing template
    ''' or another error shows a message and returns False.
    ''' </summary>
    Public Shared Function InsertBlockDef(doc As Document, blockName As String) As Boolean
        InsertBlockDef = False
        Try
            ' The arguments create an empty database without a default drawing and without a
            ' document, used only to read the template.
            Using templateDb As Database = New Database(False, True)
                Dim OeNormName = Path.Combine(Path.GetDirectoryName(doc.Name), OeNormDwg)
                Dim objECol As ObjectIdCollection = New ObjectIdCollection()

                ' FileShare.ReadWrite lets the template be read while another process has it open.
                templateDb.ReadDwgFile(OeNormName, FileShare.ReadWrite, True, "")
                Using ta As Transaction = templateDb.TransactionManager.StartTransaction()
                    Dim bt As BlockTable = ta.GetObject(templateDb.BlockTableId, OpenMode.ForRead)
                    If bt.Has(blockName) Then
                        objECol.Add(bt(blockName))
                    End If
                    ta.Commit()
                    ta.Dispose()
                End Using
                ' Cloning is skipped when the template lacks the block, which leaves the result
                ' False.
                If objECol.Count <> 0 Then
                    Dim destDb As Database = doc.Database
                    Dim acIdMap As IdMapping = New IdMapping()

                    ' With DuplicateRecordCloning.Ignore, a definition already present in the
                    ' drawing is kept as it is and not replaced by the template's.
                    destDb.WblockCloneObjects(objECol, destDb.BlockTableId, acIdMap, DuplicateRecordCloning.Ignore, False)
                    InsertBlockDef = True
                End If
            End Using
        Catch ex As System.Exception
            MsgBox("Fehler beim Einfügen einer Blockdefinition!" & vbNewLine & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Places the block in paper space, not model space. The result is Nothing when the block is
    ''' undefined or the insert throws. A given outline is appended to the same paper space.
    ''' </summary>
    Public Shared Function InsertBlock(doc As Document, ByRef ta As Transaction, blockName As String, position As Point3d, Optional outlining As Polyline = Nothing, Optional Scale As Scale3d = Nothing, Optional layer As ObjectId = Nothing) As BlockReference
        InsertBlock = Nothing
        Try
            Dim bt As BlockTable = ta.GetObject(doc.Database.BlockTableId, OpenMode.ForRead)
            If bt.Has(blockName) Then
                Dim btr_ps As BlockTableRecord = ta.GetObject(bt(BlockTableRecord.PaperSpace), OpenMode.ForWrite)
                Dim objId As ObjectId = TORTERIOAcTools.BlockRefInsert(ta, doc, btr_ps, blockName, position, layer, Scale, 0.0, True, TORTERIOMessaging.MsgTypes.All)
                InsertBlock = ta.GetObject(objId, OpenMode.ForWrite)
                If outlining IsNot Nothing Then
                    btr_ps.AppendEntity(outlining)
                    ta.AddNewlyCreatedDBObject(outlining, True)
                End If
            End If
        Catch ex As System.Exception
            MsgBox("Fehler beim Einfügen eines Blocks!" & vbNewLine & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Fills attributes only for trade codes present in the mapping. For example, with mapping 49 →
    ''' {"Flaeche" → "FL"}, an info entry "Flaeche:24,5" sets attribute FL to "24,5" and other names
    ''' are ignored.
    ''' </summary>
    Public Shared Sub InsertBlockInfo(blk As BlockReference, info As String, ta As Transaction, gewerk As Integer, attuebersetzung As Dictionary(Of Integer, Dictionary(Of String, String)))
        If blk IsNot Nothing AndAlso blk.AttributeCollection IsNot Nothing AndAlso info IsNot Nothing AndAlso blk.AttributeCollection.Count > 0 AndAlso attuebersetzung IsNot Nothing Then
            If attuebersetzung.ContainsKey(gewerk) Then
                ' In Visual Basic "\n" is the two characters backslash and n, not a line break, so
                ' entries are split on that literal sequence.
                Dim infos As String() = info.Split(New String() {"\n"}, StringSplitOptions.RemoveEmptyEntries)
                If infos IsNot Nothing Then
                    For Each info_single As String In infos
                        ' Entries without a colon have no name and value and are skipped.
                        If info_single.Contains(":") Then
                            ' The name ends at the first colon. Later parts are joined back
                            ' with their colons, so "Zeit:12:30" gives name "Zeit" and value
                            ' "12:30".
                            Dim sinfo_split As String() = info_single.Split(":"c)
                            Dim sinfo_name As String = sinfo_split(0)
                            Dim sinfo_value As String = sinfo_split(1)
                            If sinfo_split.Count > 2 Then
                                For i = 2 To sinfo_split.Count - 1
                                    sinfo_value = sinfo_value & ":" & sinfo_split(i)
                                Next
                            End If
                            ' Source names absent from this trade's mapping are dropped without
                            ' touching any attribute.
                            If attuebersetzung(gewerk).ContainsKey(sinfo_name) Then
                                For Each objId As ObjectId In blk.AttributeCollection
                                    Dim attref As AttributeReference = ta.GetObject(objId, OpenMode.ForWrite)
                                    If attref IsNot Nothing Then
                                        ' This is an equality test on DEST_NAME. DEST_NAME
                                        ' "RAUMNR" matches only the tag "RAUMNR". Only the first
                                        ' matching attribute gets the value.
                                        If attuebersetzung(gewerk)(sinfo_name) = attref.Tag Then
                                            ' A failed write is ignored, and the loop still stops
                                            ' at this attribute.
                                            Try
                                                attref.TextString = sinfo_value
                                            Catch ex As System.Exception
                                            End Try
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds trade code → (source name → attribute tag). A trade's key is added even when all its
    ''' rows lack names, and for a repeated source name the first row's tag is kept.
    ''' </summary>
    Public Shared Function GetAttUebersetzungDic() As Dictionary(Of Integer, Dictionary(Of String, String))
        GetAttUebersetzungDic = New Dictionary(Of Integer, Dictionary(Of String, String))

        Dim attuebersetzungTab As DataTable = GetAttUebersetzung()
        If attuebersetzungTab IsNot Nothing Then
            For Each r As DataRow In attuebersetzungTab.Rows
                Dim gewerk As Integer = CInt(r.Item("GEWERK"))
                If Not GetAttUebersetzungDic.ContainsKey(gewerk) Then
                    GetAttUebersetzungDic.Add(gewerk, New Dictionary(Of String, String))
                End If

                If Not IsDBNull(r.Item("SOURCE_NAME")) AndAlso r.Item("SOURCE_NAME").ToString <> "" _
                AndAlso Not IsDBNull(r.Item("DEST_NAME")) AndAlso r.Item("DEST_NAME").ToString <> "" Then
                    Dim sourceName As String = CStr(r.Item("SOURCE_NAME"))
                    Dim destName As String = CStr(r.Item("DEST_NAME"))
                    If Not GetAttUebersetzungDic.Item(gewerk).ContainsKey(sourceName) Then
                        GetAttUebersetzungDic.Item(gewerk).Add(sourceName, destName)
                    End If
                End If
            Next
        End If
    End Function

End Class
