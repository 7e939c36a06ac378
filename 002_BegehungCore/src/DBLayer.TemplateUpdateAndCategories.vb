Imports TORTERIO.XMLStructure
Imports System.Data.Common

Imports DOX.Framework.Core

Partial Public Class DBLayer

    Public Shared Sub UpdateTemplates(Rundgangsart As Integer, rgid As Guid)
        ' Adds every PIDX node below an assigned HID as an active, non-parent template element,
        ' for assignments with XID of at least 120. The pattern HID + '-%' matches descendants
        ' only: an assigned 'A-1' matches 'A-1-3' and 'A-1-3-2' but neither 'A-1' itself nor
        ' 'A-10'. The left join with the IS NULL test skips pairs that already exist, so repeated
        ' runs add only new nodes.
        Dim sql As String = "insert into BGH.RG_TYP_TEMPLATE_ELEMENTS (RG_BEWERTUNGSART_ID, HID, IS_PARENT, IS_ACTIVE)" & vbNewLine
        sql += "Select asg.RG_BEWERTUNGSART_ID,pidx.HID,0,1" & vbNewLine
        sql += "from BGH.RG_TYP_TEMPLATE_ASSIGNS As asg" & vbNewLine
        sql += "inner join torterio_dox.PIDX As pidx On pidx.HID Like asg.HID + '-%'" & vbNewLine
        sql += "left join BGH.RG_TYP_TEMPLATE_ELEMENTS as templel on pidx.HID = templel.HID and asg.RG_BEWERTUNGSART_ID=templel.RG_BEWERTUNGSART_ID" & vbNewLine
        sql += "where  asg.XID>=120" & vbNewLine
        sql += "and templel.HID is NULL" & vbNewLine
        DataSource.ExcecuteNonQuery(sql)

        ' Clears this round's earlier rows so the insert below does not duplicate them.
        DataSource.ExcecuteNonQuery("DELETE FROM BGH.RG_ElementsTemp WHERE RG_ID = @rgid", {DataSource.GetNewParameter("@rgid", rgid.ToString)})

        ' Pivots each element's scale texts into columns, naming each one 'TEXT_' + skala.SORT, so
        ' SORT '030' lands in TEXT_030. Texts whose name is not in the IN list are dropped, and
        ' min keeps one text per column. "select @rgid, *" relies on the pivot's column order: the
        ' non-pivoted columns come first in source order, so types.DESCRIPTION fills Tooltip,
        ' followed by TEXT_010 to TEXT_100.
        Dim p As String = "INSERT INTO BGH.RG_ElementsTemp ([RG_ID],[EL_TEMPL_UID],[DOX_TYPE_UID],[intend],[HID],[NAME],[BEURTEILUNG],[IS_PARENT],Tooltip,[TEXT_010],[TEXT_020],[TEXT_030],[TEXT_040],[TEXT_050],[TEXT_060],[TEXT_070],[TEXT_080],[TEXT_090],[TEXT_100])" & vbNewLine
        p += "select @rgid, *" & vbNewLine
        p += "from (" & vbNewLine
        p += vbTab & "select pidx.uid,pidx.TYPE_UID,pidx.intend,elem.HID,pidx.NAME,elem.BEURTEILUNG,elem.IS_PARENT,'TEXT_' + skala.SORT as TEXTNAME, ISNULL(ts.[TEXT],'') as TEXT,types.DESCRIPTION" & vbNewLine
        p += vbTab & "from BGH.RG_BEWERTUNGSART as bwa" & vbNewLine
        p += vbTab & "inner join BGH.RG_TYP as rgtyp on bwa.RG_BEWERTUNGSART_ID = rgtyp.RG_BEWERTUNGSART_ID" & vbNewLine
        p += vbTab & "left join BGH.RG_TYP_TEMPLATE_ELEMENTS as elem on bwa.RG_BEWERTUNGSART_ID = elem.RG_BEWERTUNGSART_ID" & vbNewLine
        p += vbTab & "inner join TORTERIO_dox.PIDX as pidx on elem.HID = pidx.HID" & vbNewLine
        p += " inner join TORTERIO_DOX.TYPES as types on pidx.TYPE_UID = types.TYPE_UID" & vbNewLine
        p += vbTab & "left join BGH.RG_TYP_TEMPLATE_SKALA_TEXT as ts on elem.RG_BEWERTUNGSART_ID = ts.RG_BEWERTUNGSART_ID and elem.HID = ts.HID" & vbNewLine
        p += vbTab & "left join BGH.RG_BEWERTUNGSART_SKALA as skala on ts.RG_BEWERTUNGSART_SKALA_ID = skala.RG_BEWERTUNGSART_SKALA_ID" & vbNewLine
        p += vbTab & "where rgtyp.RG_TYP_ID = @rgtypid AND elem.IS_ACTIVE <> 0" & vbNewLine
        p += ") as s" & vbNewLine
        p += "PIVOT" & vbNewLine
        p += "(" & vbNewLine
        p += vbTab & "min([TEXT])" & vbNewLine
        p += vbTab & "FOR [TEXTNAME] IN (TEXT_010,TEXT_020,TEXT_030,TEXT_040,TEXT_050,TEXT_060,TEXT_070,TEXT_080,TEXT_090,TEXT_100)" & vbNewLine
        p += ") as p" & vbNewLine
        ' Rundgangsart is bound as @rgtypid, the RG_TYP_ID whose evaluation kind supplies the
        ' template elements.
        DataSource.ExcecuteNonQuery(p, {DataSource.GetNewParameter("@rgtypid", Rundgangsart), DataSource.GetNewParameter("@rgid", rgid.ToString)})

        ' Gleich die DEFAULT_DATEN_HISTORIE_DATEN durchführen ... damit eventuell Werte kopiert werden können
        Dim dst As DataTable = SelectTemplates(DataSource, rgid)
        ' History data is rebuilt only when the round has template elements. This also keeps the
        ' IN list below from being empty.
        If dst.Rows.Count > 0 Then

            ' The HIDs select the full element data, while the template UIDs identify the history
            ' rows to replace.
            Dim hids As List(Of String) = (From Elem As DataRow In dst.Rows Select HID = Elem("HID").ToString).ToList

            Dim uids As List(Of String) = (From Elem As DataRow In dst.Rows Select UID = Elem("EL_TEMPL_UID").ToString).ToList
            ' Removes the old history rows for these elements before new values are collected, so
            ' each field appears once.
            DataSource.ExcecuteNonQuery("DELETE FROM BGH.RG_ELEMENTE_HISTORIE_DATEN WHERE RG_EL_HIST_ID in ('" & Join(uids.ToArray, "','") & "')")

            Dim objs As DataSet = DataElements.SelectFullElements(DataSource, hids, String.Empty)
            ' Caches each object type by TYPE_UID, taken from the first application space that
            ' contains it.
            Dim types As New Dictionary(Of Guid, ObjectType)

            If Not objs Is Nothing Then
                For Each dt As DataTable In objs.Tables
                    For Each r As DataRow In dt.Rows

                        Dim ot As ObjectType = Nothing

                        ' If no application space knows the type, ot stays Nothing and nothing is
                        ' cached, so the search repeats for later rows of that type. Those rows
                        ' then record only the five fixed fields.
                        If Not types.ContainsKey(r("TYPE_UID")) Then
                            For Each app As ApplicationSpace In Infrastructure.AppSpaces.Values
                                If app.ObjectTypes.ContainsKey(r("TYPE_UID")) Then
                                    types.Add(r("TYPE_UID"), app.ObjectTypes.Item(r("TYPE_UID")))
                                    ot = types(r("TYPE_UID"))
                                    Exit For
                                End If
                            Next
                        Else
                            ot = types(r("TYPE_UID"))
                        End If

                        ' The UID column must hold a Guid value, or this assignment fails.
                        Dim elid As Guid = r("UID")
                        ' The five fixed fields are always queued, even when empty. Type
                        ' properties below are queued only when non-empty.
                        ElementHistDataAddToBulk(elid, "NAME", "Name", r("NAME").ToString, rgid)
                        ElementHistDataAddToBulk(elid, "DESCRIPTION", "Beschreibung", r("DESCRIPTION").ToString, rgid)
                        ElementHistDataAddToBulk(elid, "COMMENT", "Kommentar", r("COMMENT").ToString, rgid)
                        ElementHistDataAddToBulk(elid, "SERIALNR", "Seriennummer", r("SERIALNR").ToString, rgid)
                        ElementHistDataAddToBulk(elid, "SERIALNR2", "Seriennummer 2", r("SERIALNR2").ToString, rgid)

                        If Not ot Is Nothing AndAlso Not ot.Properties Is Nothing AndAlso ot.Properties.Count > 0 Then
                            For Each tp As ObjectTypeFieldDefinition In ot.Properties.Values
                                ' Only properties that exist as a column in this result table are
                                ' read.
                                If r.Table.Columns.Contains(tp.Name) Then
                                    ' Skips the five fixed fields, compared in upper case, so no
                                    ' field is queued twice.
                                    If Not {"NAME", "DESCRIPTION", "COMMENT", "SERIALNR", "SERIALNR2"}.Contains(tp.Name.ToUpper) Then
                                        Dim value As String = r(tp.Name).ToString
                                        If value <> "" Then
                                            ElementHistDataAddToBulk(elid, tp.Name, tp.DisplayName, value, rgid)
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next
                Next

                ' Writes everything queued by ElementHistDataAddToBulk across all tables in a
                ' single bulk step. The flush runs only when element data was returned.
                InsertElementHistDataBulk(DataSource)
            End If
        End If
        ' Und die Daten Aktualisieren
        DataSource.ExcecuteNonQuery("DELETE FROM BGH.RG_ElementsTemp_Pruefungen WHERE RG_ID = @rgid", {DataSource.GetNewParameter("@rgid", rgid.ToString)})

        ' Rebuilds the round's tests by joining each temp element to its PIDX node and that node's
        ' MT_INSLIST entries. ROW_NUMBER over DEF_UID, RG_ID and EL_TEMPL_UID, kept at 1, stores
        ' each test definition once per element even when the joins repeat it. INS_DESC falls back
        ' to NAME and an empty comment: DESCRIPTION null, NAME 'X' and COMMENT null give 'X: '.
        p = "INSERT INTO BGH.RG_ElementsTemp_Pruefungen ([UID],[RG_ID],[TEMPLATE_UID],[NAME],[INTERVALL],[BESCHREIBUNG],[ASSIGN_UID],[MTTYPE_TYPENAME],[MTGRUNDLAGE_NAME],[DESCRIPTION],[COMMENT],[CATEGORY],[INTERVALL_INT],[DEF_NAME],[DEF_NUMBER])" & vbNewLine
        p += "select DEF_UID,RG_ID,EL_TEMPL_UID,NAME,ITYPE_INTERVALLNAME,INS_DESC,ASSIGN_UID,MTTYPE_TYPENAME,MTGRUNDLAGE_Name,DESCRIPTION,COMMENT,CATEGORY,INTERVALL,INS_NAME,NUMBER from" & vbNewLine
        p += "(" & vbNewLine
        p += vbTab & "select inslist.DEF_UID,et.RG_ID,et.EL_TEMPL_UID,et.NAME,inslist.ITYPE_INTERVALLNAME,ISNULL(inslist.DESCRIPTION,inslist.NAME) + ': ' + ISNULL(inslist.COMMENT,'') INS_DESC,inslist.ASSIGN_UID," & vbNewLine
        p += vbTab & "inslist.MTTYPE_TYPENAME, inslist.MTGRUNDLAGE_Name, inslist.[DESCRIPTION], inslist.COMMENT, INSLIST.CATEGORY, inslist.INTERVALL, inslist.NAME INS_NAME, inslist.NUMBER," & vbNewLine
        p += vbTab & "ROW_NUMBER() OVER (partition by inslist.DEF_UID,et.RG_ID,et.EL_TEMPL_UID order by inslist.DEF_UID,et.RG_ID,et.EL_TEMPL_UID) as ROW_NUM" & vbNewLine
        p += vbTab & "from BGH.RG_ElementsTemp as et" & vbNewLine
        p += vbTab & "inner join TORTERIO_DOX.PIDX p on et.HID = p.HID" & vbNewLine
        p += vbTab & "inner join TORTERIO_DOX.MT_INSLIST inslist on p.UID = inslist.PIDX_UID" & vbNewLine
        p += vbTab & "WHERE et.RG_ID = @rgid" & vbNewLine
        p += ") as xx" & vbNewLine
        p += "where xx.ROW_NUM=1" & vbNewLine
        DataSource.ExcecuteNonQuery(p, {DataSource.GetNewParameter("@rgid", rgid.ToString)})


        ' Und Flächenelemente
        p = "INSERT INTO BGH.RG_ElementsTemp_Flaechen (EL_TEMPL_UID,RG_ID,NAME,BEW_ELEMENT_SOURCE,BEW_ELEMENT_ID)" & vbNewLine
        ' Adds one area element, with a new id, for each RG_PRUEF_ELEMENTE entry of the round
        ' type's evaluation kind that the round does not yet have. The right join keeps every
        ' candidate, and "temp.BEW_ELEMENT_SOURCE is NULL" keeps only the unmatched ones. Unlike
        ' the two tables above, this table is not cleared first, so existing areas stay and
        ' repeated calls add only missing entries.
        p += "SELECT newid() as EL_TEMPL_UID,@rgid as RG_ID, qpr.BEW_ELEMENT_NAME as NAME, qpr.BEW_ELEMENT_SOURCE,qpr.BEW_ELEMENT_ID" & vbNewLine
        p += "FROM " & vbNewLine
        p += "(" & vbNewLine
        p += vbTab & "SELECT * FROM BGH.RG_ElementsTemp_Flaechen WHERE rg_id = @rgid" & vbNewLine
        p += ") as temp" & vbNewLine
        p += "RIGHT JOIN " & vbNewLine
        p += "(" & vbNewLine
        p += "SELECT * FROM BGH.RG_PRUEF_ELEMENTE WHERE RG_BEWERTUNGSART_ID in (SELECT RG_BEWERTUNGSART_ID FROM BGH.RG_TYP WHERE RG_TYP_ID = @rgtypid)" & vbNewLine
        p += ") as qpr on temp.BEW_ELEMENT_SOURCE = qpr.BEW_ELEMENT_SOURCE and temp.BEW_ELEMENT_ID = qpr.BEW_ELEMENT_ID" & vbNewLine
        p += "WHERE temp.BEW_ELEMENT_SOURCE is NULL" & vbNewLine
        DataSource.ExcecuteNonQuery(p, {DataSource.GetNewParameter("@rgtypid", Rundgangsart), DataSource.GetNewParameter("@rgid", rgid.ToString)})
    End Sub
    ''' <summary>
    ''' Returns the stored tests of one template element in one round. Both ids are written into the
    ''' filter as text.
    ''' </summary>
    Public Shared Function SelectTemplPruefungen(ds As TORTERIODataSource, templElementUId As Guid, rgid As Guid) As DataTable

        Dim sql As String = "select *" & vbNewLine
        sql += "from @schema.@table" & vbNewLine
        sql += "where template_uid='" & templElementUId.ToString & "' and rg_id='" & rgid.ToString & "'"
        Return ds.RunQuery(PrepareSql(sql, "RG_ElementsTemp_Pruefungen"))

    End Function

    ''' <summary>
    ''' Lists rooms whose RKV_ID starts with the given prefix: '12' matches '12', '123' and '12.05'.
    ''' Each room comes with its area usage and usage category for the given norm. The WHERE
    ''' conditions on the joined tables drop rooms without a matching area row, and a room appears
    ''' once per matching area row.
    ''' </summary>
    Public Shared Function SelectRaumliste(ds As TORTERIODataSource, RKV_ID As String, NormID As Integer) As DataTable

        Dim strSql1 As String = ""
        strSql1 += "WITH BELEG_CTE(RKV_ID)" & vbNewLine
        strSql1 += "AS" & vbNewLine
        strSql1 += "(" & vbNewLine
        strSql1 += "select distinct bel.RKV_ID" & vbNewLine
        strSql1 += "from T_FM_BELEGPERS_RAUM as bel" & vbNewLine
        strSql1 += "left join T_FM_VERSION as ver on bel.VERSION_ID = ver.ID" & vbNewLine
        strSql1 += "where ver.Bestand <> 0" & vbNewLine
        strSql1 += ")" & vbNewLine
        strSql1 += "select raum.TUERSNR,raum.RAUMBUCHNUMMER,raum.RKV_ID,raum.NUTZUNG,flnutz.FLNUTZ_TEXT,flkat.FLNUTZKAT_TEXT," & vbNewLine
        ' Belegungsplanung is 1 when the room has an occupancy entry in some version with Bestand
        ' not 0.
        strSql1 += "case when raum.RKV_ID in (select * from BELEG_CTE) then 1 else 0 end as Belegungsplanung" & vbNewLine
        strSql1 += "from QRR_RAUM as raum" & vbNewLine
        strSql1 += "left join T_FM_BELEGFLAECHE as bfl on raum.RKV_ID = bfl.RKV_ID" & vbNewLine
        strSql1 += "left join T_FM_VERSION as ver on bfl.VERS_ID = ver.ID" & vbNewLine
        strSql1 += "left join T_FLNUTZ as flnutz on bfl.BELEG_ID = flnutz.FLNUTZ_ID" & vbNewLine
        strSql1 += "left join T_FLNUTZKAT as flkat on flnutz.FLNUTZ_KAT = flkat.FLNUTZKAT_ID" & vbNewLine
        strSql1 += "where raum.RKV_ID like @rkvid + '%' " & vbNewLine
        strSql1 += "and bfl.BER_ID=3 and ver.Bestand <> 0" & vbNewLine
        strSql1 += "and flnutz.FLNORM_ID=@normid and flkat.FLNUTZKAT_NORM=@normid" & vbNewLine
        strSql1 += "order by raum.RKV_ID" & vbNewLine

        Dim parm As New List(Of DbParameter)
        parm.Add(ds.GetNewParameter("@rkvid", RKV_ID))
        parm.Add(ds.GetNewParameter("@normid", NormID))

        Dim daten As DataTable = ds.RunQuery(strSql1, parm.ToArray)
        Return daten

    End Function
    ''' <summary>
    ''' Returns the area rows of the given rooms for one norm, ordered by usage text and then room.
    ''' RKV_IDsSQLIn is placed verbatim inside IN (...), so the caller must pass a complete list of
    ''' quoted ids.
    ''' </summary>
    Public Shared Function SelectRaumflaechen(ds As TORTERIODataSource, RKV_IDsSQLIn As String, NormID As Integer) As DataTable

        Dim strSql1 As String = ""
        ' BEW_ELEMENT_SOURCE and BEW_ELEMENT_ID use the same pair of columns that matches area
        ' elements in RG_PRUEF_ELEMENTE: norm 5 with category 7 gives 'FLKAT_5' and 7.
        strSql1 += "select raum.*,flnutz.FLNUTZ_ID,flnutz.FLNUTZ_TEXT,'FLKAT_' + convert(nvarchar,kat.FLNUTZKAT_NORM) as BEW_ELEMENT_SOURCE,kat.FLNUTZKAT_ID as BEW_ELEMENT_ID" & vbNewLine
        strSql1 += "from QRR_RAUM as raum" & vbNewLine
        strSql1 += "left join T_FM_BELEGFLAECHE as bfl on raum.RKV_ID = bfl.RKV_ID" & vbNewLine
        strSql1 += "left join T_FM_VERSION as ver on bfl.VERS_ID = ver.ID" & vbNewLine
        strSql1 += "left join T_FLNUTZ as flnutz on bfl.BELEG_ID = flnutz.FLNUTZ_ID" & vbNewLine
        strSql1 += "left join T_FLNUTZKAT as kat on flnutz.FLNORM_ID = kat.FLNUTZKAT_NORM AND flnutz.FLNUTZ_KAT = kat.FLNUTZKAT_ID" & vbNewLine
        strSql1 += "where raum.RKV_ID in (" & RKV_IDsSQLIn & ")" & vbNewLine
        strSql1 += "and bfl.BER_ID=3 and ver.Bestand <> 0" & vbNewLine
        strSql1 += "and flnutz.FLNORM_ID=@normid" & vbNewLine
        strSql1 += "order by flnutz.FLNUTZ_TEXT,raum.RKV_ID" & vbNewLine

        Dim parm As New List(Of DbParameter)
        parm.Add(ds.GetNewParameter("@normid", NormID))

        Dim daten As DataTable = ds.RunQuery(strSql1, parm.ToArray)
        Return daten

    End Function
    ''' <summary>
    ''' Returns the categories of one evaluation kind, sorted by SORT and then NAME.
    ''' </summary>
    Public Shared Function SelectKategorien(ds As TORTERIODataSource, Bewertungsart As Integer) As DataTable

        Dim sql As String = "Select * from @schema.@table" & vbNewLine
        sql += "where RG_BEWERTUNGSART_ID=@beid" & vbNewLine
        sql += "order by SORT,NAME" & vbNewLine
        Return ds.RunQuery(PrepareSql(sql, Table_PRUEFUNGEN_KATEGORIE), ds.GetNewParameter("@beid", Bewertungsart))

    End Function
    ''' <summary>
    ''' Inserts the row when its ID is DBNull and updates it otherwise, then returns the ID. Only
    ''' the evaluation kind and NAME are written; SORT is left unchanged.
    ''' </summary>
    Public Shared Function SaveKategorie(ds As TORTERIODataSource, Row As DataRow) As Guid

        Dim sql As String = ""
        If IsDBNull(Row("ID")) Then
            sql = "INSERT INTO @schema.@table (ID,RG_BEWERTUNGSART_ID,NAME)" & vbNewLine
            sql += "VALUES (@id,@bewid,@name)"
            ' The new Guid is stored in the row before the parameters are built, so the INSERT
            ' uses it and the caller's row keeps it.
            Row("ID") = Guid.NewGuid
        Else
            sql = "UPDATE @schema.@table SET RG_BEWERTUNGSART_ID=@bewid, NAME=@name WHERE ID=@id"
        End If

        Dim params As New List(Of DbParameter)

        params.Add(ds.GetNewParameter("@id", Row("ID")))
        params.Add(ds.GetNewParameter("@bewid", Row("RG_BEWERTUNGSART_ID")))
        params.Add(ds.GetNewParameter("@name", Row("NAME")))

        ds.ExcecuteNonQuery(PrepareSql(sql, Table_PRUEFUNGEN_KATEGORIE), params.ToArray)

        Return Row("ID")

    End Function
    ''' <summary>
    ''' Reads the Original version of ID, which stays readable on a row already marked Deleted. It
    ''' deletes the category first, then the catalog entries that reference it, as two separate
    ''' statements.
    ''' </summary>
    Public Shared Sub DeleteKategorie(ds As TORTERIODataSource, Row As DataRow)

        Dim sql As String = "DELETE FROM @schema.@table WHERE ID=@id"
        ds.ExcecuteNonQuery(PrepareSql(sql, Table_PRUEFUNGEN_KATEGORIE), ds.GetNewParameter("@id", Row("ID", DataRowVersion.Original)))

        sql = "DELETE FROM @schema.@table WHERE KATEGORIE=@id"
        ds.ExcecuteNonQuery(PrepareSql(sql, Table_PRUEFUNGEN_KATALOG), ds.GetNewParameter("@id", Row("ID", DataRowVersion.Original)))

    End Sub
    ''' <summary>
    ''' Returns the catalog entries of one category, sorted by SORT and then NAME.
    ''' </summary>
    Public Shared Function SelectKatalogByKategorie(ds As TORTERIODataSource, KATEGORIE As Guid) As DataTable

        Dim sql As String = "Select * from @schema.@table" & vbNewLine
        sql += "where KATEGORIE=@katid" & vbNewLine
        sql += "order by SORT,NAME" & vbNewLine
        Return ds.RunQuery(PrepareSql(sql, Table_PRUEFUNGEN_KATALOG), ds.GetNewParameter("@katid", KATEGORIE))

    End Function
    ''' <summary>
    ''' Returns the undeleted main catalog entries of one kind that are shared (UID null) or belong
    ''' to the given user. IS_ASSIGNED is always 0 here, and Userbezogen is 1 when the entry has a
    ''' UID. The left join yields one row per text, so an entry with several texts appears more than
    ''' once.
    ''' </summary>
    Public Shared Function SelectHauptkatalogByArt(ds As TORTERIODataSource, Art As Guid, userID As Integer?) As DataTable

        Dim sql As String = "SELECT kat.*,convert(bit,0) as IS_ASSIGNED,txt.TEXT,txt.ID as TEXT_ID, txt.IS_EDITABLE, convert(bit,iif(kat.UID is null, 0, 1)) Userbezogen, kat.UID  from @schema.@table0 as kat" & vbNewLine
        sql += "left join @schema.@table1 as txt on kat.ID = txt.RG_TYP_PRUEFUNG_ID" & vbNewLine
        sql += "WHERE kat.ART = @art AND kat.IsDeleted = 0 and (kat.UID is null or kat.UID = @userid ) order by kat.Obergruppe,kat.SORT,kat.NAME"
        Return ds.RunQuery(PrepareSql(sql, {"RG_TYP_PRUEFUNGEN_HAUPTKATALOG", "RG_TYP_TEMPLATE_SKALA_TEXT"}), ds.GetNewParameter("@art", Art), ds.GetNewParameter("@userid", userID))

    End Function

End Class
