' Declares the round-related enums, fixed data names and SQL helpers of the DBLayer partial class,
' covering element types, round and section states, assignment IDs and config keys.
' WriteNewElementToDOX reads elements created during a round from the element history and inserts
' them into DOX. It records each new HID in a parent mapping so that later children in the same
' round attach beneath it. The assignment, config, Anlagen-list, employee/month and order helpers
' each build SQL text, pass table names to PrepareSql where placeholders are used, and return a
' DataTable or a scalar. The image helpers memoize results in shared dictionaries, so repeated
' lookups reuse earlier database reads.
Option Strict Off

Imports System.Data.Common
Imports System.Text
Imports TORTERIO.BLL
Imports TORTERIO.XMLStructure
Imports DOX.Framework.Core
Imports TORTERIO.PlugInLib
Imports TORTERIO.LogHandler
Imports System.Windows.Media.Imaging


''' <summary>
'''SQL-Layer "BEH"
''' </summary>
Partial Public Class DBLayer

    ''' <summary>
    ''' Enumeration der verschiedenen RGElementTypen, die als Typ_ID 20 in der DB hinterlegt werden
    ''' </summary>
    Public Enum RGElementType
        ''' <summary>angelegtes RKV-Element</summary>
        RKVElem = 10

        ''' <summary>FM-System Klasse</summary>
        FMSClass = 20
        ''' <summary>angelegtes DOX-Element (Ortsbegehung)</summary>
        DOXElem = 30
        ''' <summary>angelegtes DOXMT-Element</summary>
        DOXMT = 40
        ''' <summary>Nummernkreis/Appspace</summary>
        DOXAPPSPACE = 50
        ''' <summary>Link zu einem Element</summary>
        LINKElement = 100
        ''' <summary>kopierte Elemente des Flächenkatalogs</summary>
        FLKatMain = 160
        ''' <summary>
        ''' FLKat is 150 and sits below FLKatMain (160), so the numeric order of these members
        ''' differs from their declaration order.
        ''' </summary>
        FLKat = 150
        ''' <summary>angelegtes Begehungselement - nicht relevant</summary>
        Org = 200
    End Enum

    ''' <summary>
    ''' Enumeration der Bewertungsarten
    ''' </summary>
    Public Enum Bewertungsarten
        ''' <summary>Bewertung nach B 1300</summary>
        B1300 = 3
    End Enum

    ''' <summary>
    ''' Enumeration der möglichen Rundgang-Statuse
    ''' </summary>
    Public Enum RGStates
        ''' <summary>Status liegt nicht vor/nicht vergeben</summary>
        None = 10
        ''' <summary>angelegte Elemente hinzugefügt</summary>
        ElementsAdded = 20
        ''' <summary>in der Bearbeitung</summary>
        CheckedOut = 30
        ''' <summary>
        ''' OnlineEditing (35) falls between CheckedOut (30) and CheckedIn (40), so a numeric
        ''' comparison of states puts it after checkout and before check-in.
        ''' </summary>
        OnlineEditing = 35
        ''' <summary>abgeschlossen</summary>
        CheckedIn = 40
        Closed = 50
        ''' <summary>gelöscht</summary>
        Deleted = 60
    End Enum

    ''' <summary>
    ''' Enumeration der möglichen Rundgang Abschnitts-Statuse
    ''' </summary>
    Public Enum RGAbschnStates
        ''' <summary>Status liegt nicht vor/nicht vergeben</summary>
        None = 10
        ''' <summary>Abschnitt geschlossen und Export in Online-DB möglich</summary>
        Closed = 20
    End Enum

    ''' <summary>
    ''' Enumeration der Organisationsknotenarten
    ''' </summary>
    Public Enum OrgNodeTypes
        ''' <summary>Flächen</summary>
        Flaechen = 10
    End Enum

    ''' <summary>
    ''' Sammlung der festen Namen für die Daten Tabelle
    ''' </summary>
    Public Structure FixedDataNames
        ''' <summary>DataName für Bild in DOX</summary>
        Public Const DOXIMAGE As String = "DOXIMAGE"
        ''' <summary>DataName für Icon</summary>
        Public Const ICON As String = "ICON"
        ''' <summary>DataName für Icon-ID</summary>
        Public Const ICON_ID As String = "ICON_ID"

        ''' <summary>
        ''' A Visual Basic Structure must declare at least one instance member, and constants do not
        ''' count, so this private field lets a structure that otherwise holds only constants
        ''' compile.
        ''' </summary>
        Private Reserved As Integer
    End Structure

    Public Enum FmsClass
        Lieg = 2
        Obj = 3
        Plan = 4
    End Enum

    ''' <summary>
    ''' Enumeration aller Zuweisungsobjekte
    ''' </summary>
    Public Enum AssignXIDs
        ''' <summary>
        ''' Passed as the XID column by InsertAssign and used as a filter by SelectAssigns, so both
        ''' sides must use the same member.
        ''' </summary>
        PruefungToElement = 10
    End Enum

    ''' <summary>
    ''' Table name handed to PrepareSql by the order (Auftrag) queries further down.
    ''' </summary>
    Private Const Table_Auftrag As String = "QRR_Auftrag"

    ''' <summary>
    ''' For the round RG_ID, creates a DOX element for every history element the query returns,
    ''' named "(description) name", and links it under a parent HID. Failures per element are logged
    ''' rather than thrown, so the loop continues with the next row.
    ''' </summary>
    Public Shared Sub WriteNewElementToDOX(ds As TORTERIODataSource, ByVal RG_ID As Guid, ByVal userId As Integer)

        Dim sql = ""
        sql += "select hist.RG_EL_HIST_ID, hist.EL_ID as PIDX_UID, hist.EL_TYP as PIDX_TYPE_UID, histpar.EL_ID as ParentHID, hist.EL_TEMPL_UID" + vbNewLine
        sql += "from [BGH].RG_ELEMENTE_HISTORIE as hist" + vbNewLine
        sql += "left join [BGH].RG_ELEMENTE_HISTORIE as histpar on hist.RG_EL_HIST_PID = histpar.RG_EL_HIST_ID " + vbNewLine
        ' EL_TYP_ID 30 matches RGElementType.DOXElem, and CRUID 0 together with IS_DELETED 0
        ' restricts the query to undeleted elements created with creator ID 0.
        sql += "where hist.CRUID = 0 and hist.EL_TYP_ID = 30 and ISNULL(hist.IS_DELETED,0) = 0 and hist.RG_ID = @rg_id " + vbNewLine
        ' Ordering by creation time means a parent is normally processed before its children, so
        ' its new HID is already in dicParentMapping when a child refers to it.
        sql += "order by hist.create_timestamp" + vbNewLine

        Dim valueTable = ds.RunQuery(sql, New DbParameter() {ds.GetNewParameter("@rg_id", RG_ID)})

        ' The round's BESCHREIBUNG becomes the name prefix; Rows(0) requires that the round row
        ' exists.
        Dim bgID = SelectRundgang(ds, RG_ID).Rows(0)("BESCHREIBUNG")

        If (Not valueTable Is Nothing) Then
            If (valueTable.Rows.Count > 0) Then
                ' Maps a history element's EL_ID to the new DOX HID it received, so later rows
                ' whose ParentHID is that EL_ID are placed under it.
                Dim dicParentMapping As New Dictionary(Of Guid, String)

                For Each tRow As DataRow In valueTable.Rows

                    Dim histID As Guid = New Guid(tRow("PIDX_UID").ToString)

                    Dim parentHistID As Guid = Nothing
                    Dim parentHID As String = ""
                    Dim parentNewHID As String = ""


                    ' A ParentHID that is not a Guid is taken as an existing DOX HID. A Guid is
                    ' either resolved through the mapping, or, failing that, the round's OBJID
                    ' element data is looked up by RKV ID and its first element's HID is used.
                    If Not Guid.TryParse(tRow("ParentHID").ToString, parentHistID) Then
                        parentHID = tRow("ParentHID").ToString
                    Else
                        If dicParentMapping.ContainsKey(parentHistID) Then
                            parentHID = dicParentMapping.Item(parentHistID)
                        Else
                            Dim parentRKVID = SelectElementDaten(Of String)(ds, RG_ID, "OBJID")
                            Dim parentRows = DOX.Framework.Core.DataElements.SelectElementsByRKV_ID(ds, parentRKVID)
                            If Not parentRows Is Nothing AndAlso parentRows.Rows.Count > 0 Then
                                parentHID = parentRows.Rows(0)("HID")
                            Else
                                ' parentHID stays empty here, so no app space will normally accept
                                ' it and the "could not be created" warning below follows.
                                TORTERIO.LogHandler.ShowWarn(GetType(DBLayer), "Ein Grundelement welches während eines Rundganges angelegt wurde konnte keinem Bereich zugewiesen werden.", Nothing)
                            End If
                        End If
                    End If

                    Dim typeID = tRow("PIDX_TYPE_UID")

                    Dim detailRow = SelectGeraeteByElementID(ds, tRow("RG_EL_HIST_ID"))

                    If Not detailRow Is Nothing Then
                        For Each appSpace In DOX.Framework.Core.Infrastructure.AppSpaces.Values
                            ' Only the first app space that has the parent HID assigned and knows
                            ' the element's type is used; the Exit For at the end stops the
                            ' search.
                            If appSpace.SecurityProvider.IsHidAssigned(parentHID) AndAlso appSpace.ObjectTypes.ContainsKey(Guid.Parse(typeID)) Then
                                Dim objecttype = appSpace.ObjectTypes.Item(Guid.Parse(typeID))

                                ' New HID is the parent HID plus "-" and eight random characters,
                                ' e.g. "A1-B2" becomes "A1-B2-xY3k+9Qa".
                                parentNewHID = parentHID + "-" + GetRandomHID(8)
                                ' Dictionary.Add throws if the same EL_ID appears twice in the
                                ' result set.
                                dicParentMapping.Add(histID, parentNewHID)

                                If parentNewHID = String.Empty Then
                                    Exit For
                                End If

                                ' Creates the element with state flag 1, uses the history EL_ID as
                                ' its UID and stores it in the object type's table.
                                Dim newRow = DOX.Framework.Core.DataElements.InsertElement(ds,
                                                                                           parentNewHID,
                                                                                           objecttype.TypeId,
                                                                                           "(" & bgID & ") " & detailRow.Rows(0)("NAME").ToString,
                                                                                           String.Empty, String.Empty, String.Empty, 1, False,
                                                                                           histID, objecttype.TableName, userId)
                                ' Copies the history's template UID onto the newly inserted PIDX
                                ' row, identified by the first value returned from InsertElement.
                                ds.ExcecuteNonQuery("UPDATE TORTERIO_DOX.PIDX SET REF_TEMPLATE_UID = @templuid WHERE UID = @uid",
                                                    New DbParameter() {
                                                        ds.GetNewParameter("@uid", newRow(0)),
                                                        ds.GetNewParameter("@templuid", tRow("EL_TEMPL_UID").ToString())
                                                    })

                                ' Marks the new entry as ChangeAdd for the acting user.
                                DOX.Framework.Core.DataElements.UpdateElementState(ds, newRow(0), DOX.Framework.Core.PIDXEntryState.ChangeAdd, userId)
                                Exit For
                            End If
                        Next

                        ' Still empty only when no app space accepted the parent and type, so no
                        ' element was inserted for this row.
                        If parentNewHID = String.Empty Then
                            Dim msg = "Ein Grundelement welches während eines Rundganges angelegt wurde konnte nicht erstellt werden." & vbCrLf
                            msg += "Name: " + detailRow.Rows(0)("NAME").ToString

                            TORTERIO.LogHandler.ShowWarn(GetType(DBLayer),
                                                    msg, Nothing)
                        End If
                    Else
                        ' SelectGeraeteByElementID returned Nothing for this history ID, so no
                        ' name or details are available and the row is skipped.
                        TORTERIO.LogHandler.ShowError(GetType(DBLayer),
                                                 "Ein Grundelement welches während eines Rundganges angelegt wurde konnte nicht gefunden werden." & vbCrLf & "ID: " + tRow("RG_EL_HIST_ID").ToString, Nothing)
                    End If
                Next


            End If
        End If


    End Sub

    ''' <summary>
    ''' Shared by all callers; the SyncLock in GetRandomHID serialises access because System.Random
    ''' is not thread-safe.
    ''' </summary>
    Private Shared ReadOnly HidRandom As New Random()

    ''' <summary>
    ''' Returns length Base64 characters, which may include "+" and "/".
    ''' </summary>
    Private Shared Function GetRandomHID(ByVal length As Integer) As String
        ' In Visual Basic the bound is the upper index, so this allocates length + 1 bytes; for
        ' length 8 that is 9 bytes.
        Dim data(length) As Byte
        SyncLock HidRandom
            For i As Integer = 0 To data.Length - 1
                ' NextDouble is below 1, so the product stays below 255; CByte rounds it to a
                ' byte.
                data(i) = CByte(HidRandom.NextDouble() * 255)
            Next
        End SyncLock
        ' 9 bytes encode to 12 Base64 characters, of which the first 8 are kept; with length + 1
        ' bytes the encoding is always at least length characters long.
        Return System.Convert.ToBase64String(data).Substring(0, length)
    End Function

