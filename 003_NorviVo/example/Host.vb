Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

''' <summary>
''' Makes a drawing with the ÖNORM A 6241 prototype drawing beside it, opens it and runs the command NorviVo as
''' AutoCAD would; then lists what the command drew. Argument: the folder (default: a new temp folder).
''' </summary>
Public Module Host

    Public ReadOnly PrototypeBlocks As New Dictionary(Of String, String()) From {
        {"AR_RA_RAUMBLOCK", {"RAUMNR", "RAUMNAME", "FLAECHE"}},
        {"AR_OT_TEXT-OBEN", {"TUERNR", "BREITE"}},
        {"AR_OF_TEXT-LINKS", {"FENSTERNR", "BREITE"}}}

    Public Function Main(args As String()) As Integer
        Dim folder = If(args.Length > 0, args(0), IO.Path.Combine(IO.Path.GetTempPath(), "NorviVo_" & Guid.NewGuid().ToString("N")))
        For Each line In ListModelSpace(Run(folder))
            Console.WriteLine(line)
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Loads the plug-in (as NETLOAD does), opens a new drawing in the folder and enters the command NorviVo.
    ''' </summary>
    Public Function Run(folder As String) As Document
        Reflection.Assembly.LoadFrom(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "NorviVo.dll"))
        Dim doc = OpenDrawing(folder)
        doc.SendStringToExecute("NorviVo ", True, False, True)
        Return doc
    End Function

    ''' <summary>
    ''' Writes the prototype drawing (the three blocks with their attributes) and an empty plan into the folder,
    ''' and opens the plan as the active document.
    ''' </summary>
    Public Function OpenDrawing(folder As String) As Document
        IO.Directory.CreateDirectory(folder)
        Using proto As New Database(True, True)
            Using ta = proto.TransactionManager.StartTransaction()
                Dim bt As BlockTable = ta.GetObject(proto.BlockTableId, OpenMode.ForWrite)
                For Each b In PrototypeBlocks
                    Dim btr As New BlockTableRecord With {.Name = b.Key}
                    bt.Add(btr)
                    For i As Integer = 0 To b.Value.Length - 1
                        btr.AppendEntity(New AttributeDefinition With {.Tag = b.Value(i), .TextString = "-", .Position = New Point3d(0, -i * 0.3, 0)})
                    Next
                Next
                ta.Commit()
            End Using
            proto.SaveAs(IO.Path.Combine(folder, "OENORM_A6241-1_Prototyp_AR_2015-07-01.dwg"), DwgVersion.Current)
        End Using
        Dim plan = IO.Path.Combine(folder, "Plan.dwg")
        Using db As New Database(True, True)
            db.SaveAs(plan, DwgVersion.Current)
        End Using
        Return Core.Application.DocumentManager.Open(plan)
    End Function

    ''' <summary>
    ''' One line per model space entity: outlines with layer and points, blocks with layer, position and attributes.
    ''' </summary>
    Public Function ListModelSpace(doc As Document) As List(Of String)
        Dim lines As New List(Of String)
        Using ta = doc.TransactionManager.StartTransaction()
            Dim bt As BlockTable = ta.GetObject(doc.Database.BlockTableId, OpenMode.ForRead)
            For Each id As ObjectId In CType(ta.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForRead), BlockTableRecord)
                Dim ent = ta.GetObject(id, OpenMode.ForRead)
                If TypeOf ent Is Polyline Then
                    Dim pl As Polyline = ent
                    Dim pts = Enumerable.Range(0, pl.NumberOfVertices).Select(Function(i) String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1}", pl.GetPoint2dAt(i).X, pl.GetPoint2dAt(i).Y))
                    lines.Add($"Polyline {pl.Layer} closed={pl.Closed} ({String.Join(", ", pts)})")
                ElseIf TypeOf ent Is BlockReference Then
                    Dim br As BlockReference = ent
                    Dim atts As New List(Of String)
                    For Each aid As ObjectId In br.AttributeCollection
                        Dim ar As AttributeReference = ta.GetObject(aid, OpenMode.ForRead)
                        atts.Add(ar.Tag & "=" & ar.TextString)
                    Next
                    lines.Add(String.Format(Globalization.CultureInfo.InvariantCulture, "Block {0} {1} at {2} {3} [{4}]", br.Name, br.Layer, br.Position.X, br.Position.Y, String.Join("; ", atts)))
                End If
            Next
            ta.Commit()
        End Using
        Return lines
    End Function

End Module
