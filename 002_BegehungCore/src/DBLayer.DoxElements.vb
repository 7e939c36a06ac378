' Queues element-history entries for an rg and runs the lookups that feed them.
' InsertDOXElementsForObjekt and InsertDOXElementsByRoom first queue one DOXAPPSPACE entry per app
' space. They then pass each matching PIDX row to InsertDOXElement, and InsertSubDOXElements walks
' the HID hierarchy depth-first below it. InsertDOXElement reads element data from the shared
' m_DOXElements cache. It records each HID's first history id in m_DOXElementsExisting, so a later
' occurrence of the same HID becomes a link. It also stamps matching m_MTTable rows with the new
' id. These shared tables must be filled before the insert methods run, since an HID missing from
' m_DOXElements is skipped.
Imports System.Data.Common
Imports DOX.Framework.Core
Imports TORTERIO.Model
Imports TORTERIO.PlugInLib
Imports TORTERIO.XMLStructure

Partial Public Class DBLayer

#Region "DOX Elemente"

#End Region


    ''' <summary>
    ''' Queues one FLKatMain history entry with no parent and a NAME data row "Raumflächen". It
    ''' returns the id from ElementHistAddToBulk so callers can hang child entries beneath it.
    ''' </summary>
    Private Shared Function AddRaumflaechenHistElement(rgId As Guid, userId As Integer)

        Dim RaumflaechenElementId = ElementHistAddToBulk(rgId, Guid.Empty, 10, 0, DBLayer.RGElementType.FLKatMain, userId, "/Content/ElementBeurteilungPraeventivRaumflaechen.xaml", Guid.Empty, Guid.Empty)

        ElementHistDataAddToBulk(RaumflaechenElementId, "NAME", "Name", "Raumflächen", rgId)
        Return RaumflaechenElementId
    End Function