#Region "Zuweisungen Prüfungen"

    ''' <summary>
    ''' Inserts an active assignment (STATUSNUM 10) between id1 and id2 for a round. DeleteAssign
    ''' and SelectAssigns rely on the same status values.
    ''' </summary>
    Public Shared Sub InsertAssign(ds As TORTERIODataSource, assignUid As Guid, rgId As Guid, xid As AssignXIDs, id1 As String, id2 As String, assignType As Guid?)
        Dim sql As String = ""
        sql = "INSERT INTO @schema.@table (ASSIGN_UID,RG_ID,XID,ID1,ID2,ASSIGN_TYPE,STATUSNUM,CRUID,CRDAT,CHUID,CHDAT)" & vbNewLine
        sql &= "VALUES (@assignuid,@rgid,@xid,@id1,@id2,@assignType,@statusnum,@cruid,@crdat,@chuid,@chdat)" & vbNewLine
        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@assignuid", assignUid))
        params.Add(ds.GetNewParameter("@rgid", rgId))
        params.Add(ds.GetNewParameter("@xid", xid))
        ' In Visual Basic, Nothing compares equal to String.Empty, so both Nothing and "" are
        ' stored as NULL.
        params.Add(ds.GetNewParameter("@id1", If(id1 = String.Empty, DBNull.Value, CType(id1, Object))))
        params.Add(ds.GetNewParameter("@id2", If(id2 = String.Empty, DBNull.Value, CType(id2, Object))))
        ' A missing assignment type is stored as NULL instead of a default Guid.
        params.Add(ds.GetNewParameter("@assignType", If(assignType.HasValue, CType(assignType, Object), DBNull.Value)))
        ' 10 marks the row active; creator and changer IDs are fixed to 0 and both timestamps take
        ' the current local time.
        params.Add(ds.GetNewParameter("@statusnum", 10))
        params.Add(ds.GetNewParameter("@cruid", 0))
        params.Add(ds.GetNewParameter("@crdat", Date.Now))
        params.Add(ds.GetNewParameter("@chuid", 0))
        params.Add(ds.GetNewParameter("@chdat", Date.Now))
        ds.ExcecuteNonQuery(PrepareSql(sql, "RG_ASSIGN"), params.ToArray)
    End Sub

    Public Shared Sub DeleteAssign(ds As TORTERIODataSource, assignUid As Guid)
        Dim sql As String = ""
        ' Soft delete: the row stays in the table, but STATUSNUM 20 excludes it from
        ' SelectAssigns, which reads only status 10.
        sql = "UPDATE @schema.@table SET STATUSNUM = @statusnum WHERE ASSIGN_UID=@assignuid"
        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@assignuid", assignUid))
        params.Add(ds.GetNewParameter("@statusnum", 20))
        ds.ExcecuteNonQuery(PrepareSql(sql, "RG_ASSIGN"), params.ToArray)
    End Sub

    ''' <summary>
    ''' Returns active assignments of the given XID for a round; empty or Nothing id1 and id2 leave
    ''' that column unfiltered.
    ''' </summary>
    Public Shared Function SelectAssigns(ds As TORTERIODataSource, xid As AssignXIDs, rgId As Guid?, id1 As String, id2 As String) As DataTable
        Dim sql = "SELECT asg.* from @schema.@table0 as asg" + vbNewLine +
            "WHERE asg.STATUSNUM=10 AND asg.xid = @xid AND RG_ID=@rgid " + vbNewLine

        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@xid", xid))
        params.Add(ds.GetNewParameter("@rgid", rgId))
        ' Each optional filter appends its own condition and parameter together, so the SQL text
        ' and parameter list stay in step.
        If id1 <> String.Empty Then
            sql += " AND ID1=@id1 "
            params.Add(ds.GetNewParameter("@id1", id1))
        End If
        If id2 <> String.Empty Then
            sql += " AND ID2=@id2 "
            params.Add(ds.GetNewParameter("@id2", id2))
        End If

        ' Two table names are passed, but only the @table0 placeholder appears in the query text.
        Return ds.RunQuery(PrepareSql(sql, "RG_ASSIGN", "RG_TYP_PRUEFUNGEN_ASSIGNS"), params.ToArray)
    End Function
