' Writes the position of each family instance whose name matches "Feuerl*" to the database, then
' runs BriraLorImport so the model is rebuilt from the stored rows. Execute collects every
' non-type element in the active document and clears the rows tagged REVIT. It then passes each
' matching instance to Save2DB. Save2DB divides the point location by 3.33 and updates or inserts
' a position row, depending on the instance's ELDATIA_POSUID value. The import multiplies by the
' same factor, so an export followed by its import returns points to where they were.
Imports DataCollector.Core
Imports System.Data.SqlClient
Imports System.Data.Common
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.Attributes
<Transaction(TransactionMode.Manual)>
<Regeneration(RegenerationOption.Manual)>
Public Class BriraLorExport
    Implements IExternalCommand
    ''' <summary>
    ''' One helper per command object, shared by the deletes in Execute and by every Save2DB call.
    ''' </summary>
    Private dbhelper As New ISHDB("Data Source=db.example\sql2016;Initial Catalog=ISHFM_FENTEBEX;User Id=sa;Password=<password>;")
    Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
        Dim doc As Document = commandData.Application.ActiveUIDocument.Document
        ' A new model not yet saved has no path, and so no folder.
        Dim dinfo As IO.DirectoryInfo = If(doc.PathName = "", Nothing, New IO.DirectoryInfo(IO.Path.GetDirectoryName(doc.PathName)))
        Dim elcollect As FilteredElementCollector = New FilteredElementCollector(doc)
        Dim allElements As List(Of Element) = elcollect.WhereElementIsNotElementType.ToElements
        Dim rtext As String = ""
        ' With no elements, nothing is deleted or written, but the import below still runs.
        If allElements Is Nothing = False AndAlso allElements.Count > 0 Then
            ' Cleared once per export, not once per element.
            dbhelper.RunNonQuery("DELETE FROM ELDATIA.T_ITEMS_POINT where DWG_NAME='REVIT'")
            dbhelper.RunNonQuery("DELETE FROM ELDATIA.T_ITEMS_GEOM where DWG_NAME='REVIT'")
            For Each element As Element In allElements
                If TypeOf element Is FamilyInstance Then
                    ' This is the same name test the import uses to pick the instances it deletes,
                    ' so both sides act on the same set.
                    If element.Name Like "Feuerl*" Then
                        Dim familyInstance As FamilyInstance = CType(element, FamilyInstance)
                        rtext += familyInstance.Name + vbNewLine
                        Save2DB(element)

                    End If
                End If
            Next
        End If
        ' Runs whenever Execute reaches this line, so each export ends by replacing the matching
        ' instances with ones built from the database.
        Dim im As New BriraLorImport
        Return im.Execute(commandData, message, elements)
    End Function

    Private Function Save2DB(ByVal [el] As Element)

        ' Requires a point-based location, because the cast to LocationPoint fails for any other
        ' kind of location.
        Dim lp As XYZ = CType(el.Location, LocationPoint).Point
        Dim rkvid As String = GetParamVal(el, "ELDATIA_ID")
        Dim rkvposuid As String = GetParamVal(el, "ELDATIA_POSUID")

        Dim paramlist As New List(Of DbParameter)
        ' Dividing by 3.33 scales the coordinates on the way out; for example, an X of 33.3 is
        ' stored as 10.
        paramlist.Add(New SqlParameter("x", lp.X / 3.33))
        paramlist.Add(New SqlParameter("y", lp.Y / 3.33))
        ' Z is always written as 0, and the height goes to Z_REL, which is the column the import
        ' reads back for the height.
        paramlist.Add(New SqlParameter("z", 0))
        paramlist.Add(New SqlParameter("zrel", lp.Z / 3.33))
        ' The uid parameter is added in both branches, and the insert query simply leaves it
        ' unused.
        paramlist.Add(New SqlParameter("uid", rkvposuid))

        ' A filled ELDATIA_POSUID means a position row already exists and is updated in place.
        If rkvposuid <> String.Empty Then
            Dim updText = "update TORTERIO_dox.PIDX_POSITION set X=@x,Y=@y,Z=@z,Z_REL=@zrel
										where POS_UID = @uid"
            dbhelper.RunNonQuery(updText, paramlist)
        Else
            ' Without a position, a new row is added for the item whose HID equals ELDATIA_ID,
            ' copying drawing fields from one position of an item with the same HID parent; if
            ' none exists, nothing is inserted.
            paramlist.Add(New SqlParameter("hid", rkvid))
            ' TOP 1 has no ORDER BY, so the copied DWG and DWF fields come from whichever matching
            ' row the server returns first.
            Dim instext = "insert into TORTERIO_dox.PIDX_POSITION ([POS_UID],[PIDX_UID],[DWG_PATH],[DWG_NAME],[DWF_PATH],[DWF_NAME],[X],[Y],[Z],[COORD_SYSTEM],[Z_REL])
										select top 1 NEWID(),(select uid from TORTERIO_dox.PIDX where HID=@hid),[DWG_PATH],[DWG_NAME],[DWF_PATH],[DWF_NAME],@x,@y,@z,'GG',@zrel
										from TORTERIO_dox.PIDX_POSITION pos
										inner join TORTERIO_dox.PIDX p on pos.PIDX_UID=p.[UID]
										where TORTERIO_dox.GetHIDParent(p.HID) = TORTERIO_dox.GetHIDParent(@hid)"
            dbhelper.RunNonQuery(instext, paramlist)
        End If

    End Function
    ''' <summary>
    ''' Takes the first parameter with that name. If the parameter is missing, it returns "", which
    ''' sends Save2DB down the insert branch; a Nothing from AsString also compares equal to
    ''' String.Empty in VB.
    ''' </summary>
    Private Function GetParamVal(ByVal telement As FamilyInstance, ByVal ParamName As String) As String
        Dim allparam As List(Of Parameter) = telement.GetParameters(ParamName)
        If allparam.Count > 0 Then
            Return allparam.Item(0).AsString
        End If
        Return ""
    End Function

    Private Function SetParamVal(ByVal telement As FamilyInstance, ByVal ParamName As String, ByVal ParamVal As String) As String
        Dim allparam As List(Of Parameter) = telement.GetParameters(ParamName)
        Return allparam(0).Set(ParamVal)
    End Function

End Class