#Region "MTs"
    ''' <summary>
    ''' Returns the OT_WI_GEELDAT rows whose PIDX entry has one of the given HIDs, with that HID
    ''' added as a column. Returns Nothing when hids is Nothing.
    ''' </summary>
    Public Shared Function SelectGeElData(ds As TORTERIODataSource, hids As List(Of Object)) As DataTable
        If hids IsNot Nothing Then

            Dim hidsTmp As String = ""
            Dim ort As String = "SELECT dat.*, p.HID FROM TORTERIO_DOX.[OT_WI_GEELDAT] as dat" & vbCrLf
            ' "@hids" is only a text placeholder; it is replaced below by the list of real
            ' parameter names.
            ort += "inner join torterio_dox.PIDX as p on dat.PIDX_UID = p.[UID] and p.HID in(@hids)"

            Dim hidParams As New List(Of DbParameter)
            ' Each HID gets its own parameter, named after the current count. For two HIDs this
            ' builds "@hid0,@hid1," and two parameters holding the HIDs as strings.
            For Each hid In hids
                Dim paramName As String = "@hid" & hidParams.Count
                hidsTmp &= paramName & ","
                hidParams.Add(ds.GetNewParameter(paramName, CStr(hid)))
            Next
            hidsTmp = hidsTmp.TrimEnd(",")

            ' Replacing "@hids" in the SQL text turns "in(@hids)" into "in(@hid0,@hid1)", so each
            ' HID travels as a separate parameter value.
            ort = ort.Replace("@hids", hidsTmp)
            Return ds.RunQuery(PrepareSql(ort), hidParams.ToArray())
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns, for each of the given HIDs, the OT_WI_GEPRUEF rows dated on that HID's latest
    ''' PRUEF_DAT. If several inspections share the latest date, all of them are returned. Returns
    ''' Nothing for a Nothing list.
    ''' </summary>
    Public Shared Function SelectLastGePruefungen(ds As TORTERIODataSource, hids As List(Of Object)) As DataTable
        If hids IsNot Nothing Then

            Dim hidsTmp As String = ""
            Dim ort As String = vbCrLf
            ort += "select * from torterio_dox.OT_WI_GEPRUEF pruef" & vbCrLf
            ort += "inner join" & vbCrLf
            ort += "(" & vbCrLf
            ' The derived table finds the newest PRUEF_DAT per HID across the whole table. The
            ' join on HID and date then keeps only the rows carrying that date.
            ort += "select HID,max(PRUEF_DAT) as maxdat from torterio_dox.OT_WI_GEPRUEF" & vbCrLf
            ort += "group by HID" & vbCrLf
            ort += ") as lastpruef on pruef.hid = lastpruef.HID and pruef.PRUEF_DAT = lastpruef.maxdat" & vbCrLf
            ort += "where pruef.hid in (@hids)" & vbCrLf

            Dim hidParams As New List(Of DbParameter)
            ' Same parameter scheme as SelectGeElData: names @hid0, @hid1, … replace the @hids
            ' placeholder in the IN clause.
            For Each hid In hids
                Dim paramName As String = "@hid" & hidParams.Count
                hidsTmp &= paramName & ","
                hidParams.Add(ds.GetNewParameter(paramName, CStr(hid)))
            Next
            hidsTmp = hidsTmp.TrimEnd(",")

            ort = ort.Replace("@hids", hidsTmp)
            Return ds.RunQuery(PrepareSql(ort), hidParams.ToArray())
        End If

        Return Nothing
    End Function


    ''' <summary>
    ''' Returns every inspection of one HID, newest PRUEF_DAT first, so the first row is the latest.
    ''' Returns Nothing when hid is Nothing.
    ''' </summary>
    Public Shared Function SelectLastGePruef(ds As TORTERIODataSource, hid As String) As DataTable
        If hid IsNot Nothing Then

            Dim SQL As String = "SELECT * FROM TORTERIO_DOX.[OT_WI_GEPRUEF]" & vbCrLf
            SQL += "where hid = @hid" & vbCrLf
            SQL += "order by pruef_dat desc" & vbCrLf

            Return ds.RunQuery(PrepareSql(SQL), New DbParameter() {ds.GetNewParameter("@hid", hid)})
        End If

        Return Nothing
    End Function


    Public Shared Function SelectMTDefinitions(ds As TORTERIODataSource, RG_EL_HIST_ID As Guid) As DataTable
        Dim sql As String = "SELECT distinct [ASSIGN_UID],[NAME],[DESCRIPTION],[COMMENT],[CATEGORY],[NUMBER],[INTERVALL],[ITYPE_INTERVALLNAME],[CHOICE_TYPE_DESC],[CHOICE_TYPE],[MTTYPE_TYPENAME],[MTGRUNDLAGE_Name],[Firma],[Auftraggeber] from @schema.@table WHERE RG_EL_HIST_ID = @elid"
        Return ds.RunQuery(PrepareSql(sql, "RG_ELEMENTE_MT_INSLIST"), New DbParameter() {ds.GetNewParameter("@elid", RG_EL_HIST_ID.ToString())})
    End Function


    ''' <summary>
    ''' Returns only real instances of one assignment on one history element, since rows with a null
    ''' INS_ID are excluded. They are ordered by INS_DATESTART, newest first. The three …FORMATTED
    ''' columns come back as empty strings for the caller to fill.
    ''' </summary>
    Public Shared Function SelectMTInstances(ds As TORTERIODataSource, RG_EL_HIST_ID As Guid, ASSIGN_UID As Guid) As DataTable
        Dim sql As String = "SELECT [INS_DATEMT], '' as INS_DATEMTFORMATTED,[INS_DATEREMIND], '' as INS_DATEREMINDFORMATTED,[INS_DATEPROCESSED], '' as INS_DATEPROCESSEDFORMATTED,[INS_COMMENT],[INS_STATE],[INS_CRUserName],[INS_CRDAT],[Auftrag] from @schema.@table WHERE RG_EL_HIST_ID = @elid AND ASSIGN_UID = @asguid AND INS_ID is not NULL order by [INS_DATESTART] desc"
        Return ds.RunQuery(PrepareSql(sql, "RG_ELEMENTE_MT_INSLIST"), New DbParameter() {ds.GetNewParameter("@elid", RG_EL_HIST_ID.ToString()), ds.GetNewParameter("@asguid", ASSIGN_UID.ToString())})
    End Function


    ''' <summary>
    ''' Builds the MT list for the given HIDs. HIDsIN is pasted verbatim into the IN clause, so the
    ''' caller must pass a complete, already quoted, comma-separated list.
    ''' </summary>
    Private Shared Function SelectMTListByHIDs(ds As TORTERIODataSource, HIDsIN As String) As DataTable
        Dim sql As String = "SELECT inslist.INS_ID,inslist.PIDX_HID,inslist.ASSIGN_UID, inslist.NAME,inslist.DESCRIPTION,inslist.COMMENT,inslist.CATEGORY,inslist.NUMBER,inslist.INTERVALL,inslist.ITYPE_INTERVALLNAME,inslist.CHOICE_TYPE_DESC,inslist.CHOICE_TYPE," & vbCrLf
        sql += "inslist.MTTYPE_TYPENAME,inslist.MTGRUNDLAGE_Name,inslist.INS_DATESTART,inslist.INS_DATELAST,inslist.INS_DATEMT,inslist.INS_DATEREMIND," & vbCrLf
        sql += "inslist.INS_DATEPROCESSED,inslist.INS_COMMENT,CRUser.Name as INS_CRUserName,inslist.INS_CRDAT," & vbCrLf
        ' Replaces the numeric INS_STATE with its German label. A state code not listed here
        ' yields NULL.
        sql += "case inslist.INS_STATE" & vbCrLf
        sql += vbTab & "when 10 then 'Offen' " & vbCrLf
        sql += vbTab & "when 90 then 'Abgeschlossen' " & vbCrLf
        sql += vbTab & "when 20 then 'Abgebrochen' " & vbCrLf
        sql += vbTab & "when 30 then 'Inaktiv' " & vbCrLf
        sql += vbTab & "when 60 then 'Anstehend' " & vbCrLf
        sql += vbTab & "when 50 then 'Überschritten' " & vbCrLf
        sql += vbTab & "when 40 then 'Zurückgestellt' " & vbCrLf
        sql += "end as INS_STATE" & vbCrLf
        ' Auftrag concatenates order number and status text, for example "123 (X)". Firma and
        ' Auftraggeber append the company AutoId in parentheses. Under SQL Server's default null
        ' handling, a missing part makes the whole value NULL.
        sql += ",atv.Auftragsnummer + ' (' + atvs.StatusText + ')' as Auftrag,firma.Firma + ' (' + convert(nvarchar,firma.AutoId) + ')' as Firma,auftr.Firma + ' (' + convert(nvarchar,auftr.AutoId) + ')' as Auftraggeber" & vbCrLf
        sql += "FROM TORTERIO_DOX.MT_INSLIST_ALLSTATES as inslist" & vbCrLf
        sql += "left join ATV_Auftrag_Zuw as atvasg on inslist.INS_ID = atvasg.VALUE" & vbCrLf
        sql += "left join ATV_Auftrag as atv on atvasg.AuftragID = atv.ID" & vbCrLf
        sql += "left join ATV_Status as atvs on atv.StatusNum = atvs.StatusNum" & vbCrLf

        ' Company and client are stored as key/value rows per assignment and PIDX entry. Each key
        ' is filtered into its own derived table before joining, so one instance row does not
        ' multiply.
        sql += "left join (SELECT * FROM TORTERIO_dox.OT_MT_ASSIGN_ELEMENTDATA WHERE [KEY] = 'Firma') as fasg on inslist.ASSIGN_UID = fasg.ASSIGN_UID and inslist.PIDX_UID = fasg.PIDX_UID" & vbCrLf
        sql += "left join (SELECT * FROM TORTERIO_dox.OT_MT_ASSIGN_ELEMENTDATA WHERE [KEY] = 'Auftraggeber') as aasg on inslist.ASSIGN_UID = aasg.ASSIGN_UID and inslist.PIDX_UID = aasg.PIDX_UID" & vbCrLf

        sql += "left join T_FIRMENVERWALTUNG as firma on fasg.VALUE = firma.AutoId" & vbCrLf
        sql += "left join T_FIRMENVERWALTUNG as auftr on aasg.VALUE = auftr.AutoId" & vbCrLf

        sql += "LEFT JOIN ixuser as CRUser on inslist.INS_CRUID = CRUser.Id" & vbCrLf
        ' Keeps rows whose order is not in status 700 or 999, plus rows without any order. Only
        ' active definitions valid today are kept. Missing validity bounds are replaced with
        ' 1.1.1900 and 31.12.2999, parsed with style 104 (dd.mm.yyyy).
        sql += "WHERE inslist.PIDX_HID in (" + HIDsIN + ") and (atv.StatusNum not in (700,999) or atv.StatusNum is NULL) and inslist.DEF_INACTIVE = 0 and ISNULL(inslist.GUELT_VON,convert(datetime,'1.1.1900',104)) <= GETDATE() and ISNULL(inslist.GUELT_BIS,convert(datetime,'31.12.2999',104)) >= GETDATE()"

        Return ds.RunQuery(sql)
    End Function