#End Region

#Region "RG_CONFIG"
    Public Enum ConfigKeys
        ''' <summary>Anzeige der Verantwortlichkeiten am Maßnahmentermin</summary>
        MassnahmeVerantwortlicher = 10
        Language = 20
        UseSkalaTextForAbweichungen = 30
        Auftraglink = 40
    End Enum

    ''' <summary>
    ''' Reads one configuration value for a round type and key from RG_CONFIG.
    ''' </summary>
    Public Shared Function SelectConfig(ds As TORTERIODataSource, configKey As ConfigKeys, rgTypId As Integer) As String
        Dim sql As String
        ' COALESCE turns a NULL CONFIG_VALUE into an empty string, so a row that exists never
        ' yields DBNull.
        sql = "SELECT COALESCE(CONFIG_VALUE,'') FROM @schema.@table WHERE RG_TYP_ID = @rgtyp AND CONFIG_KEY = @confkey"
        Return CType(ds.GetValue(PrepareSql(sql, "RG_CONFIG"), New DbParameter() {ds.GetNewParameter("@rgtyp", rgTypId), ds.GetNewParameter("@confkey", configKey)}), String)
    End Function
#End Region

#Region "ANLAGEN_LISTEN_2DO"

    ''' <summary>
    ''' Holt für einen bestimmten Ort eine Liste mit allen untergeordneten Objekten (HID)
    ''' </summary>
    ''' <param name="AppSpace">Name des AppSpaces</param>
    Public Shared Function SelectAnlagenliste(ds As TORTERIODataSource, AppSpace As String) As DataTable

        Dim sql As String

        ' Closing brackets in the app-space name are doubled so the name stays inside the
        ' bracket-quoted identifier; the view is queried only if it exists.
        If AppSpace <> String.Empty AndAlso FMCommon.ExistsDbObject(ds, "[TORTERIO_DOX].[BGHRootHIDs_@Appspace]".Replace("@Appspace", AppSpace.Replace("]", "]]"))) Then

            sql = "SELECT * from [TORTERIO_DOX].[BGHRootHIDs_@Appspace] as root" & vbNewLine

            Dim tr = ds.RunQuery(sql.Replace("@Appspace", AppSpace.Replace("]", "]]")))

            ' A column named "Name;Caption" is split so the part before the semicolon becomes the
            ' column name and the part after becomes the caption; for example "HID;Anlage" becomes
            ' column HID with caption Anlage.
            For Each tc As DataColumn In tr.Columns
                If tc.ColumnName.Contains(";") Then
                    Dim names = tc.ColumnName.Split(";")

                    ' Only the first two parts are used; any text after a second semicolon is
                    ' dropped.
                    tc.ColumnName = names(0)
                    tc.Caption = names(1)
                End If
            Next

            ' Commits the table so its rows report no pending changes to the caller.
            tr.AcceptChanges()

            Return tr

        Else
            ' Returned for an empty app-space name or a missing view, so callers must handle
            ' Nothing.
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Reads any view in TORTERIO_DOX by name and returns Nothing when the name is empty or the
    ''' view does not exist; columns are renamed from "Name;Caption" the same way as in
    ''' SelectAnlagenliste.
    ''' </summary>
    Public Shared Function SelectAnlagenlisteView(ds As TORTERIODataSource, viewName As String) As DataTable

        Dim sql As String

        ' The same escaping and existence check as SelectAnlagenliste, applied to any view in
        ' TORTERIO_DOX.
        If viewName <> String.Empty AndAlso FMCommon.ExistsDbObject(ds, "[TORTERIO_DOX].[@viewname]".Replace("@viewname", viewName.Replace("]", "]]"))) Then

            sql = "SELECT * from [TORTERIO_DOX].[@viewname] as root" & vbNewLine

            Dim tr = ds.RunQuery(sql.Replace("@viewname", viewName.Replace("]", "]]")))

            For Each tc As DataColumn In tr.Columns
                If tc.ColumnName.Contains(";") Then
                    Dim names = tc.ColumnName.Split(";")

                    tc.ColumnName = names(0)
                    tc.Caption = names(1)
                End If
            Next

            tr.AcceptChanges()

            Return tr

        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Returns the RG_CONFIG rows for a round type stored under CONFIG_KEY 999, a key that has no
    ''' member in ConfigKeys.
    ''' </summary>
    Public Shared Function GetColumnsToHide(ds As TORTERIODataSource, bg_typ_id As String) As DataTable

        Dim sql As String = "select * from @schema.@table where RG_TYP_ID = @rgtyp and CONFIG_KEY = 999"

        ' A Nothing type ID is sent as an empty string instead of NULL.
        Return ds.RunQuery(PrepareSql(sql, "RG_CONFIG"), New DbParameter() {ds.GetNewParameter("@rgtyp", If(bg_typ_id, String.Empty))})

    End Function

    Public Shared Function SelectAnlagenListTypes(ds As TORTERIODataSource) As DataTable

        ' Returns the view names that carry the BGHRootHIDs_ prefix SelectAnlagenliste builds from
        ' an app-space name.
        Dim sql As String = "SELECT name from sys.views where name like 'BGHRootHIDs_%'"

        Return ds.RunQuery(sql)

    End Function

#End Region

#Region "RAPPORTMITARBEITER"
    ''' <summary>
    ''' Holt die Mitarbeiter des angegebenen Jahres die mind. einen Rundgang erfasst haben
    ''' </summary>
    Public Shared Function GetMitarbeiter(ds As TORTERIODataSource, astJahr As Integer) As DataTable
        ' Lists each user who created at least one round in the given year, with a constant
        ' Checked column of 0.
        Dim qry As String = "select distinct CRUID, usr.Name, 0 as Checked from [BGH].RG rg
							  inner join ixUser usr on rg.CRUID=usr.Id
								where year(rg.crdat) = @astJahr
							  order by usr.Name"

        Return ds.RunQuery(qry, New DbParameter() {ds.GetNewParameter("@astJahr", astJahr)})
    End Function

    Public Shared Function GetMonth(ds As TORTERIODataSource) As DataTable
        ' Builds one "year/month" string per round start month, padding the month to two digits
        ' ("3" becomes "03"), so the descending text sort is also chronological.
        Dim qry As String = "select distinct convert(nvarchar(4),year(beginn_Dt)) + '/' + right('00' + convert(nvarchar(2), MONTH(beginn_Dt)),2) as Date, convert(nvarchar(4), year(beginn_dt)) as year, right('00' + convert(nvarchar(2), MONTH(beginn_dt)),2) as month,  0 as Checked
							  from [BGH].RG rg
							  order by convert(nvarchar(4),year(beginn_Dt)) + '/' + right('00' + convert(nvarchar(2), MONTH(beginn_Dt)),2) desc"

        Return ds.RunQuery(qry)
    End Function

