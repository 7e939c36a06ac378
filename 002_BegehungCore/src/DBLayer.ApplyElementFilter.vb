' Fills the history of the round rgId with the elements to be inspected, taking a different path
' per round type read from the round's RG_TYP_ID. Praeventiv rounds build area categories, FMS
' groups and rooms, either copied from the previous round or derived from the selected rooms. AKNV
' inserts the object's DOX elements, and every other type walks the selected FMS subtrees and
' writes plans and rooms at once. Afterwards each filtered row that resolves to a DOX element not
' yet in the history gets an entry with its attributes, responsibles, test data and maintenance
' items. Entries made through the ...AddToBulk helpers are only buffered until the three bulk
' inserts at the end, while InsertElementHist writes immediately; the shared fields
' m_DOXElementsExisting and m_DOXElements are prepared at the start and released at the end.
Imports System.Data.Common
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL.FMBegehung
Imports DOX.Framework.Core
Imports DOX.Framework.Core.DataElements
Imports TORTERIO.PlugInLib

Partial Public Class DBLayer


    Public Shared Sub ApplyElementFilter(ByVal ds As TORTERIODataSource, ByVal rgId As Guid)

        ' The current user's ID is passed as the creator of every history entry made below, in
        ' both the bulk and the direct insert paths.
        Dim CurrentTaskId = PlugInManager.Instance.SecurityProvider.CurrentUser.ID
        Dim rgElements = SelectRGElementFilter(ds, rgId)

        Dim rgElementsFilter As DataTable

        Dim hidsStandort As HashSet(Of String) = Nothing

        ' Shared state: the dictionary is created here if absent and is cleared and set to Nothing
        ' at the end of the method, so each call starts with an empty one.
        If m_DOXElementsExisting Is Nothing Then
            m_DOXElementsExisting = New Dictionary(Of String, Guid)
        End If

        Dim assignTypes = DataElements.SelectAssignTypes(ds)

        ' APPSPACE_NAME is an extra, local column filled only for rows that have an app space;
        ' AcceptChanges marks these filled rows as unchanged, so the table shows no pending edits.
        assignTypes.Columns.Add("APPSPACE_NAME")

        For Each dr As DataRow In assignTypes.Rows
            If Not IsDBNull(dr("APPSPACE_UID")) Then
                dr("APPSPACE_NAME") = DataAppSpaces.SelectAppSpace(ds, dr("APPSPACE_UID")).Name
            End If
        Next

        assignTypes.AcceptChanges()

        ' The assign types whose display name contains "standort" drive all DOX lookups by object
        ' and by room further down; if none match, the DOX element block below is skipped.
        Dim sStandortAssign = assignTypes.Select("DISPLAY_NAME like '%standort%'")

        Dim dTable = SelectRundgang(ds, rgId)

        m_TemplateTable = SelectTemplates(ds, rgId)

        ' Requires the round to exist: an empty result from SelectRundgang makes Rows(0) throw
        ' before anything is written.
        Dim RundgangsArt = CType(dTable.Rows(0)("RG_TYP_ID"), RundgangArt)

        Dim objid = SelectElementDaten(Of String)(ds, rgId, "OBJID")

        Dim pidx = SelectElementDaten(Of String)(ds, rgId, "PIDX")

        If sStandortAssign.Length > 0 Then
            ' Collects the HID strings of the object's DOX elements for the matching assign types;
            ' m_DOXElements then holds the full elements for those HIDs, resolved against pidx.
            Dim hidList = SelectDOXElementsForObjekt(ds, objid, sStandortAssign, rgId, RundgangsArt).Rows.Cast(Of Object).Select(Function(Elem) DirectCast(Elem, DataRow)).Select(Function(Elem) Elem("HID").ToString()).ToList()
            m_DOXElements = DataElements.SelectFullElements(ds, hidList, pidx)

            If hidList.Count > 0 Then
                ' The HIDs are joined into a quoted SQL list, e.g. {"A","B"} gives "'A','B'"; the
                ' two extra columns are only added when at least one MT row came back.
                m_MTTable = SelectMTListByHIDs(ds, "'" & Join(hidList.ToArray(), "','") & "'")
                If Not m_MTTable Is Nothing Then
                    If m_MTTable.Rows.Count > 0 Then
                        m_MTTable.Columns.Add("RG_EL_HIST_ID", GetType(Guid))
                        m_MTTable.Columns.Add("RG_ID", GetType(Guid))
                    End If
                End If
            End If
        End If

        ' Chooses where the element filter comes from: the DOX subtree with the flag True for DOX
        ' rounds, the same with False for EPruef and Praeventiv, otherwise the plain DOX filter;
        ' only DOX rounds load hidsStandort.
        If RundgangsArt = RundgangArt.DOX Then
            rgElementsFilter = SelectRGElementFilterDOXSubTree(ds, rgId, True)

            ' Filter Standort für Gefahrenkatalog
            hidsStandort = SelectHIDsForB1300(ds, rgId)

        ElseIf RundgangsArt = RundgangArt.EPruef OrElse RundgangsArt = RundgangArt.Praeventiv Then
            rgElementsFilter = SelectRGElementFilterDOXSubTree(ds, rgId, False)
        Else
            rgElementsFilter = SelectRGElementFilterDOX(ds, rgId)
        End If

        ' Praeventiv rounds write nothing for the FMS tree here; the loop only marks reachable FMS
        ' rows with throw-away GUIDs and collects, in dhids, the room keys that later become room
        ' entries.
        If RundgangsArt = RundgangArt.Praeventiv Then
            Dim dhids As New List(Of String)
            For Each drElement As DataRow In rgElements.Rows
                If drElement("FMS_ID").ToString() <> String.Empty Then
                    Dim tblFMS = SelectFmsElementsByParent(ds, drElement("FMS_ID"))
                    tblFMS.Columns.Add("EL_HIST_ID", GetType(Guid))
                    For Each fmsRow As Object In tblFMS.Rows

                        'Übergeordneter Standort und Plan stehen zur Auswahl
                        If fmsRow("depth") = 0 Then

                            ' Depth 0 rows always get a marker, so their plans qualify; deeper
                            ' rows get one only if their parent is present in tblFMS and their own
                            ' RKV key was selected in rgElements.
                            fmsRow("EL_HIST_ID") = Guid.NewGuid()

                        Else
                            Dim paRow As DataRow() = tblFMS.Select("ID=" & fmsRow("ParentId"))
                            If paRow.Length > 0 AndAlso rgElements.Select("RKV_ID = '" & fmsRow("RKV_KEY").ToString() & "'").Length > 0 Then

                                fmsRow("EL_HIST_ID") = Guid.NewGuid()

                            End If
                        End If

                        If fmsRow("ClassId") = FmsClass.Plan AndAlso Not IsDBNull(fmsRow("EL_HIST_ID")) Then
                            ' A plan narrows the rooms: if no room (FMS_CLASS 100) under its key
                            ' was selected, every room without history under the key is taken;
                            ' otherwise only selected ones. E.g. with key K and only K-01
                            ' selected, K-01 is taken and K-02 is not.
                            Dim matchingRoomRows As DataRow() = rgElements.Select("FMS_CLASS = 100 AND RKV_ID like '" & fmsRow("RKV_KEY").ToString() & "%'")

                            ' Finde alle Räume auf der Ebene, bei denen der RKV nicht übereinstimmt
                            Dim sQuery = "SELECT * FROM QRR_RAUM AS QRR" & vbCrLf
                            ' The LEFT JOIN with the IS NULL test keeps only rooms under the key
                            ' that have no history entry in this round yet.
                            sQuery &= "LEFT JOIN (SELECT * FROM BGH.RG_ELEMENTE_HISTORIE WHERE RG_ID = @rgid) AS HIST ON QRR.RKV_ID=HIST.EL_ID" & vbCrLf
                            sQuery &= "WHERE (HIST.EL_ID IS NULL ) AND QRR.RKV_ID like @rkvkey + '%'" & vbCrLf
                            Dim tblOthers = ds.RunQuery(sQuery, ds.GetNewParameter("@rgid", rgId), ds.GetNewParameter("@rkvkey", fmsRow("RKV_KEY").ToString()))
                            For Each RoomwithoutHIST As Object In tblOthers.Rows
                                ' Prüfe, ob auf der Ebene überhaupt Räume existieren/ausgewählt wurden
                                If matchingRoomRows.Length = 0 OrElse rgElements.Select("FMS_CLASS = 100 AND RKV_ID = '" & RoomwithoutHIST("RKV_ID").ToString() & "'").Length > 0 Then
                                    ' dhids stays free of duplicates, because several plans or FMS
                                    ' subtrees can return the same room.
                                    If Not dhids.Contains(RoomwithoutHIST("RKV_ID").ToString()) Then
                                        dhids.Add(RoomwithoutHIST("RKV_ID").ToString())
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
            Next

            ' The whole area tree is built only when this round has no FLKatMain entry with EL_ID
            ' "0", so repeated calls do not duplicate it; oPID, the root, is created lazily and
            ' shared by the copy and the new categories.
            If Not ExistsElementHistorie(ds, rgId, RGElementType.FLKatMain, "0") Then
                Dim oPID As Guid? = Nothing

                Dim lastRgId = SelectPreviousRundgangID(ds, rgId)
                If lastRgId <> Guid.Empty Then
                    Dim lastElHist = SelectElementHistorie(ds, lastRgId)
                    ' Area categories (FLKat) of the previous round are copied with all their
                    ' data, and under each one the rooms whose RG_EL_HIST_PID points to it in the
                    ' previous round.
                    Dim lastFlate = (From dr As DataRow In lastElHist.Rows Where dr("EL_TYP_ID") = RGElementType.FLKat Select dr).ToList()
                    If lastFlate.Count > 0 Then
                        If Not oPID.HasValue Then
                            oPID = AddRaumflaechenHistElement(rgId, CurrentTaskId)
                        End If
                        For Each drFlate As DataRow In lastFlate
                            Dim currentFlateId = ElementHistAddToBulk(rgId, oPID.Value, 0, drFlate("EL_ID").ToString(), RGElementType.FLKat, CurrentTaskId, "/Content/ElementBeurteilungPraeventivRaumflaechenKategorie.xaml")

                            For Each dr In SelectElementDatenHistorieByElementId(ds, drFlate("RG_EL_HIST_ID")).Rows
                                ElementHistDataAddToBulk(currentFlateId, dr("EL_DATEN_NAME").ToString(), dr("EL_DATEN_ANZ_NAME").ToString(), dr("EL_DATEN_WERT").ToString(), rgId)
                            Next


                            ' Rooms of the previous round are matched to their category through
                            ' RG_EL_HIST_PID (a room without one belongs to none).
                            Dim lastRKVRows As List(Of DataRow) = (From rka As DataRow In lastElHist.Rows Where rka("EL_TYP_ID") = RGElementType.RKVElem AndAlso rka("RG_EL_HIST_PID").Equals(drFlate("RG_EL_HIST_ID")) Select rka).ToList()
                            For Each rka As DataRow In lastRKVRows
                                ' Rooms are always added with 49 as type value and the preventive
                                ' room template, here as in the other two room inserts of this
                                ' method.
                                Dim current = ElementHistAddToBulk(rgId, currentFlateId, 49, rka("EL_ID").ToString(), RGElementType.RKVElem, CurrentTaskId, "/Content/ElementBeurteilungPraeventiv.xaml")
                                For Each drZusatz In SelectElementDatenHistorieByElementId(ds, rka("RG_EL_HIST_ID")).Rows
                                    ElementHistDataAddToBulk(current, drZusatz("EL_DATEN_NAME").ToString(), drZusatz("EL_DATEN_ANZ_NAME").ToString(), drZusatz("EL_DATEN_WERT").ToString(), rgId)
                                Next
                            Next
                        Next
                    End If
                End If

                ' Without collected room keys, nothing more is added for Praeventiv rounds in this
                ' block, even if no categories were copied.
                If dhids.Count > 0 Then
                    ' Einfügen der DOX Daten (PIDX)
                    ' Raumflächen (Elements)  
                    InsertDOXElementsForObjekt(ds, Left(dhids(0), 10), rgId, RundgangsArt, "/Content/ElementBeurteilungPraeventivDox.xaml")

                    Dim raumflachenTable As DataTable = Nothing
                    ' FLNORM_ID comes from the round type; if it is DBNull, no category, group or
                    ' room entries are built, although the DOX elements from the line above are
                    ' already inserted.
                    Dim dFLNORM_ID = ds.GetValue("SELECT FLNORM_ID FROM BGH.RG_TYP WHERE RG_TYP_ID = " & CType(RundgangsArt, Integer))
                    If Not IsDBNull(dFLNORM_ID) Then
                        raumflachenTable = SelectRaumflaechen(ds, "'" & Join(dhids.ToArray(), "','") & "'", dFLNORM_ID)
                        Dim ralist As New List(Of String)
                        Dim rkvList As New List(Of String)
                        Dim currentFlateId As Guid = Guid.Empty
                        Dim currentRkvId As Guid = Guid.Empty

                        If Not oPID.HasValue Then
                            oPID = AddRaumflaechenHistElement(rgId, CurrentTaskId)
                        End If

                        For Each dr As DataRow In raumflachenTable.Rows
                            ' A new category entry is created the first time an FLNUTZ_TEXT value
                            ' appears; rkvList is cleared with it, so FMS groups under the new
                            ' category start over.
                            If Not ralist.Contains(dr("FLNUTZ_TEXT")) Then
                                ralist.Add(dr("FLNUTZ_TEXT"))

                                rkvList.Clear()
                                currentFlateId = ElementHistAddToBulk(rgId, oPID.Value, 0, dr("FLNUTZ_ID"), RGElementType.FLKat, CurrentTaskId, "/Content/ElementBeurteilungPraeventivRaumflaechenKategorie.xaml")

                                ElementHistDataAddToBulk(currentFlateId, "NAME", "Name", dr("FLNUTZ_TEXT"), rgId)
                                ElementHistDataAddToBulk(currentFlateId, "BEW_ELEMENT_SOURCE", "BEW_ELEMENT_SOURCE", dr("BEW_ELEMENT_SOURCE").ToString(), rgId)
                                ElementHistDataAddToBulk(currentFlateId, "BEW_ELEMENT_ID", "BEW_ELEMENT_ID", dr("BEW_ELEMENT_ID").ToString(), rgId)

                            End If

                            ' The first 14 characters of the room key select the FMS element used
                            ' as the group node. Rooms with the same prefix share one group entry
                            ' within the current category.
                            Dim rkv_key As String = Left(dr("RKV_ID").ToString(), 14)
                            If Not rkvList.Contains(rkv_key) Then

                                rkvList.Add(rkv_key)
                                ' If no FMS element matches the key, currentRkvId is not updated
                                ' for this prefix.
                                Dim therow = SelectFmsElementByRKV_KEY(ds, rkv_key)
                                If therow IsNot Nothing AndAlso therow.Rows.Count > 0 Then
                                    Dim trow = therow.Rows(0)
                                    currentRkvId = ElementHistAddToBulk(rgId, currentFlateId, trow("ClassId"), trow("Id"), RGElementType.FMSClass, CurrentTaskId, "/Content/ElementBeurteilungPraeventivRaumflaechen.xaml")
                                    ElementHistDataAddToBulk(currentRkvId, "NAME", "Name", trow("Name"), rgId)
                                End If

                            End If

                            ' Rooms are attached only once some group entry exists; rows before
                            ' the first matched FMS element are skipped.
                            If currentRkvId <> Guid.Empty Then
                                Dim currentRaumId = ElementHistAddToBulk(rgId, currentRkvId, 49, dr("RKV_ID").ToString(), RGElementType.RKVElem, CurrentTaskId, "/Content/ElementBeurteilungPraeventiv.xaml")
                                ElementHistDataAddToBulk(currentRaumId, "FLAECHE", "Fläche", dr("FLAECHE"), rgId)
                                ElementHistDataAddToBulk(currentRaumId, "NUTZUNG", "Nutzung", dr("NUTZUNG"), rgId)
                                ElementHistDataAddToBulk(currentRaumId, "TUERSNR", "Türschildnummer", dr("TUERSNR"), rgId)

                                ElementHistDataAddToBulk(currentRaumId, "BEW_ELEMENT_SOURCE", "BEW_ELEMENT_SOURCE", dr("BEW_ELEMENT_SOURCE").ToString(), rgId)
                                ElementHistDataAddToBulk(currentRaumId, "BEW_ELEMENT_ID", "BEW_ELEMENT_ID", dr("BEW_ELEMENT_ID").ToString(), rgId)

                                ' The DOX elements assigned to this room through the standort
                                ' assign types are inserted beneath the room entry.
                                InsertDOXElementsByRoom(ds, sStandortAssign, dr("RKV_ID").ToString(), currentRaumId, rgId, "/Content/ElementBeurteilungPraeventivDox.xaml")
                            End If

                        Next

                    End If
                End If
            End If

        ElseIf RundgangsArt = RundgangArt.AKNV Then
            InsertDOXElementsForObjekt(ds, objid, rgId, RundgangsArt, "/Content/ElementBeurteilung.xaml")
        Else
            ' Other round types write the FMS tree directly with InsertElementHist, so the entries
            ' exist at once rather than at the final bulk flush.
            For Each drElement As DataRow In rgElements.Rows
                ' Füge die FMS-Elemente ein, falls diese ausgewählt wurden
                If drElement("FMS_ID").ToString() <> String.Empty Then
                    Dim tblFMS = SelectFmsElementsByParent(ds, drElement("FMS_ID"))

                    tblFMS.Columns.Add("EL_HIST_ID", GetType(Guid))
                    For Each fmsRow In tblFMS.Rows
                        ' An FMS element already in this round's history is not inserted again;
                        ' its existing RG_EL_HIST_ID is reused, so children attach beneath it.
                        Dim tblTempHist = SelectElementHistorie(ds, rgId, fmsRow("Id"))
                        If tblTempHist.Rows.Count = 0 Then
                            If fmsRow("depth") = 0 Then
                                ' Standortebene (0) eintragen und auch den Plan, der direkt in der Standortebene darunter liegt
                                Dim tblElementsForStandort As DataRow() = rgElements.Select("RKV_ID like '" & fmsRow("RKV_KEY").ToString() & "-%'")
                                ' Depth 0 rows are inserted at the top (Guid.Empty as parent)
                                ' whether or not they were selected.
                                fmsRow("EL_HIST_ID") = InsertElementHist(ds, rgId, Guid.Empty, fmsRow("ClassId"), fmsRow("Id"), RGElementType.FMSClass, CurrentTaskId)
                                InsertElementHistData(ds, fmsRow("EL_HIST_ID"), "NAME", "Name", fmsRow("Name"), rgId)

                            Else
                                Dim pa = tblFMS.Select("ID=" & fmsRow("ParentId"))
                                If pa.Length > 0 AndAlso rgElements.Select("RKV_ID = '" & fmsRow("RKV_KEY").ToString() & "'").Length > 0 Then
                                    ' The parent's EL_HIST_ID is read from the row processed
                                    ' earlier in this loop; a parent row later in tblFMS would
                                    ' still hold DBNull at this point.
                                    fmsRow("EL_HIST_ID") = InsertElementHist(ds, rgId, pa(0)("EL_HIST_ID"), fmsRow("ClassId"), fmsRow("Id"), RGElementType.FMSClass, CurrentTaskId)
                                    InsertElementHistData(ds, fmsRow("EL_HIST_ID"), "NAME", "Name", fmsRow("Name"), rgId)
                                End If

                            End If
                        Else
                            fmsRow("EL_HIST_ID") = tblTempHist.Rows(0)("RG_EL_HIST_ID")
                        End If

                        If fmsRow("ClassId") = FmsClass.Plan AndAlso Not IsDBNull(fmsRow("EL_HIST_ID")) Then
                            Dim matchingRoomRows As DataRow() = rgElements.Select("FMS_CLASS = 100 AND RKV_ID like '" & fmsRow("RKV_KEY").ToString() & "%'")

                            ' Finde alle Räume auf der Ebene, bei denen der RKV nicht übereinstimmt
                            Dim sQuery = "SELECT * FROM QRR_RAUM AS QRR" & vbCrLf
                            sQuery &= "LEFT JOIN (SELECT * FROM BGH.RG_ELEMENTE_HISTORIE WHERE RG_ID = @rgid) AS HIST ON QRR.RKV_ID=HIST.EL_ID" & vbCrLf
                            sQuery &= "WHERE (HIST.EL_ID IS NULL ) AND QRR.RKV_ID like @rkvkey + '%'" & vbCrLf
                            Dim tblOthers = ds.RunQuery(sQuery, ds.GetNewParameter("@rgid", rgId), ds.GetNewParameter("@rkvkey", fmsRow("RKV_KEY").ToString()))
                            For Each RoomwithoutHIST As Object In tblOthers.Rows
                                ' Prüfe, ob auf der Ebene überhaupt Räume existieren/ausgewählt wurden

                                If matchingRoomRows.Length = 0 OrElse rgElements.Select("FMS_CLASS = 100 AND RKV_ID = '" & RoomwithoutHIST("RKV_ID").ToString() & "'").Length > 0 Then

                                    ' Füge die Räume hinzu, die im FMS nicht zugeornet sind, es aber im RGElement vorhanden sind
                                    Dim paId = InsertElementHist(ds, rgId, fmsRow("EL_HIST_ID"), 49, RoomwithoutHIST("RKV_ID").ToString(), RGElementType.RKVElem, CurrentTaskId, "/Content/ElementBeurteilungSicherheitsevaluierung.xaml")

                                    InsertElementHistData(ds, paId, "FLAECHE", "Fläche", RoomwithoutHIST("FLAECHE"), rgId)
                                    InsertElementHistData(ds, paId, "NUTZUNG", "Nutzung", RoomwithoutHIST("NUTZUNG"), rgId)
                                    InsertElementHistData(ds, paId, "TUERSNR", "Türschildnummer", RoomwithoutHIST("TUERSNR"), rgId)

                                    ' Prüfe, ob DOX-Elemente eingetragen wurden (für alle Räume der Etage)
                                    If m_TemplateTable.Rows.Count > 0 Then
                                        InsertDOXElementsByRoom(ds, sStandortAssign, RoomwithoutHIST("RKV_ID").ToString(), paId, rgId, "/Content/ElementBeurteilungDoxGeraet.xaml")
                                    Else
                                        'Geräte und Ausstattung finden über den Appspace 
                                        For Each aRow As DataRow In sStandortAssign
                                            ' For each standort assign type whose app space is
                                            ' known, the elements assigned to this room are read;
                                            ' only when some exist is a DOXAPPSPACE node made,
                                            ' with the devices as its children.
                                            If Infrastructure.AppSpaces.ContainsKey(aRow("APPSPACE_UID")) Then
                                                Dim assignedElements = DataElements.SelectAssignedElements(ds, Infrastructure.AppSpaces(aRow("APPSPACE_UID")), aRow("ID"), {RoomwithoutHIST("RKV_ID").ToString()})


                                                If assignedElements.Rows.Count > 0 Then

                                                    Dim dOXAppSpaceElHist As Guid = InsertElementHist(ds, rgId, paId, 0, aRow("APPSPACE_UID").ToString(), RGElementType.DOXAPPSPACE, CurrentTaskId)
                                                    InsertElementHistData(ds, dOXAppSpaceElHist, "NAME", "Name", aRow("APPSPACE_NAME").ToString(), rgId)

                                                    For Each ar As DataRow In assignedElements.Rows
                                                        Dim aparentId As Guid = InsertElementHist(ds, rgId, dOXAppSpaceElHist, ar("TYPE_UID").ToString(), ar("HID").ToString(), RGElementType.DOXElem, CurrentTaskId, "/Content/ElementBeurteilungDoxGeraet.xaml")
                                                        InsertElementHistData(ds, aparentId, "NAME", "Name", ar("NAME").ToString(), rgId)
                                                        InsertElementHistData(ds, aparentId, "DESCRIPTION", "Beschreibung", ar("DESCRIPTION").ToString(), rgId)
                                                        InsertElementHistData(ds, aparentId, "COMMENT", "Kommentar", ar("COMMENT").ToString(), rgId)
                                                        InsertElementHistData(ds, aparentId, "SERIALNR", "Seriennummer", ar("SERIALNR").ToString(), rgId)
                                                        InsertElementHistData(ds, aparentId, "SERIALNR2", "Seriennummer 2", ar("SERIALNR2").ToString(), rgId)
                                                    Next

                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
            Next
        End If

        ' Einfügen der RG-Elementdaten
        '=============================
        If Not rgElementsFilter Is Nothing AndAlso rgElementsFilter.Rows.Count > 0 Then

            ' hashtable zur Verbindung zwischen Objektgruppen (Plan1, Standort) und DOX-APPSPACE
            ' für die DOXElemente, die noch nicht in den ElementHist eingetragen wurden

            Dim dicAppSpaceElementhist As New Dictionary(Of String, Guid)

            ' The B1300 template is the default; EPruef and Praeventiv rounds replace it below,
            ' and every DOX and MT entry in the loop uses the chosen path.
            Dim templatePath As String = "/Content/ElementBeurteilungB1300.xaml"

            Dim knownObjectDT As DataTable = Nothing
            Dim knownObjectDUMDT As DataTable = Nothing
            If RundgangsArt = RundgangArt.EPruef Then
                templatePath = "/Content/ElementBeurteilungEPruef.xaml"

                ' Test data and last tests are loaded once for all filtered HIDs and then searched
                ' per element inside the loop.
                Dim knownObjectIDs = (From tRow As Object In rgElementsFilter.Rows Select tRow("HID")).ToList()
                knownObjectDT = SelectGeElData(ds, knownObjectIDs)

                knownObjectDUMDT = SelectLastGePruefungen(ds, knownObjectIDs)

            End If

            If RundgangsArt = RundgangArt.Praeventiv Then
                templatePath = "/Content/ElementBeurteilungPraeventiv.xaml"
            End If
            '------ ermitteln der avaiblen responsibles in sha ---------
            Dim AssignmentTypes = DataResponsibles.SelectResponsiblesTypesDict(ds)

            ' Distinct DOX type UIDs from the temp element table decide which type icons are
            ' written below.
            Dim dt_typeDefLis As DataTable = ds.RunQuery("select distinct DOX_TYPE_UID TYPE_UID from [BGH].[RG_ElementsTemp] --where RG_ID = @rgid", ds.GetNewParameter("@rgid", rgId))

            Dim ta_img_list As New HashSet(Of Guid)
            Dim IMG_List As Dictionary(Of Guid, DOXImageAssign) = DataImages.SelectImageAssignes(ds, Infrastructure.InfrastructureContainer)
            Dim dic_imgLis As New Dictionary(Of Guid, DOXImageAssign)
            ' Only image assignments with XKey "OTYP_TREE" and an XId that parses as a Guid are
            ' indexed by type; for duplicate types the first assignment found is kept.
            For Each tDOXImageAssign In IMG_List.Values
                Dim TypeUid As Guid
                If tDOXImageAssign.XKey = "OTYP_TREE" AndAlso Guid.TryParse(tDOXImageAssign.XId, TypeUid) Then
                    Dim TypeId = TypeUid

                    If Not dic_imgLis.ContainsKey(TypeId) Then
                        dic_imgLis.Add(TypeId, tDOXImageAssign)
                    End If
                End If
            Next

            For Each tRow_typeDefLis As DataRow In dt_typeDefLis.Rows
                ' New Guid throws if a TYPE_UID value is not in GUID format.
                Dim WorkId As New Guid(tRow_typeDefLis("TYPE_UID").ToString)
                If dic_imgLis.ContainsKey(WorkId) Then

                    Dim tDOXImageAssign = dic_imgLis(WorkId)
                    ' ta_img_list makes each image's base64 data be written only once even when
                    ' several types share it, while ICON_ID is still written for every type that
                    ' has an image.
                    If Not ta_img_list.Contains(tDOXImageAssign.ImageId) Then

                        ta_img_list.Add(tDOXImageAssign.ImageId)
                        Dim _buffer As Byte() = DoxImageBuffer(ds, tDOXImageAssign.ImageId)

                        Dim xiconString As String

                        xiconString = Convert.ToBase64String(_buffer)


                        UpdateElementDaten(ds, tDOXImageAssign.ImageId, "DOXIMAGE", xiconString)

                    End If

                    UpdateElementDaten(ds, WorkId, "ICON_ID", dic_imgLis(WorkId).ImageId.ToString())

                End If

            Next
            '-------------------------
            For Each filterRow In rgElementsFilter.Rows

                ' The element is looked up through the PIDX view by its original HID when pidx is
                ' set, otherwise directly by HID; rows that resolve to no element are skipped
                ' entirely.
                Dim additionalArgs As ElementHistAddArgs = Nothing

                ' Element basierend auf der PIDX View hinzufügen
                If pidx <> String.Empty Then
                    additionalArgs = New ElementHistAddArgs()
                    additionalArgs.DOXElement = DataElements.SelectViewElementByOrigHID(
                        ds,
                        New HID(filterRow("HID")),
                        pidx)
                Else
                    additionalArgs = New ElementHistAddArgs()
                    additionalArgs.DOXElement = DataElements.SelectElement(
                        ds,
                        New HID(filterRow("HID")))
                End If

                If Not additionalArgs.DOXElement Is Nothing Then
                    ' Hohlen des kompletten Elementes mit Vaterobjekt & Raum
                    Dim doxElement = DataElements.SelectFullElement(ds, additionalArgs.DOXElement)
                    If Not doxElement Is Nothing Then

                        ' Suchen des Eltern-Objektes (z.b. in DOX ein VOX)
                        Dim newHidParent As String = HID.GetHIDParent(additionalArgs.DOXElement.HID.ToString())

                        ' Einfügen der Eltern-Element (z.B. V-OX) Anmk.: OBJECTs sind die bereits angelegten Objekte

                        Dim newParentId As Object = Nothing
                        ' The parent is linked only if its HID was already added earlier in this
                        ' loop, so a parent must come before its children in rgElementsFilter;
                        ' otherwise newParentId stays Nothing.
                        If Not newHidParent = String.Empty Then
                            If dicAppSpaceElementhist.ContainsKey(newHidParent) Then
                                newParentId = dicAppSpaceElementhist(newHidParent)
                            End If
                        End If

                        Dim ParentElementHistId As Guid = Guid.Empty
                        Dim xHID As String = ""

                        ' For PIDX view entries the original HID is used, so the history and the
                        ' existence check are keyed the same way whichever lookup path found the
                        ' element.
                        If TypeOf (additionalArgs.DOXElement) Is PIDXViewEntry Then
                            xHID = CType(additionalArgs.DOXElement, PIDXViewEntry).OriginalHID.ToString
                        Else
                            xHID = additionalArgs.DOXElement.HID.ToString
                        End If

                        ' Elements already in the history are skipped with all their attributes,
                        ' responsibles and maintenance items.
                        If Not ExistsElementHistorie(ds, rgId, RGElementType.DOXElem, xHID) Then
                            ParentElementHistId = ElementHistAddToBulk(rgId, newParentId, additionalArgs.DOXElement.TypeId.ToString(), xHID, RGElementType.DOXElem, CurrentTaskId, templatePath, If(IsDBNull(doxElement("REF_TEMPLATE_UID")), Guid.Empty, doxElement("REF_TEMPLATE_UID")))
                            If Not dicAppSpaceElementhist.ContainsKey(xHID) Then
                                dicAppSpaceElementhist.Add(xHID, ParentElementHistId)
                            End If

                            ' NAME_EXPR replaces the element name only when that column exists and
                            ' is non-empty.
                            If doxElement.Table.Columns.Contains("NAME_EXPR") AndAlso doxElement("NAME_EXPR").ToString() <> String.Empty Then
                                ElementHistDataAddToBulk(ParentElementHistId, "NAME", "Name", doxElement("NAME_EXPR").ToString(), rgId)
                            Else
                                ElementHistDataAddToBulk(ParentElementHistId, "NAME", "Name", additionalArgs.DOXElement.Name, rgId)
                            End If


                            ElementHistDataAddToBulk(ParentElementHistId, "DESC", "Beschreibung", additionalArgs.DOXElement.Desc, rgId)
                            ElementHistDataAddToBulk(ParentElementHistId, "COMMENT", "Kommentar", additionalArgs.DOXElement.Comment, rgId)
                            ElementHistDataAddToBulk(ParentElementHistId, "AMOUNT", "Anzahl", additionalArgs.DOXElement.Amount, rgId)

                            ElementHistDataAddToBulk(ParentElementHistId, "SERIALNR", "Seriennummer", additionalArgs.DOXElement.SerialNr, rgId)
                            ElementHistDataAddToBulk(ParentElementHistId, "SERIALNR2", "Seriennummer 2", additionalArgs.DOXElement.SerialNr2, rgId)
                            ElementHistDataAddToBulk(ParentElementHistId, "SORT", "Sortierung", additionalArgs.DOXElement.SortValue, rgId)


                            If RundgangsArt = RundgangArt.DOX Then
                                ' hidsStandort is only loaded for DOX rounds, which is the only
                                ' case where this line runs.
                                ElementHistDataAddToBulk(ParentElementHistId, "IS_RELEVANT", "IS_RELEVANT", hidsStandort.Contains(filterRow("HID").ToString()).ToString(), rgId)
                            End If

                            Dim tableMDTRespons As DataTable = Nothing
                            tableMDTRespons = DataResponsibles.SelectElementResponsiblesTable(ds, xHID)


                            Dim respList = New Dictionary(Of Integer, String)

                            ' PNR values are grouped by PersonType, and values of the same type
                            ' are appended to one string; each type then becomes one RESP_<type>
                            ' entry labelled from AssignmentTypes, e.g. type 2 gives "RESP_2".
                            For Each dr As DataRow In tableMDTRespons.Rows
                                If Not respList.ContainsKey(CType(dr("PersonType"), Integer)) Then
                                    respList.Add(CType(dr("PersonType"), Integer), "")
                                End If
                                respList(CType(dr("PersonType"), Integer)) &= dr("PNR")
                            Next

                            For Each key In respList.Keys
                                ElementHistDataAddToBulk(ParentElementHistId, "RESP_" & key, AssignmentTypes(key)("TypeName").ToString(), respList(key), rgId)
                            Next


                            ' existingFields starts with the system names written above, so
                            ' test-data columns with the same upper-cased name are not written
                            ' twice; id and hid columns are also left out.
                            Dim sysParamList = {"NAME", "DESC", "COMMENT", "AMOUNT", "SERIALNR", "SERIALNR2", "SORT"}
                            Dim existingFields As New List(Of String)(sysParamList)

                            If RundgangsArt = RundgangArt.EPruef AndAlso Not knownObjectDT Is Nothing AndAlso knownObjectDT.Rows.Count > 0 Then
                                If doxElement.Table.Columns.Contains("AORT_RAUM") Then
                                    ' Test data is matched on the element's HID, not on xHID;
                                    ' columns from the last test row are then added only if no
                                    ' earlier source used the same name.
                                    Dim trows = (From tRow As Object In knownObjectDT.Rows Select CType(tRow, DataRow)).Select(Function(tRow) tRow).Where(Function(trow) trow("HID").Equals(additionalArgs.DOXElement.HID.ToString())).ToList()
                                    If Not trows Is Nothing AndAlso trows.Count > 0 Then
                                        Dim drow = trows(0)
                                        For Each dc As DataColumn In drow.Table.Columns
                                            If Not existingFields.Contains(dc.ColumnName.ToUpper()) AndAlso dc.ColumnName.ToLower() <> "id" AndAlso dc.ColumnName.ToLower() <> "hid" Then
                                                existingFields.Add(dc.ColumnName.ToUpper())
                                                ElementHistDataAddToBulk(ParentElementHistId, dc.ColumnName, dc.ColumnName, drow(dc.ColumnName).ToString(), rgId)
                                            End If
                                        Next

                                        Dim laTable = (From trlx As DataRow In knownObjectDUMDT.AsEnumerable Where trlx("HID").Equals(additionalArgs.DOXElement.HID.ToString())).ToList()

                                        If laTable IsNot Nothing AndAlso laTable.Count > 0 Then
                                            For Each dc As DataColumn In laTable(0).Table.Columns
                                                If Not existingFields.Contains(dc.ColumnName.ToUpper()) Then
                                                    existingFields.Add(dc.ColumnName.ToUpper())
                                                    ElementHistDataAddToBulk(ParentElementHistId, dc.ColumnName, dc.ColumnName, laTable(0)(dc.ColumnName).ToString(), rgId)
                                                End If
                                            Next
                                        End If

                                    End If

                                    'gefahrenkatalog Informationen 
                                    Dim table_maint = DOX.Framework.Core.ModuleLayers.WI.DBLayerWI.SelectMaintainList(ds, additionalArgs.DOXElement.TypeId, additionalArgs.DOXElement.HID.ToString(), False, False, True, False, False)
                                    If table_maint IsNot Nothing AndAlso table_maint.Rows.Count > 0 Then
                                        For Each row_MA As DataRow In table_maint.Rows
                                            If Not IsDBNull(row_MA("INS_STATE")) Then
                                                ' einfügen des elementes in listen und sachen
                                                If row_MA("INS_STATE") = 10 Then
                                                    ElementHistDataAddToBulk(ParentElementHistId, "INS_DATEMT", "INS_DATEMT", row_MA("INS_DATEMT").ToString(), rgId)
                                                    GoTo BREAK_WIS
                                                End If
                                            End If
                                        Next