#End Region

#Region "DOX"

    ''' <summary>
    ''' Searches the tables of m_DOXElements in order and returns the first row whose HID matches
    ''' exactly. Returns Nothing when the cache is empty or has no such row.
    ''' </summary>
    Private Shared Function GetDOXElementRow(HID As String) As DataRow

        If m_DOXElements IsNot Nothing AndAlso m_DOXElements.Tables.Count > 0 Then
            For Each t As DataTable In m_DOXElements.Tables
                Dim Rows = t.Select("HID = '" + HID + "'")
                If Rows.Length > 0 Then
                    Return Rows(0)
                End If
            Next
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' For each assign type whose APPSPACE_UID is registered in Infrastructure.AppSpaces, loads the
    ''' elements assigned to the room. If there are any, it queues a DOXAPPSPACE entry under
    ''' RoomElementID and inserts each of those elements beneath it.
    ''' </summary>
    Private Shared Sub InsertDOXElementsByRoom(ds As TORTERIODataSource, AssignTypes As DataRow(), RoomRKVID As String, RoomElementID As Guid, rgid As Guid, Content As String)

        For Each AssignType In AssignTypes
            If DOX.Framework.Core.Infrastructure.AppSpaces.ContainsKey(AssignType("APPSPACE_UID")) Then
                Dim AppSpace = DOX.Framework.Core.Infrastructure.AppSpaces(AssignType("APPSPACE_UID"))
                Dim Elements = DOX.Framework.Core.DataElements.SelectAssignedElements(ds, AppSpace, AssignType("ID"), {RoomRKVID}, DOX.Framework.Core.DataElements.Side.AssignedToReferenceObject, True)
                If Elements.Rows.Count > 0 Then
                    ' The app-space entry is queued as soon as any assigned element exists, even
                    ' if none of them later passes the template check.
                    Dim HistId = ElementHistAddToBulk(rgid, RoomElementID, 0, AssignType("APPSPACE_UID").ToString, DBLayer.RGElementType.DOXAPPSPACE, PlugInManager.Instance.SecurityProvider.CurrentUser.ID, "", Guid.Empty, Guid.Empty)
                    ElementHistDataAddToBulk(HistId, "NAME", "Name", AssignType("APPSPACE_NAME").ToString, rgid)

                    For Each Element As DataRow In Elements.Rows
                        Dim TemplateId As Guid = Guid.Empty
                        ' An element is inserted only if m_TemplateTable has a row for its
                        ' TYPE_UID. Elements whose type has no template are skipped.
                        If m_TemplateTable IsNot Nothing AndAlso m_TemplateTable.Rows.Count > 0 Then
                            Dim TemplateRows = m_TemplateTable.Select("DOX_TYPE_UID = '" + Element("TYPE_UID").ToString + "'")
                            If TemplateRows.Length > 0 Then
                                TemplateId = TemplateRows(0)("EL_TEMPL_UID")
                            End If
                        End If
                        If TemplateId <> Guid.Empty Then
                            InsertDOXElement(ds, HistId, New HID(Element("HID").ToString), rgid, Content)
                        End If
                    Next
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns the STATE 10 PIDX rows created from this rg's templates whose HID contains the
    ''' object id followed by "-". It also returns rows linked to such an HID through one of the
    ''' given assign types. Results are sorted by HID so parents precede children.
    ''' </summary>
    Private Shared Function SelectDOXElementsForObjekt(ds As TORTERIODataSource, LiegObjID As String, AssignTypes As DataRow(), rgid As Guid, rg_typ_id As Integer) As DataTable
        Dim assignString = "("
        Dim queryParams As New List(Of DbParameter)
        For Each AssignType In AssignTypes
            ' Each assign-type ID becomes a parameter @xid0, @xid1, …. These form the "(…)" list
            ' used in the PIDX_ASSIGNS filter.
            Dim paramName As String = "@xid" & queryParams.Count
            queryParams.Add(ds.GetNewParameter(paramName, AssignType("ID").ToString))
            assignString += paramName + ","
        Next
        assignString = assignString.TrimEnd(",") + ")"
        'Sortiert nach HID wegen PIDX Hierachie
        Dim SQL As String = "SELECT pidx.*,templ.IS_PARENT,templ.HID as TEMPL_HID" & vbCrLf
        SQL += "from BGH.RG_ElementsTemp as templ" & vbCrLf
        SQL += "inner join TORTERIO_dox.PIDX as pidx on templ.EL_TEMPL_UID = pidx.REF_TEMPLATE_UID" & vbCrLf
        ' The left join marks PIDX rows that are assigned to the object. "asg.ID is not NULL"
        ' below lets such rows in even when their own HID does not contain the object id.
        SQL += "left join (SELECT * FROM TORTERIO_dox.PIDX_ASSIGNS WHERE XID in " + assignString + " AND Id2 like '%' + @rkv_id + '-%') as asg on pidx.HID = asg.id1" & vbCrLf
        SQL += "where templ.rg_id=@rgid and pidx.STATE = 10 and (pidx.hid like '%' + @rkv_id + '-%' or asg.ID is not NULL)" & vbCrLf
        SQL += "order by pidx.HID" & vbCrLf

        queryParams.Add(ds.GetNewParameter("@rgid", rgid))
        ' A "-000" suffix is removed before matching. "12-000" becomes "12", so the LIKE pattern
        ' is '%12-%'.
        queryParams.Add(ds.GetNewParameter("@rkv_id", LiegObjID.Replace("-000", "")))
        Return ds.RunQuery(SQL, queryParams.ToArray())
    End Function


    ''' <summary>
    ''' Inserts the template-based DOX elements of one object under app-space root entries,
    ''' following the template assigns of this rg's Bewertungsart. If the object has no matching
    ''' elements, only the root entries are queued.
    ''' </summary>
    Private Shared Sub InsertDOXElementsForObjekt(ds As TORTERIODataSource, LiegObjID As String, rgid As Guid, rg_typ_id As Integer, Content As String)
        'Sortiert nach HID wegen PIDX Hierachie
        Dim SQL As String = "SELECT pidx.*,templ.IS_PARENT,templ.HID as TEMPL_HID" & vbCrLf
        SQL += "from BGH.RG_ElementsTemp as templ" & vbCrLf
        SQL += "inner join TORTERIO_dox.PIDX as pidx on templ.EL_TEMPL_UID = pidx.REF_TEMPLATE_UID" & vbCrLf
        SQL += "where templ.rg_id=@rgid and pidx.hid like '%' + @rkv_id + '-%' and pidx.STATE = 10" & vbCrLf
        SQL += "order by pidx.HID" & vbCrLf

        Dim Elements = ds.RunQuery(SQL, {ds.GetNewParameter("@rgid", rgid), ds.GetNewParameter("@rkv_id", LiegObjID)})
        ' Maps APPSPACE_UID to its root history id, so several template assigns sharing an app
        ' space hang under one DOXAPPSPACE entry.
        Dim HistElementDict = New Dictionary(Of Guid, Guid)
        If Elements IsNot Nothing AndAlso Elements.Rows.Count > 0 Then
            Dim TemplateDOXAssings = SelectTemplateAssigns(ds, SelectBewertungsartByRundgangArt(ds, rg_typ_id))
            If TemplateDOXAssings IsNot Nothing AndAlso TemplateDOXAssings.Rows.Count > 0 Then
                For Each TemplateAssign As DataRow In TemplateDOXAssings.Rows
                    Dim HistId As Guid = Guid.Empty
                    If Not HistElementDict.ContainsKey(TemplateAssign("APPSPACE_UID")) Then
                        HistId = ElementHistAddToBulk(rgid, Guid.Empty, 0, TemplateAssign("APPSPACE_UID").ToString, DBLayer.RGElementType.DOXAPPSPACE, PlugInManager.Instance.SecurityProvider.CurrentUser.ID, "", Guid.Empty, Guid.Empty)
                        ElementHistDataAddToBulk(HistId, "NAME", "Name", TemplateAssign("Rootname").ToString, rgid)
                        HistElementDict.Add(TemplateAssign("APPSPACE_UID"), HistId)
                    End If
                    HistId = HistElementDict(TemplateAssign("APPSPACE_UID"))

                    Dim ElementRows As DataRow() = Nothing
                    ' XID decides which parent rows belong to a template assign. For a template
                    ' HID "A-1": Element matches only "A-1"; Children matches "A-1-2" and
                    ' "A-1-2-3"; SubTree also matches "A-1" itself and any HID starting with
                    ' "A-1", such as "A-10".
                    Select Case TemplateAssign("XID")
                        Case TemplateConfigTreeNode.TemplateAssignType.Element
                            ElementRows = Elements.Select("IS_PARENT = 1 and TEMPL_HID = '" + TemplateAssign("HID").ToString + "'", "HID")
                        Case TemplateConfigTreeNode.TemplateAssignType.Children
                            ElementRows = Elements.Select("IS_PARENT = 1 and TEMPL_HID like '" + TemplateAssign("HID").ToString + "-%'", "HID")
                        Case TemplateConfigTreeNode.TemplateAssignType.SubTree
                            ElementRows = Elements.Select("IS_PARENT = 1 and TEMPL_HID like '" + TemplateAssign("HID").ToString + "%'", "HID")
                    End Select

                    If ElementRows IsNot Nothing Then
                        For Each ElementRow As DataRow In ElementRows
                            ' InsertDOXElement returns Guid.Empty for an HID missing from
                            ' m_DOXElements. Recursion into children happens only when an id came
                            ' back.
                            Dim HIST_PID = InsertDOXElement(ds, HistId, New HID(ElementRow("HID").ToString), rgid, Content)
                            If HIST_PID <> Guid.Empty Then
                                InsertSubDOXElements(ds, HIST_PID, ElementRow, Elements, rgid, Content)
                            End If
                        Next
                    End If
                Next
            End If
        ElseIf Elements IsNot Nothing AndAlso Elements.Rows.Count = 0 Then

            Dim TemplateDOXAssings = SelectTemplateAssigns(ds, SelectBewertungsartByRundgangArt(ds, rg_typ_id))
            If TemplateDOXAssings IsNot Nothing AndAlso TemplateDOXAssings.Rows.Count > 0 Then
                For Each TemplateAssign As DataRow In TemplateDOXAssings.Rows
                    Dim HistId As Guid = Guid.Empty
                    If Not HistElementDict.ContainsKey(TemplateAssign("APPSPACE_UID")) Then
                        HistId = ElementHistAddToBulk(rgid, Guid.Empty, 0, TemplateAssign("APPSPACE_UID").ToString, DBLayer.RGElementType.DOXAPPSPACE, PlugInManager.Instance.SecurityProvider.CurrentUser.ID, "", Guid.Empty, Guid.Empty)
                        ElementHistDataAddToBulk(HistId, "NAME", "Name", TemplateAssign("Rootname").ToString, rgid)
                        HistElementDict.Add(TemplateAssign("APPSPACE_UID"), HistId)
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Recursively inserts the rows of items that sit exactly one INTEND level below parentRow and
    ''' whose HID starts with the parent HID plus "-". They are inserted in HID order, each under
    ''' HIST_PID.
    ''' </summary>
    Private Shared Sub InsertSubDOXElements(ds As TORTERIODataSource, HIST_PID As Guid, parentRow As DataRow, items As DataTable, rgid As Guid, content As String)

        ' Addition binds tighter than &, so a parent INTEND of 2 gives the filter "INTEND = 3 AND
        ' HID like 'A-1-%'" for parent HID "A-1".
        For Each Elements In items.Select("INTEND = " & parentRow("INTEND") + 1 & " AND HID like '" & parentRow("HID").ToString & "-%'", "HID")
            Dim newHIST_PID = InsertDOXElement(ds, HIST_PID, Elements("HID").ToString, rgid, content)
            If newHIST_PID <> Guid.Empty Then
                InsertSubDOXElements(ds, newHIST_PID, Elements, items, rgid, content)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Queues one history entry for an HID and returns its id, or Guid.Empty if the HID is missing
    ''' from m_DOXElements. The first occurrence becomes a DOXElem with its data rows. Later
    ''' occurrences become LINKElements pointing at the first id. Callers still recurse under that
    ''' returned id, so children appear again below a link.
    ''' </summary>
    Private Shared Function InsertDOXElement(ds As TORTERIODataSource, ParentUID As Guid, HID As HID, rgid As Guid, content As String) As Guid
        Dim HIST_PID As Guid = Guid.Empty
        Dim TypeObject As ObjectType = Nothing
        Dim ElementRow As DataRow = GetDOXElementRow(HID.ToString)

        If ElementRow IsNot Nothing Then
            If Not m_DOXElementsExisting.ContainsKey(HID.ToString) Then


                ' Uses the first registered app space whose ObjectTypes contains the element's
                ' TYPE_UID. If none has it, only the five fixed fields below are written.
                For Each AppSpace In DOX.Framework.Core.Infrastructure.AppSpaces.Values

                    If AppSpace.ObjectTypes.ContainsKey(ElementRow("TYPE_UID")) Then
                        TypeObject = AppSpace.ObjectTypes(ElementRow("TYPE_UID"))
                        Exit For
                    End If


                Next

                ' One specific TYPE_UID always gets the ElementBeurteilungPraeventivStoff frame;
                ' every other type gets the content frame passed in. REF_TEMPLATE_UID is stored as
                ' the template id.
                HIST_PID = ElementHistAddToBulk(rgid, ParentUID, ElementRow("TYPE_UID").ToString, HID.ToString, DBLayer.RGElementType.DOXElem, PlugInManager.Instance.SecurityProvider.CurrentUser.ID, If(ElementRow("TYPE_UID").ToString.ToLower = "dd3bcf1a-7294-48c6-8d4d-3b50076207a9", "/Content/ElementBeurteilungPraeventivStoff.xaml", content), New Guid(ElementRow("REF_TEMPLATE_UID").ToString), Guid.Empty)
                ' Registers the HID before its children are processed, so any repeat of this HID
                ' turns into a link.
                m_DOXElementsExisting.Add(HID.ToString, HIST_PID)
                ElementHistDataAddToBulk(HIST_PID, "NAME", "Name", ElementRow("NAME").ToString, rgid)
                ElementHistDataAddToBulk(HIST_PID, "DESCRIPTION", "Beschreibung", ElementRow("DESCRIPTION").ToString, rgid)
                ElementHistDataAddToBulk(HIST_PID, "COMMENT", "Kommentar", ElementRow("COMMENT").ToString, rgid)
                ElementHistDataAddToBulk(HIST_PID, "SERIALNR", "Seriennummer", ElementRow("SERIALNR").ToString, rgid)
                ElementHistDataAddToBulk(HIST_PID, "SERIALNR2", "Seriennummer 2", ElementRow("SERIALNR2").ToString, rgid)

                If TypeObject IsNot Nothing AndAlso TypeObject.Properties IsNot Nothing AndAlso TypeObject.Properties.Count > 0 Then
                    For Each fd As ObjectTypeFieldDefinition In TypeObject.Properties.Values
                        ' The five fixed fields were already written above. The case-insensitive
                        ' check keeps them from being added twice.
                        If Not {"NAME", "DESCRIPTION", "COMMENT", "SERIALNR", "SERIALNR2"}.Contains(fd.Name.ToUpper) Then
                            Dim value As String = ElementRow(fd.Name).ToString
                            ' Empty property values are not stored as data rows.
                            If value <> String.Empty Then
                                ElementHistDataAddToBulk(HIST_PID, fd.Name, fd.DisplayName, value, rgid)
                            End If
                        End If
                    Next
                End If


                ' Stamps every MT row of this HID with the new history id and the rg id, so those
                ' rows can later be tied to this entry. AcceptChanges then marks them unchanged.
                If m_MTTable IsNot Nothing AndAlso m_MTTable.Rows.Count > 0 Then
                    Dim MTRows = m_MTTable.Select("PIDX_HID = '" + HID.ToString + "'")
                    If MTRows.Length > 0 Then
                        For Each MTRow As DataRow In MTRows
                            MTRow("RG_EL_HIST_ID") = HIST_PID
                            MTRow("RG_ID") = rgid
                        Next
                        m_MTTable.AcceptChanges()
                    End If
                End If

            Else
                ' The last argument is the history id of the first occurrence, which the link
                ' refers to. No data rows or MT stamping happen for a link.
                HIST_PID = ElementHistAddToBulk(rgid, ParentUID, ElementRow("TYPE_UID").ToString, HID.ToString, DBLayer.RGElementType.LINKElement, PlugInManager.Instance.SecurityProvider.CurrentUser.ID, If(ElementRow("TYPE_UID").ToString.ToLower = "dd3bcf1a-7294-48c6-8d4d-3b50076207a9", "/Content/ElementBeurteilungPraeventivStoff.xaml", content), New Guid(ElementRow("REF_TEMPLATE_UID").ToString), m_DOXElementsExisting(HID.ToString))
            End If

        End If

        Return HIST_PID

    End Function