#End Region

#Region "Aufträge"
    ''' <summary>
    ''' Returns orders for one element HID within one round; the round ID is sent as text.
    ''' </summary>
    Public Shared Function GetAuftraegeByRGID(ds As TORTERIODataSource, element_HID As String, rgid As Guid) As DataTable
        Dim sql = "SELECT * FROM @schema.@table WHERE HID=@HID and RG_ID=@RGID"
        sql = PrepareSql(sql, Table_Auftrag)

        ' Both values are bound as parameters, so the HID is not inserted into the SQL text.
        Dim auftragTable = ds.RunQuery(sql, New DbParameter() {ds.GetNewParameter("@HID", element_HID), ds.GetNewParameter("@RGID", rgid.ToString())})

        Return auftragTable

    End Function
    ''' <summary>
    ''' Chooses between two order queries depending on how many rounds exist.
    ''' </summary>
    Public Shared Function GetAllAuftraege(ds As TORTERIODataSource, rgid As Guid) As DataTable
        Dim sql As String = "Select * from @schema.@table"
        ' Loads every round row only to count them.
        Dim rundgang_anz = ds.RunQuery(PrepareSql(sql, Table_Rundgang))
        ' With more than two rounds, only orders of the given round and of the round returned by
        ' SelectPreviousRundgangID are read.
        If rundgang_anz.Rows.Count > 2 Then
            Dim rgid_previous = SelectPreviousRundgangID(ds, rgid)
            sql = "Select * from @schema.@table WHERE RG_ID = @RGID or RG_ID = @RGIDprevious"
            Return ds.RunQuery(PrepareSql(sql, Table_Auftrag), New DbParameter() {ds.GetNewParameter("@RGID", rgid.ToString()), ds.GetNewParameter("@RGIDprevious", rgid_previous.ToString())})
        ElseIf rundgang_anz.Rows.Count <= 2 Then
            ' With two rounds or fewer, all orders belonging to any existing round are returned.
            sql = "Select * from @schema.@table0 WHERE RG_ID in (Select RG_ID from @schema.@table1)"
            Return ds.RunQuery(PrepareSql(sql, Table_Auftrag, Table_Rundgang))
        Else : Return Nothing
        End If
    End Function