BREAK_WIS:
                                    End If
                                End If
                            End If



                            ' With MAINTAIN_INCLUDE set, each maintenance assignment becomes a
                            ' DOXMT child of the element, using its PIDX_TYPE_UID and the same
                            ' template path.
                            If IsDBNull(filterRow("MAINTAIN_INCLUDE")) = False Then
                                If filterRow("MAINTAIN_INCLUDE") = True Then
                                    Dim _tmp_Mt = SelectMaintains(ds, additionalArgs.DOXElement.HID.ToString())
                                    If _tmp_Mt IsNot Nothing Then
                                        If _tmp_Mt.Rows.Count > 0 Then
                                            For Each _mt As DataRow In _tmp_Mt.Rows
                                                Dim mt_ParentId = ElementHistAddToBulk(rgId, ParentElementHistId, _mt("DEF_UID").ToString(), _mt("ASSIGN_UID").ToString(), RGElementType.DOXMT, CurrentTaskId, templatePath, _mt("PIDX_TYPE_UID"))


                                                ElementHistDataAddToBulk(mt_ParentId, "MTTYPE_TYPENAME", "Art", _mt("MTTYPE_TYPENAME").ToString(), rgId)
                                                ElementHistDataAddToBulk(mt_ParentId, "MTGRUNDLAGE_NAME", "Grundlage", _mt("MTGRUNDLAGE_NAME").ToString(), rgId)
                                                ElementHistDataAddToBulk(mt_ParentId, "DEF_NAME", "Name", _mt("NAME").ToString(), rgId)
                                                ElementHistDataAddToBulk(mt_ParentId, "DEF_DESCRIPTION", "Beschreibung", _mt("DESCRIPTION").ToString(), rgId)
                                                ElementHistDataAddToBulk(mt_ParentId, "DEF_COMMENT", "Kommentar", _mt("COMMENT").ToString(), rgId)
                                                ElementHistDataAddToBulk(mt_ParentId, "DEF_NUMBER", "Nummer", _mt("NUMBER").ToString(), rgId)
                                                ElementHistDataAddToBulk(mt_ParentId, "ASSIGN_CATEGORY", "Kategorie", _mt("CATEGORY").ToString(), rgId)
                                                ElementHistDataAddToBulk(mt_ParentId, "ASSIGN_INTERVALL", "Interval", _mt("INTERVALL").ToString(), rgId)
                                                ElementHistDataAddToBulk(mt_ParentId, "ITYPE_INTERVALLNAME", "Interval Name", _mt("ITYPE_INTERVALLNAME").ToString(), rgId)
                                                ElementHistDataAddToBulk(mt_ParentId, "SORT", "Sortierung", _mt("NUMBER").ToString(), rgId)

                                                ElementHistDataAddToBulk(mt_ParentId, "MA_RANGES_NAMES", "MA_RANGES_NAMES", _mt("MA_RANGES_NAMES").ToString(), rgId)
                                                ElementHistDataAddToBulk(mt_ParentId, "MA_RANGES_IDS", "MA_RANGES_IDS", _mt("MA_RANGES_IDS").ToString(), rgId)

                                                ' Prüfen, ob dieses MT-Element relevant ist (nur für diesen B1300)

                                                If RundgangsArt = RundgangArt.DOX AndAlso (_mt("MA_RANGES_IDS").ToString().ToLower().Contains("8dd2b999-bb1b-4d99-abf8-8530ba173696") Or _mt("MA_RANGES_IDS").ToString().ToLower().Contains("73f1bc7d-32d9-47cd-9c6e-ebdb090aea6c")) Then
                                                    ElementHistDataAddToBulk(mt_ParentId, "IS_RELEVANT", "IS_RELEVANT", True.ToString(), rgId)
                                                Else
                                                    ElementHistDataAddToBulk(mt_ParentId, "IS_RELEVANT", "IS_RELEVANT", False.ToString(), rgId)
                                                End If

                                            Next
                                        End If
                                    End If
                                End If

                            End If


                        End If

                    End If
                End If

            Next

        End If

        ' Buffered entries are flushed in this order: element entries first, then the data entries
        ' keyed by their returned IDs, then the MT entries.
        InsertElementHistBulk(ds)
        InsertElementHistDataBulk(ds)
        InsertElementHistMTBulk(ds)

        m_DOXElementsExisting.Clear()
        m_DOXElementsExisting = Nothing

        If Not m_DOXElements Is Nothing Then
            m_DOXElements.Dispose()
            m_DOXElements = Nothing
        End If

    End Sub


    ''' <summary>
    ''' The DOX image as bytes, wider than 64 px reduced to a 64x64 JPEG. A method of its own: its WPF
    ''' BitmapImage kept ApplyElementFilter from compiling where WPF is missing (Mono).
    ''' </summary>
    Private Shared Function DoxImageBuffer(ds As TORTERIODataSource, imageId As Guid) As Byte()
        ' The stored image must be a WPF BitmapImage, or the cast throws; BufferFromImage converts
        ' it to bytes.
        Dim _bmp As System.Windows.Media.Imaging.BitmapImage = CType(DataImages.SelectImage(ds, imageId).Image, System.Windows.Media.Imaging.BitmapImage)

        Dim _buffer As Byte()
        _buffer = BufferFromImage(_bmp)


        ' Only images wider than 64 pixels are re-encoded, e.g. a 200 px wide image becomes a
        ' 64x64 JPEG, while a 64 px one is returned unchanged.
        If _bmp.PixelWidth > 64 Then
            Using ms As New IO.MemoryStream(_buffer)
                Dim thumbBmp As System.Drawing.Image = ResizeImage(System.Drawing.Image.FromStream(ms), New System.Drawing.Size(64, 64), True)

                Using ms2 As New IO.MemoryStream
                    thumbBmp.Save(ms2, System.Drawing.Imaging.ImageFormat.Jpeg)
                    ' ReDim takes the upper bound, so Length - 1 gives an array of exactly the
                    ' stream's size, e.g. 3000 bytes gives indexes 0 to 2999.
                    ReDim _buffer(CType(ms2.Length - 1, Integer))
                    ms2.Position = 0
                    ms2.Read(_buffer, 0, _buffer.Length)
                End Using
            End Using


        End If
        Return _buffer
    End Function

End Class
