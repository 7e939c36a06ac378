' Data access for check catalogs and their measures. It reads measure texts for a check, saves and
' deletes catalog and main-catalog entries, and queries the check lists of a Rundgang and of a
' single element. Each method writes SQL with @schema and @table placeholders. PrepareSql fills
' these with the table names passed to it, where @table0, @table1 and so on follow the argument
' order. The SQL then runs through ds.RunQuery or ds.ExcecuteNonQuery, with values bound by
' ds.GetNewParameter. Save methods write newly generated Guids back into the caller's DataRow, and
' delete methods read the row's Original version.
Imports TORTERIO.XMLStructure
Imports TORTERIO_Localization
Imports TORTERIOObjectLibrary
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports System.Linq


Partial Public Class DBLayer

    ''' <summary>
    ''' Returns the selectable measure texts (TEXT, IS_EDITABLE) for one check row. The template
    ''' texts for the check and rating type come first, followed by texts this user entered on the
    ''' same catalog check in earlier Rundgang data.
    ''' </summary>
    Public Shared Function SelectPruefungsMassnahmen(ds As TORTERIODataSource, Row As DataRow, userId As Integer) As DataTable

        ' Manual checks skip the database: the result is a one-row table holding the row's own
        ' TEXT, always editable.
        If Not IsDBNull(Row("IS_MANUAL")) AndAlso CBool(Row("IS_MANUAL")) = True Then
            Dim tPruefManual As New DataTable
            tPruefManual.Columns.Add("TEXT", GetType(String))
            tPruefManual.Columns.Add("IS_EDITABLE", GetType(Boolean))
            Dim rPruefManual As DataRow = tPruefManual.NewRow()
            rPruefManual("TEXT") = Row("TEXT")
            rPruefManual("IS_EDITABLE") = True
            tPruefManual.Rows.Add(rPruefManual)
            ' AcceptChanges leaves the built row Unchanged, so a caller tracking changes does not
            ' treat it as a new row to save.
            tPruefManual.AcceptChanges()
            Return tPruefManual
        End If

        ' The same catalog id serves two lookups: it is matched against RG_TYP_PRUEFUNG_ID for
        ' templates and against RG_PRUEF_KATALOG_ID for stored measures.
        Dim Type_Id = Row("RG_PRUEF_KATALOG_ID")

        ' Template texts are stored per check and rating type. SaveHauptKatalog writes them with
        ' RG_TYP_PRUEFUNG_ID set to the main catalog ID.
        Dim sql As String = "SELECT TEXT, IS_EDITABLE FROM @schema.@table WHERE RG_TYP_PRUEFUNG_ID = @id AND RG_BEWERTUNGSART_ID = @bewid"
        Dim dtText As DataTable = ds.RunQuery(PrepareSql(sql, "RG_TYP_TEMPLATE_SKALA_TEXT"), ds.GetNewParameter("@id", Type_Id), ds.GetNewParameter("@bewid", Row("RG_BEWERTUNGSART_ID")))

        ' Collects non-empty measure texts that the given user's Rundgang rows hold for this
        ' catalog check. Grouping removes repeats, and the conversion to nvarchar(2000) means only
        ' the first 2000 characters are returned and compared. Because IS_EDITABLE is part of the
        ' GROUP BY, one text with two different flags yields two rows.
        sql = "select
convert(nvarchar(2000),mn.mn1) as [TEXT],mn.IS_EDITABLE
from @schema.@table0 mn
left join @schema.@table1 elhist on mn.RG_EL_HIST_ID = elhist.RG_EL_HIST_ID
left join @schema.@table2 rg on elhist.RG_ID = rg.RG_ID
where mn.IsDeleted = 0
and mn.RG_PRUEF_KATALOG_ID = @katid and rg.cruid=@userid and isnull(convert(nvarchar(max),mn.mn1),'') <> ''
group by mn.RG_PRUEF_KATALOG_ID,convert(nvarchar(2000),mn.mn1), rg.CRUID, IS_EDITABLE
order by rg.CRUID,mn.RG_PRUEF_KATALOG_ID,convert(nvarchar(2000),mn.mn1)
"
        ' Table order maps Massnahmen to @table0, element history to @table1 and Rundgang to
        ' @table2.
        sql = PrepareSql(sql, Table_Massnahmen, Table_ELEMENTE_HISTORIE, Table_Rundgang)
        Dim dtMassnahmen As DataTable = ds.RunQuery(sql, ds.GetNewParameter("@katid", Type_Id), ds.GetNewParameter("@userid", userId))

        ' Merge step: a stored measure is appended only if no row already in dtText has the same
        ' text, ignoring case. Example: with template "Reinigen", the stored texts "reinigen" and
        ' "Ersetzen" add only "Ersetzen". A second "Ersetzen" row with a different IS_EDITABLE is
        ' then also skipped, because the first one is already in dtText.
        If dtMassnahmen IsNot Nothing AndAlso dtMassnahmen.Rows.Count > 0 Then
            For Each rowM As DataRow In dtMassnahmen.Rows
                Dim rowFirst As Boolean = False
                For Each rowT As DataRow In dtText.Rows
                    If rowT("TEXT").ToString().ToLower() = rowM("TEXT").ToString.ToLower Then
                        rowFirst = True
                        Exit For
                    End If
                Next
                If rowFirst = False Then
                    Dim rowNew As DataRow = dtText.NewRow
                    rowNew("TEXT") = rowM("TEXT")
                    rowNew("IS_EDITABLE") = rowM("IS_EDITABLE")
                    dtText.Rows.Add(rowNew)
                End If
            Next
            ' Marks the appended rows as Unchanged, as in the manual case.
            dtText.AcceptChanges()
        End If
        Return dtText
    End Function

    ''' <summary>
    ''' Inserts a catalog row when ID is DBNull, otherwise updates it. Returns the row's ID in both
    ''' cases.
    ''' </summary>
    Public Shared Function SaveKatalog(ds As TORTERIODataSource, Row As DataRow) As Guid
        Dim sql As String = ""
        If IsDBNull(Row("ID")) Then
            sql = "INSERT INTO @schema.@table (ID,RG_BEWERTUNGSART_ID,NAME,KATEGORIE)" & vbNewLine
            sql = sql & "VALUES (@id,@bewid,@name,@katid)" & vbNewLine
            ' The new Guid is stored in the row before the parameters are built, so @id carries it
            ' into the INSERT and the caller's row keeps the key.
            Row("ID") = Guid.NewGuid
        Else
            ' An update changes only the rating type and the name. KATEGORIE keeps the value it
            ' was inserted with.
            sql = "UPDATE @schema.@table SET RG_BEWERTUNGSART_ID=@bewid, NAME=@name WHERE ID=@id" & vbNewLine
        End If

        Dim Commands As New List(Of DbParameter)
        Commands.Add(ds.GetNewParameter("@id", Row("ID")))
        Commands.Add(ds.GetNewParameter("@bewid", Row("RG_BEWERTUNGSART_ID")))
        Commands.Add(ds.GetNewParameter("@name", Row("NAME")))
        Commands.Add(ds.GetNewParameter("@katid", Row("KATEGORIE")))

        ds.ExcecuteNonQuery(PrepareSql(sql, Table_PRUEFUNGEN_KATALOG), Commands.ToArray)
        Return Row("ID")
    End Function

    Public Shared Function SaveHauptKatalog(ds As TORTERIODataSource, Row As DataRow) As Guid

        ' Delegates with no rating type, so @bewid gets no value from the caller.
        Return SaveHauptKatalog(ds, Row, Nothing)


    End Function

    ''' <summary>
    ''' Sends one batch of two statements: the main catalog row, then its template text row. Insert
    ''' or update is chosen separately for each, from ID and from TEXT_ID.
    ''' </summary>
    Public Shared Function SaveHauptKatalog(ds As TORTERIODataSource, Row As DataRow, bewid As Integer?) As Guid

        Dim sql As String = ""
        If IsDBNull(Row("ID")) Then
            sql = "INSERT INTO @schema.@table0 (ID,NAME,ART,SORT,Obergruppe,Nummer,UID)" & vbNewLine
            sql = sql & "VALUES (@id,@name,@art,@sort,@ogr,@nr,@uid)" & vbNewLine
            ' Set before the parameters are built, so the text INSERT below can also use @id as
            ' its RG_TYP_PRUEFUNG_ID link.
            Row("ID") = Guid.NewGuid
        Else
            sql = "UPDATE @schema.@table0 SET NAME=@name, IsDeleted=@del, SORT=@sort, Obergruppe=@ogr, Nummer=@nr WHERE ID=@id" & vbNewLine
        End If

        If IsDBNull(Row("TEXT_ID")) Then
            ' The text row is inserted with skala id -1, linked to the main catalog row through
            ' RG_TYP_PRUEFUNG_ID.
            sql = sql & "INSERT INTO @schema.@table1 (ID,RG_BEWERTUNGSART_ID,RG_BEWERTUNGSART_SKALA_ID,TEXT,RG_TYP_PRUEFUNG_ID,IS_EDITABLE)" & vbNewLine
            sql = sql & "VALUES (@textid,@bewid,-1,@text,@id,@editable)"
            ' TEXT_ID gets its Guid here, after the decision above and before @textid is built
            ' from it.
            Row("TEXT_ID") = Guid.NewGuid
        Else
            sql = sql & "UPDATE @schema.@table1 SET TEXT = @text, IS_EDITABLE = @editable WHERE ID = @textid"
        End If

        Dim Commands As New List(Of DbParameter)
        Commands.Add(ds.GetNewParameter("@id", Row("ID")))
        Commands.Add(ds.GetNewParameter("@name", Row("NAME")))
        Commands.Add(ds.GetNewParameter("@art", Row("ART")))
        Commands.Add(ds.GetNewParameter("@del", Row("IsDeleted")))
        Commands.Add(ds.GetNewParameter("@text", Row("TEXT")))
        Commands.Add(ds.GetNewParameter("@textid", Row("TEXT_ID")))
        Commands.Add(ds.GetNewParameter("@editable", Row("IS_EDITABLE")))
        Commands.Add(ds.GetNewParameter("@sort", Row("SORT")))
        Commands.Add(ds.GetNewParameter("@ogr", Row("Obergruppe")))
        Commands.Add(ds.GetNewParameter("@nr", Row("Nummer")))
        Commands.Add(ds.GetNewParameter("@uid", Row("UID")))
        ' Only the text INSERT reads @bewid. Updates never change the stored rating type.
        Commands.Add(ds.GetNewParameter("@bewid", bewid))

        ' Main catalog is @table0 and template text is @table1, matching the batch above.
        ds.ExcecuteNonQuery(PrepareSql(sql, "RG_TYP_PRUEFUNGEN_HAUPTKATALOG", "RG_TYP_TEMPLATE_SKALA_TEXT"), Commands.ToArray)
        Return Row("ID")
    End Function

    ''' <summary>
    ''' Uses the Original version of ID, so the call also works on a row already marked Deleted in
    ''' its DataTable, where reading the current version would throw.
    ''' </summary>
    Public Shared Sub DeleteKatalog(ds As TORTERIODataSource, Row As DataRow)
        Dim sql As String = "DELETE FROM @schema.@table WHERE ID=@id"
        ds.ExcecuteNonQuery(PrepareSql(sql, Table_PRUEFUNGEN_KATALOG), ds.GetNewParameter("@id", Row("ID", DataRowVersion.Original)))
    End Sub

    ''' <summary>
    ''' Same Original-version rule as DeleteKatalog, applied to the main catalog table.
    ''' </summary>
    Public Shared Sub DeleteHauptKatalog(ds As TORTERIODataSource, Row As DataRow)
        Dim sql As String = "DELETE FROM @schema.@table WHERE ID=@id"
        ds.ExcecuteNonQuery(PrepareSql(sql, "RG_TYP_PRUEFUNGEN_HAUPTKATALOG"), ds.GetNewParameter("@id", Row("ID", DataRowVersion.Original)))
    End Sub

    ''' <summary>
    ''' Lists one row per measure of a Rundgang. Each row carries the element's NAME data value, the
    ''' deviation name and group (manual values win over catalog values), and all measure and
    ''' assignment columns.
    ''' </summary>
    Public Shared Function SelectUebersichtPraeventiv(ds As TORTERIODataSource, rg_Id As Guid) As DataTable
        Dim sql As String = ""
        sql &= "select elemname.EL_DATEN_WERT as Element,CASE WHEN pr.MANUAL_NAME IS NULL then kat.NAME else pr.MANUAL_NAME end as Abweichung,CASE WHEN pr.MANUAL_OBERGRUPPE IS NULL then kat.Obergruppe else pr.MANUAL_OBERGRUPPE end as Obergruppe, mn.*,asg.*" & vbNewLine
        sql &= "from @schema.@table0 as rg" & vbNewLine
        sql &= "inner join @schema.@table1 as elem on rg.RG_ID = elem.RG_ID" & vbNewLine
        sql &= "left join @schema.@table2 as elemname on elem.RG_EL_HIST_ID = elemname.RG_EL_HIST_ID and 'NAME' = elemname.EL_DATEN_NAME" & vbNewLine
        ' Links elements to checks in two ways. The first is RG_ASSIGN rows with XID 10 and
        ' STATUSNUM 10 whose ID1 names an existing check and whose ID2 names the element. The
        ' second is each check's own element link. UNION drops pairs that come from both.
        sql &= "inner join (select ID2 as RG_EL_HIST_ID,ID1 as RG_PRUEF_ID from @schema.@table5 WHERE XID=10 and STATUSNUM = 10 and ISNULL(ID1,'')<>'' and ISNULL(ID2,'')<>''  and ID1 in (select RG_PRUEF_ID from @schema.@table3)" & vbNewLine
        sql &= vbTab & vbTab & vbTab & "union" & vbNewLine
        sql &= vbTab & vbTab & vbTab & "select RG_EL_HIST_ID,RG_PRUEF_ID from @schema.@table3) as asg on elem.RG_EL_HIST_ID = asg.RG_EL_HIST_ID" & vbNewLine
        sql &= "inner join @schema.@table3 as pr on asg.RG_PRUEF_ID = pr.RG_PRUEF_ID" & vbNewLine
        sql &= "left join @schema.@table6 as mn on elem.RG_EL_HIST_ID = mn.RG_EL_HIST_ID and pr.RG_PRUEF_KATALOG_ID = mn.RG_PRUEF_KATALOG_ID" & vbNewLine
        sql &= "left join @schema.@table4 as kat on pr.RG_PRUEF_KATALOG_ID = kat.ID" & vbNewLine
        ' The mn.IsDeleted = 0 filter sits in WHERE, so rows without a measure (NULL IsDeleted)
        ' are dropped: only checks with at least one non-deleted measure appear. Elements flagged
        ' IS_DELETED = 1 are excluded.
        sql &= "where rg.RG_ID = @rgid and mn.IsDeleted = 0 and ISNULL(elem.IS_DELETED,0) = 0" & vbNewLine

        Return ds.RunQuery(PrepareSql(sql, Table_Rundgang, Table_ELEMENTE_HISTORIE, Table_ELEMENTE_DATEN, Table_ELEMENTE_PRUEFUNGEN, "RG_TYP_PRUEFUNGEN_HAUPTKATALOG", "RG_ASSIGN", Table_Massnahmen), ds.GetNewParameter("@rgid", rg_Id))

    End Function

    ''' <summary>
    ''' Builds the check list for one element and rating art from four combined queries. Returns
    ''' Nothing when the element history id is not found.
    ''' </summary>
    Public Shared Function SelectElementPruefungen(ds As TORTERIODataSource, RG_EL_HIST_ID As Guid, Art As Guid) As DataTable
        Dim sql As String = vbNewLine
        Dim dt As DataTable = ds.RunQuery(PrepareSql("SELECT * from @schema.@table where RG_EL_HIST_ID = @elid", Table_ELEMENTE_HISTORIE), ds.GetNewParameter("@elid", RG_EL_HIST_ID))
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            ' The element type decides the filter of parts two to four. With EL_TYP_ID 160 they
            ' cover the whole Rundgang (@rgid); otherwise they cover only this element (@elid).
            Dim EL_TYP_ID As Integer = dt.Rows(0)("EL_TYP_ID")
            Dim rg_id As Guid = dt.Rows(0)("RG_ID")

            ' Part one: catalog checks assigned to the element's BEW_ELEMENT_SOURCE and
            ' BEW_ELEMENT_ID values through LIKE patterns in the assigns table, restricted to ART
            ' = @art. A check appears only if the element has no check row for it yet, so all its
            ' flags come out as 0 and TEXT as empty.
            sql = "
select distinct pruef.RG_EL_HIST_ID,asg.RG_PRUEFUNG_ID as RG_PRUEF_KATALOG_ID,CASE WHEN pruef.MANUAL_NAME IS NULL then hk.NAME else pruef.MANUAL_NAME end as NAME,hk.Obergruppe,CASE WHEN pruef.GEPRUEFT IS NULL then 0 else pruef.GEPRUEFT end as GEPRUEFT,CASE WHEN pruef.JA IS NULL then 0 else pruef.JA end as JA,CASE WHEN pruef.NEIN IS NULL then 0 else pruef.NEIN end as NEIN, CASE WHEN pruef.KEINEPRUEFUNG IS NULL then 0 else pruef.KEINEPRUEFUNG end as KEINEPRUEFUNG,pruef.BEMERKUNG
,convert(bit,case when mass.Anzahl > 0 then 1 else 0 end) as HasMassnahmen,rgtyp.RG_BEWERTUNGSART_ID,ISNULL(hk.SORT,pruef.MANUAL_SORT) SORT,pruef.IS_MANUAL,'' as TEXT, pruef.RG_PRUEF_ID,pruef.MANUAL_SORT
from @schema.@table0 as elem
inner join @schema.@table1 as rg on elem.RG_ID = rg.RG_ID
inner join @schema.@table2 rgtyp on rg.RG_TYP_ID = rgtyp.RG_TYP_ID
inner join @schema.@table3 as bewsrc on elem.RG_EL_HIST_ID = bewsrc.RG_EL_HIST_ID and 'BEW_ELEMENT_SOURCE'=bewsrc.EL_DATEN_NAME
inner join @schema.@table3 as bewID on elem.RG_EL_HIST_ID = bewID.RG_EL_HIST_ID and 'BEW_ELEMENT_ID'=bewID.EL_DATEN_NAME
inner join @schema.@table4 as asg on bewsrc.EL_DATEN_WERT like asg.BEW_ELEMENT_SOURCE and bewID.EL_DATEN_WERT like asg.BEW_ELEMENT_ID
inner join @schema.@table5 as hk on asg.RG_PRUEFUNG_ID = hk.ID
left join @schema.@table6 as pruef on asg.RG_PRUEFUNG_ID = pruef.RG_PRUEF_KATALOG_ID and elem.RG_EL_HIST_ID = pruef.RG_EL_HIST_ID
left join
 (select RG_EL_HIST_ID,RG_PRUEF_KATALOG_ID,Count(*) as Anzahl from @schema.@table7
  group by RG_EL_HIST_ID,RG_PRUEF_KATALOG_ID) as mass on elem.RG_EL_HIST_ID = mass.RG_EL_HIST_ID and asg.RG_PRUEFUNG_ID= mass.RG_PRUEF_KATALOG_ID
where elem.RG_EL_HIST_ID=@elid and hk.ART = @art And pruef.RG_EL_HIST_ID Is NULL"
            sql &= vbNewLine
            sql &= vbNewLine
            ' Part two: existing check rows with their main catalog entry. The hk.ART = @art
            ' filter drops rows without a matching catalog entry, because a NULL ART never
            ' compares equal.
            sql &= "union all" & vbNewLine
            sql &= vbNewLine

            'Abweichungen zu Element aus Katalogprüfungen

            sql &= "select  pruef.RG_EL_HIST_ID,pruef.RG_PRUEF_KATALOG_ID as RG_PRUEF_KATALOG_ID,CASE WHEN pruef.MANUAL_NAME IS NULL then hk.NAME else pruef.MANUAL_NAME end as NAME,hk.Obergruppe,CASE WHEN pruef.GEPRUEFT Is NULL then 0 else pruef.GEPRUEFT end as GEPRUEFT,CASE WHEN pruef.JA Is NULL then 0 else pruef.JA end as JA,CASE WHEN pruef.NEIN Is NULL then 0 else pruef.NEIN end as NEIN, CASE WHEN pruef.KEINEPRUEFUNG Is NULL then 0 else pruef.KEINEPRUEFUNG end as KEINEPRUEFUNG,pruef.BEMERKUNG" & vbNewLine
            sql &= ",convert(bit,case when mass.Anzahl > 0 then 1 else 0 end) as HasMassnahmen,rgtyp.RG_BEWERTUNGSART_ID,ISNULL(hk.SORT,pruef.MANUAL_SORT) SORT,pruef.IS_MANUAL,'' as TEXT, pruef.RG_PRUEF_ID,pruef.MANUAL_SORT" & vbNewLine
            sql &= "from @schema.@table0 as elem" & vbNewLine
            sql &= "inner join @schema.@table1 as rg on elem.RG_ID = rg.RG_ID" & vbNewLine
            sql &= "inner join @schema.@table2 rgtyp on rg.RG_TYP_ID = rgtyp.RG_TYP_ID" & vbNewLine
            sql &= "left join @schema.@table6 as pruef on elem.RG_EL_HIST_ID = pruef.RG_EL_HIST_ID " & vbNewLine
            sql &= "left join @schema.@table5 as hk on pruef.RG_PRUEF_KATALOG_ID = hk.ID" & vbNewLine
            sql &= "left join" & vbNewLine
            sql &= " (select RG_EL_HIST_ID,RG_PRUEF_KATALOG_ID,Count(*) as Anzahl from @schema.@table7" & vbNewLine
            sql &= "  group by RG_EL_HIST_ID,RG_PRUEF_KATALOG_ID) as mass on elem.RG_EL_HIST_ID = mass.RG_EL_HIST_ID and pruef.RG_PRUEF_KATALOG_ID= mass.RG_PRUEF_KATALOG_ID" & vbNewLine
            sql &= "where "
            If EL_TYP_ID = 160 Then
                sql &= "rg.RG_ID=@rgid "
            Else
                sql &= "elem.RG_EL_HIST_ID=@elid "
            End If
            sql &= "And hk.ART = @art " & vbNewLine
            sql &= vbNewLine
            sql &= "union all" & vbNewLine
            sql &= vbNewLine

            'Manuelle Abweiungen
            sql &= "select  pruef.RG_EL_HIST_ID,pruef.RG_PRUEF_KATALOG_ID as RG_PRUEF_KATALOG_ID, pruef.MANUAL_NAME,pruef.MANUAL_OBERGRUPPE as Obergruppe,CASE WHEN pruef.GEPRUEFT Is NULL then 0 else pruef.GEPRUEFT end as GEPRUEFT,CASE WHEN pruef.JA Is NULL then 0 else pruef.JA end as JA,CASE WHEN pruef.NEIN Is NULL then 0 else pruef.NEIN end as NEIN, CASE WHEN pruef.KEINEPRUEFUNG Is NULL then 0 else pruef.KEINEPRUEFUNG end as KEINEPRUEFUNG,pruef.BEMERKUNG" & vbNewLine
            sql &= ",convert(bit,case when mass.Anzahl > 0 then 1 else 0 end) as HasMassnahmen,NULL,ISNULL(pruef.MANUAL_SORT,'zz') SORT,pruef.IS_MANUAL,pruef.MANUAL_TEXT as TEXT, pruef.RG_PRUEF_ID,pruef.MANUAL_SORT" & vbNewLine
            sql &= "from @schema.@table6 as pruef" & vbNewLine
            sql &= "inner join @schema.@table0 as elem on pruef.RG_EL_HIST_ID = elem.RG_EL_HIST_ID" & vbNewLine
            sql &= "inner join @schema.@table1 as rg on elem.RG_ID = rg.RG_ID" & vbNewLine
            sql &= "left join" & vbNewLine
            sql &= " (select RG_EL_HIST_ID,RG_PRUEF_KATALOG_ID,Count(*) as Anzahl from @schema.@table7" & vbNewLine
            sql &= "  group by RG_EL_HIST_ID,RG_PRUEF_KATALOG_ID) as mass on pruef.RG_EL_HIST_ID = mass.RG_EL_HIST_ID and pruef.RG_PRUEF_KATALOG_ID= mass.RG_PRUEF_KATALOG_ID" & vbNewLine
            sql &= "where "
            If EL_TYP_ID = 160 Then
                sql &= "rg.RG_ID=@rgid "
            Else
                sql &= "elem.RG_EL_HIST_ID=@elid "
            End If
            sql &= "And pruef.IS_MANUAL = 1" & vbNewLine
            sql &= vbNewLine

            ' Plain UNION removes exact duplicate rows from the whole combined result, not only
            ' from part four. A check reached by two parts with identical values therefore appears
            ' once.
            sql &= "union " & vbNewLine
            sql &= vbNewLine

            'Abweichungen aus Katalog als Abweichung am Element nicht vorhanden 

            sql &= "select pruef.RG_EL_HIST_ID,pruef.RG_PRUEF_KATALOG_ID as RG_PRUEF_KATALOG_ID,CASE WHEN pruef.MANUAL_NAME IS NULL then hk.NAME else pruef.MANUAL_NAME end as NAME,CASE WHEN pruef.MANUAL_OBERGRUPPE IS NULL then hk.Obergruppe else pruef.MANUAL_OBERGRUPPE end as Obergruppe,CASE WHEN pruef.GEPRUEFT Is NULL then 0 else pruef.GEPRUEFT end as GEPRUEFT,CASE WHEN pruef.JA Is NULL then 0 else pruef.JA end as JA,CASE WHEN pruef.NEIN Is NULL then 0 else pruef.NEIN end as NEIN, CASE WHEN pruef.KEINEPRUEFUNG Is NULL then 0 else pruef.KEINEPRUEFUNG end as KEINEPRUEFUNG,pruef.BEMERKUNG" & vbNewLine
            sql &= ",convert(bit,case when mass.Anzahl > 0 then 1 else 0 end) as HasMassnahmen,CASE WHEN pruef.IS_MANUAL = 1 then NULL else rgtyp.RG_BEWERTUNGSART_ID end as RG_BEWERTUNGSART_ID,case when pruef.IS_MANUAL = 1 then ISNULL(pruef.MANUAL_SORT,'zz') else hk.SORT end as SORT,pruef.IS_MANUAL,CASE WHEN pruef.MANUAL_TEXT IS NULL then '' else pruef.MANUAL_TEXT end as TEXT, pruef.RG_PRUEF_ID,pruef.MANUAL_SORT" & vbNewLine
            sql &= "from @schema.@table8 as asg" & vbNewLine
            sql &= "inner join @schema.@table6 as pruef on asg.ID1 = pruef.RG_PRUEF_ID" & vbNewLine
            sql &= "inner join @schema.@table0 as elem on pruef.RG_EL_HIST_ID = elem.RG_EL_HIST_ID" & vbNewLine
            sql &= "inner join @schema.@table1 as rg on elem.RG_ID = rg.RG_ID" & vbNewLine
            sql &= "inner join @schema.@table2 rgtyp on rg.RG_TYP_ID = rgtyp.RG_TYP_ID" & vbNewLine
            sql &= "left join @schema.@table5 as hk on pruef.RG_PRUEF_KATALOG_ID = hk.ID" & vbNewLine
            sql &= "left join" & vbNewLine
            sql &= " (select RG_EL_HIST_ID,RG_PRUEF_KATALOG_ID,Count(*) as Anzahl from @schema.@table7" & vbNewLine
            sql &= "  group by RG_EL_HIST_ID,RG_PRUEF_KATALOG_ID) as mass on pruef.RG_EL_HIST_ID = mass.RG_EL_HIST_ID and pruef.RG_PRUEF_KATALOG_ID= mass.RG_PRUEF_KATALOG_ID" & vbNewLine

            sql &= "where asg.STATUSNUM = 10 and "
            If EL_TYP_ID = 160 Then
                sql &= "asg.RG_ID = @rgid" & vbNewLine
            Else
                sql &= "asg.ID2 = @elid" & vbNewLine
            End If
            ' ORDER BY applies to the combined result and uses part one's column names SORT and
            ' NAME.
            sql &= "order by SORT,NAME" & vbNewLine
            ' The nine table names map to @table0 through @table8 in the order used above. All
            ' three parameters are always passed, whichever filter was chosen.
            Dim tPrueef As DataTable = ds.RunQuery(PrepareSql(sql, Table_ELEMENTE_HISTORIE, Table_Rundgang, Table_RundgangTyp, Table_ELEMENTE_DATEN, "RG_TYP_PRUEFUNGEN_ASSIGNS", "RG_TYP_PRUEFUNGEN_HAUPTKATALOG", Table_ELEMENTE_PRUEFUNGEN, Table_Massnahmen, "RG_ASSIGN"), ds.GetNewParameter("@elid", RG_EL_HIST_ID), ds.GetNewParameter("@art", Art), ds.GetNewParameter("@rgid", rg_id))
            Return tPrueef
        End If
        Return Nothing
    End Function

End Class