#End Region

#Region "Bilder holen"

    ''' <summary>
    ''' Returns the icon for a type UID through two shared caches: one mapping the type to its icon
    ''' ID and one holding the finished bitmap per type.
    ''' </summary>
    Public Shared Function SelectDoxImageFromType(ds As TORTERIODataSource, typeUid As Guid) As BitmapImage
        If DoxImageFromTypeCache Is Nothing Then
            DoxImageFromTypeCache = New Dictionary(Of Guid, BitmapImage)
        End If

        ' The type-to-icon map is filled only on first use from all ICON_ID element data; data
        ' added later is not picked up until the cache is reset.
        If DoxImageFromTypeGuidCache Is Nothing Then
            DoxImageFromTypeGuidCache = New Dictionary(Of Guid, Guid?)

            Dim table = SelectElementDaten(ds, FixedDataNames.ICON_ID)
            If Not table Is Nothing AndAlso table.Rows.Count > 0 Then

                For Each row In table.Rows
                    ' Keys come from RG_EL_HIST_ID; if a key repeats, the first row wins.
                    If Not DoxImageFromTypeGuidCache.ContainsKey(row("RG_EL_HIST_ID")) Then
                        DoxImageFromTypeGuidCache.Add(row("RG_EL_HIST_ID"), New Guid(row("EL_DATEN_WERT").ToString))
                    End If
                Next

            End If

        End If

        ' A cached Nothing is also returned here, so a type without an icon is not looked up
        ' again.
        If DoxImageFromTypeCache.ContainsKey(typeUid) Then
            Return DoxImageFromTypeCache.Item(typeUid)
        Else
            Dim imageId As Guid? = Nothing

            If DoxImageFromTypeGuidCache.ContainsKey(typeUid) Then
                imageId = DoxImageFromTypeGuidCache.Item(typeUid)
            End If


            If imageId.HasValue Then
                DoxImageFromTypeCache.Add(typeUid, DBLayer.SelectDoxImage(ds, imageId.Value))
            Else
                ' Caches the miss as Nothing, and the next line returns it.
                DoxImageFromTypeCache.Add(typeUid, Nothing)
            End If

            Return DoxImageFromTypeCache.Item(typeUid)
        End If
    End Function

    ''' <summary>
    ''' Parses the stored ICON_ID text of the type; New Guid throws on text that is not a valid
    ''' Guid.
    ''' </summary>
    Public Shared Function SelectDoxImageId(ds As TORTERIODataSource, typeUid As Guid) As Guid?
        Dim strImageId = SelectElementDaten(Of String)(ds, typeUid, DBLayer.FixedDataNames.ICON_ID)
        ' imageId is a non-nullable Guid, so the returned Nullable always has a value.
        Dim imageId As Guid = If(strImageId = String.Empty, Nothing, New Guid(strImageId))

        Return imageId
    End Function

    ''' <summary>
    ''' Loads the DOXIMAGE element data as Base64, decodes it with ImageFromBuffer and caches the
    ''' bitmap per image ID.
    ''' </summary>
    Public Shared Function SelectDoxImage(ds As TORTERIODataSource, imageId As Guid) As BitmapImage

        If m_DoxImageCache Is Nothing Then
            m_DoxImageCache = New Dictionary(Of Guid, BitmapImage)
        End If

        If Not m_DoxImageCache.ContainsKey(imageId) Then
            Dim imageData = SelectElementDaten(Of String)(ds, imageId, DBLayer.FixedDataNames.DOXIMAGE)
            Dim image As BitmapImage = Nothing
            ' Only images with data are cached, so an ID without data is queried again on every
            ' call.
            If imageData <> String.Empty Then
                image = ImageFromBuffer(Convert.FromBase64String(imageData))
                m_DoxImageCache.Add(imageId, image)
            End If
        End If

        ' The second lookup covers both a cache hit and an image just added, and returns Nothing
        ' for an ID without data.
        If m_DoxImageCache.ContainsKey(imageId) Then
            Return m_DoxImageCache.Item(imageId)
        Else
            Return Nothing
        End If
    End Function

#End Region


End Class
