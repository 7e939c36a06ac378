' Rebuilds the model's extinguisher instances from the database inside one transaction. First it
' deletes every family instance whose name matches "Feuerl*". Then it takes the first symbol of
' the family named Feuerloescher_002 and places one instance for each query row that has an X
' value. Each new instance receives the item's description, serial, name, position uid and id in
' ELDATIA_* parameters, and the newest inspection row fills the two check dates. The stored POSUID
' and ID are what BriraLorExport later reads to choose between updating and inserting a row.
Imports DataCollector.Core
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.Attributes

<Transaction(TransactionMode.Manual)>
<Regeneration(RegenerationOption.Manual)>
Public Class BriraLorImport
    Implements IExternalCommand
    Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
        Dim tr As Transaction = Nothing
        ' Unlike the export, this helper is created anew on each call.
        Dim dbhelper As New ISHDB("Data Source=db.example\sql2016;Initial Catalog=ISHFM_FENTEBEX;User Id=sa;Password=<password>;")
        Dim doc As Document = commandData.Application.ActiveUIDocument.Document
        ' A new model not yet saved has no path, and so no folder.
        Dim dinfo As IO.DirectoryInfo = If(doc.PathName = "", Nothing, New IO.DirectoryInfo(IO.Path.GetDirectoryName(doc.PathName)))
        ' Every delete and creation below happens between this start and the FinishTransaction
        ' call at the end.
        RevitFunctions.StartTransaction(doc, tr, "ReadFromELDATIA")
        Dim elcollect As FilteredElementCollector = New FilteredElementCollector(doc)
        ' The list is filled before any delete, so the loop walks a fixed snapshot.
        Dim allElements As List(Of Element) = elcollect.WhereElementIsNotElementType.ToElements
        For Each element As Element In allElements
            If TypeOf element Is FamilyInstance Then
                If element.Name Like "Feuerl*" Then
                    ' Removing the old instances first keeps a repeated import from placing
                    ' duplicates.
                    doc.Delete(element.Id)
                End If
            End If
        Next

        Dim FeuerloeschEl As FamilySymbol = Nothing

        Dim collector = New FilteredElementCollector(doc)
        Dim families = From e As Family In collector.OfClass(GetType(Family)) Where Not e.FamilyCategory Is Nothing
        ' The OfClass call in the query above narrows the collector itself, so only families are
        ' enumerated here.
        For Each fam As Family In collector.ToElements
            ' Lowering both sides makes the name match ignore case. If no family matches, or it
            ' has no symbols, FeuerloeschEl stays Nothing.
            If fam.Name.ToLower = "Feuerloescher_002".ToLower Then
                If fam.GetFamilySymbolIds.Count > 0 Then
                    FeuerloeschEl = doc.GetElement(fam.GetFamilySymbolIds.ElementAt(0))
                    Exit For
                End If
            End If
        Next
        ' New instances are placed on the active view's level; a view without one (a 3D view, a
        ' sheet) takes the model's first level.
        Dim viewLevel As Level = doc.GetElement(doc.ActiveView.LevelId)
        If viewLevel Is Nothing Then viewLevel = New FilteredElementCollector(doc).OfClass(GetType(Level)).FirstOrDefault()

        ' Selects items whose type name ends in feuerlöscher and whose DWF_NAME contains 900950.
        ' The left joins keep items that have no position, and these arrive with a null X.
        Dim simpleselect = "select * from TORTERIO_DOX.PIDX p
								 left join torterio_dox.OT_WI_COMMON wi on p.uid = wi.uid
								 left join TORTERIO_DOX.PIDX_POSITION pos on p.uid=pos.pidx_uid
								 where p.TYPE_UID in
								 (
									 select t.TYPE_UID from torterio_dox.types t
									 where name like '%feuerlöscher'
									 AND DWF_NAME like '%900950%'
								 )"

        Dim rkvel As DataTable = dbhelper.RunQuery(simpleselect)

        If rkvel Is Nothing = False AndAlso rkvel.Rows.Count > 0 Then
            For Each rkvrow As DataRow In rkvel.Rows
                ' Rows without a position have a null X and are skipped, so no instance is placed
                ' for them.
                If IsDBNull(rkvrow("x")) = False Then
                    ' Multiplying by 3.33 undoes the export's division; for example, a stored X of
                    ' 10 becomes 33.3. Height comes from Z_REL, matching what the export writes.
                    Dim elIns As FamilyInstance = doc.Create.NewFamilyInstance(New XYZ((rkvrow("x") * 3.33), rkvrow("Y") * 3.33, rkvrow("Z_REL") * 3.33), FeuerloeschEl, viewLevel, StructuralType.NonStructural)
                    ' ToString turns a DBNull field into "".
                    SetParamVal(elIns, "ELDATIA_DESCRIPTION", rkvrow("DESCRIPTION").ToString)
                    SetParamVal(elIns, "ELDATIA_SERIAL", rkvrow("SERIALNR").ToString)
                    SetParamVal(elIns, "ELDATIA_NAME", rkvrow("NAME").ToString)
                    ' Storing POS_UID is what makes the next export update this row instead of
                    ' inserting a new one.
                    SetParamVal(elIns, "ELDATIA_POSUID", rkvrow("POS_UID").ToString)
                    SetParamVal(elIns, "ELDATIA_ID", rkvrow("HID").ToString)
                    ' Single quotes in the uid are doubled before it is placed in the text. Only
                    ' states of 10 and above are read, with the latest INS_DATEMT first.
                    Dim sql As String = "select ins.INS_STATE, ins.NAME,ins.DESCRIPTION,ins.COMMENT,ins.ITYPE_INTERVALLNAME,ins.INS_DATEMT,ins.INS_DATELAST ,ins.INS_DATEPROCESSED
																				from torterio_dox.MT_INSLIST_ALLSTATES ins
																				where ins.pidx_uid = '" & rkvrow("pidx_uid").ToString.Replace("'", "''") & "' and ins.INS_STATE >= 10
																				order by ins.INS_DATEMT desc"

                    Dim inspectiondata As DataTable = dbhelper.RunQuery(sql)
                    If inspectiondata Is Nothing = False AndAlso inspectiondata.Rows.Count > 0 Then
                        ' Row 0 is the inspection with the latest INS_DATEMT, because of the
                        ' descending order.
                        SetParamVal(elIns, "Letzte_Pruefung", DateStr2Lesbar(inspectiondata.Rows(0)("INS_DATELAST").ToString))
                        SetParamVal(elIns, "Naechste_Pruefung", DateStr2Lesbar(inspectiondata.Rows(0)("INS_DATEMT").ToString))
                    End If
                End If
            Next
        End If

        ' Commits the deletes and every new instance together.
        RevitFunctions.FinishTransaction(tr, True)
        Return Result.Succeeded

    End Function
    ''' <summary>
    ''' Expects at least eight characters, split 4-2-2 with dots: "12345678" becomes "1234.56.78";
    ''' shorter input, such as the empty text of a date not set, is returned as it is.
    ''' </summary>
    Private Function DateStr2Lesbar(ByVal datestr As String) As String
        If datestr.Length < 8 Then Return datestr
        Return datestr.Substring(0, 4) & "." & datestr.Substring(4, 2) & "." & datestr.Substring(6, 2)
    End Function
    Private Function GetParamVal(ByVal telement As FamilyInstance, ByVal ParamName As String) As String
        Dim allparam As List(Of Parameter) = telement.GetParameters(ParamName)
        If allparam.Count > 0 Then
            Return allparam.Item(0).AsString
        End If
        Return ""
    End Function

    ''' <summary>
    ''' The family must define the parameter, because allparam(0) throws on an empty list. Set's
    ''' Boolean result comes back as text, and the callers ignore it.
    ''' </summary>
    Private Function SetParamVal(ByVal telement As FamilyInstance, ByVal ParamName As String, ByVal ParamVal As String) As String
        Dim allparam As List(Of Parameter) = telement.GetParameters(ParamName)
        Return allparam(0).Set(ParamVal)
    End Function


End Class