#End Region

    ''' <summary>
    ''' Unlike the bulk helpers, this writes one history row straight away through
    ''' InsertUpateManager. It returns the freshly generated RG_EL_HIST_ID.
    ''' </summary>
    Public Shared Function InsertElementHist(ByVal ds As TORTERIODataSource, ByVal rgId As Guid, ByVal parentId As Guid, ByVal elTyp As String, ByVal elId As String, ByVal elTypId As RGElementType, ByVal cruid As Integer, Optional contentFrame As String = "") As Guid
        Dim elementId As Guid = Guid.NewGuid
        Dim manager As TORTERIO.BLL.InsertUpateManager = New TORTERIO.BLL.InsertUpateManager(ds, PrepareSql("@schema.@table", Table_ELEMENTE_HISTORIE))
        manager.AddDataParameter("RG_ID", rgId)
        ' With an empty parentId the RG_EL_HIST_PID column is left out of the insert, making the
        ' entry a root.
        If parentId <> Guid.Empty Then
            manager.AddDataParameter("RG_EL_HIST_PID", parentId)
        End If
        manager.AddDataParameter("RG_EL_HIST_ID", elementId)
        manager.AddDataParameter("EL_TYP", elTyp)
        manager.AddDataParameter("EL_ID", elId)
        manager.AddDataParameter("EL_TYP_ID", elTypId)
        manager.AddDataParameter("CRUID", cruid)
        manager.AddDataParameter("CRDAT", Now)
        manager.AddDataParameter("CONTENT_FRAME", contentFrame)
        ' New entries start as not evaluated, stamped with the local time of the insert.
        manager.AddDataParameter("BEWERTET", False)
        manager.PerformInsert()
        Return elementId
    End Function

End Class
