' Shared data-access functions on DBLayer for round inspections: saving and deleting measures,
' reading and saving measurements, reading device data and the round type, and listing rounds.
' Each save method checks whether the row's ID is DBNull to choose between INSERT and UPDATE,
' writes a new Guid into the row on insert, and sends every column as a named parameter. SQL is
' written with @schema and @table placeholders and passed through PrepareSql with the matching
' table-name constants; multi-table queries use @table0, @table1 and so on in the order of the
' array given. The round listings repeat the same CASE that turns STATUSNUM into German status
' text and add empty LastUpdateUser and LastUpdateDate columns.
Imports System.Data.Common
Imports TORTERIO.BLL.FMCommon
Imports TORTERIO.XMLStructure
Imports Microsoft.Synchronization.Data.Server
Imports Microsoft.VisualBasic.FileIO
Imports System.Xml.Serialization
Imports TORTERIO.Interfaces
Imports TORTERIO.Common


Partial Public Class DBLayer

#Region "Table"
    Private Const Table_RundgangTyp As String = "RG_TYP"

#End Region

#Region "Massnahmen"

    ''' <summary>
    ''' Inserts the measure when Row("ID") is DBNull, otherwise updates it by ID, and returns the
    ''' row's ID in both cases so the caller gets the new key after an insert. The update leaves
    ''' RG_EL_HIST_ID, RG_ABSCHN_ID, RG_PRUEF_KATALOG_ID and CRDAT unchanged even though those
    ''' parameters are still passed.
    ''' </summary>
    Public Shared Function SaveMassnahme(ds As TORTERIODataSource, Row As DataRow) As Guid
        Dim Sql As String = ""
        If IsDBNull(Row("ID")) Then
            ' CRDAT is filled by the database clock through GETDATE(), not from the row, and only
            ' on insert.
            Sql = "INSERT INTO @schema.@table (ID,RG_EL_HIST_ID,RG_ABSCHN_ID,RG_PRUEF_KATALOG_ID,mn1,mn2,Prioritaet,ddat,edat,bem1,dv,gesPP,Status,Ersatzmassnahme,drf,prio2,ErsatzmassnahmeUID,Pers_durch_name,Pers_durch_pnr,Pers_pruef_name,Pers_pruef_pnr,CRDAT,TypUID,IsDeleted,Pers_durch_text,IS_EDITABLE)" & vbNewLine
            Sql &= "VALUES (@id,@histid,@abid,@katid,@mn1,@mn2,@pr,@ddat,@edat,@bem1,@dv,@ges,@stat,@ers,@drf,@pr2,@eru,@pdn,@pdp,@ppn,@ppp,GETDATE(),@typ,@isdel,@pdt,@editable)"

            ' The new key is written into the DataRow after the SQL is chosen and before the
            ' parameters are built, so @id carries it and the caller's row holds the key
            ' afterwards.
            Row("ID") = Guid.NewGuid
        Else
            Sql = "UPDATE @schema.@table SET mn1=@mn1,mn2=@mn2,Prioritaet=@pr,ddat=@ddat,edat=@edat,bem1=@bem1,dv=@dv,gesPP=@ges,Status=@stat,Ersatzmassnahme=@ers,drf=@drf,prio2=@pr2,ErsatzmassnahmeUID=@eru,Pers_durch_name=@pdn,Pers_durch_pnr=@pdp,Pers_pruef_name=@ppn,Pers_pruef_pnr=@ppp,TypUID=@typ,IsDeleted=@isdel,Pers_durch_text=@pdt,IS_EDITABLE=@editable WHERE ID=@id"

        End If

        ' ddat and edat are sent as strings: a value that is DBNull or fails DateTime.TryParse
        ' leaves the empty string, otherwise the parsed date goes through ToX14DateNulled. For
        ' example, a DBNull ddat sends "" for @ddat.
        Dim tmp As DateTime = Nothing
        Dim dd As String = ""
        If Not IsDBNull(Row("ddat")) AndAlso DateTime.TryParse(Row("ddat"), tmp) Then
            dd = ToX14DateNulled(tmp)
        End If
        Dim te As DateTime = Nothing
        Dim ed As String = ""
        If Not IsDBNull(Row("edat")) AndAlso DateTime.TryParse(Row("edat"), te) Then
            ed = ToX14DateNulled(te)
        End If
        ' The parameters are added in a different order than the SQL columns (@pdt comes before
        ' @pdp, @katid near the end), so the statement depends on parameters being matched by
        ' name.
        Dim lp As New List(Of DbParameter)
        lp.Add(ds.GetNewParameter("@id", Row("ID")))
        lp.Add(ds.GetNewParameter("@histid", Row("RG_EL_HIST_ID")))
        lp.Add(ds.GetNewParameter("@abid", Row("RG_ABSCHN_ID")))
        lp.Add(ds.GetNewParameter("@mn1", Row("mn1")))
        lp.Add(ds.GetNewParameter("@mn2", Row("mn2")))
        lp.Add(ds.GetNewParameter("@pr", Row("Prioritaet")))
        lp.Add(ds.GetNewParameter("@ddat", dd))
        lp.Add(ds.GetNewParameter("@edat", ed))
        lp.Add(ds.GetNewParameter("@bem1", Row("bem1")))
        lp.Add(ds.GetNewParameter("@dv", Row("dv")))
        lp.Add(ds.GetNewParameter("@ges", Row("gesPP")))
        lp.Add(ds.GetNewParameter("@stat", Row("Status")))
        lp.Add(ds.GetNewParameter("@ers", Row("Ersatzmassnahme")))
        lp.Add(ds.GetNewParameter("@drf", Row("drf")))
        lp.Add(ds.GetNewParameter("@pr2", Row("prio2")))
        lp.Add(ds.GetNewParameter("@eru", Row("ErsatzmassnahmeUID")))
        lp.Add(ds.GetNewParameter("@pdn", Row("Pers_durch_name")))
        lp.Add(ds.GetNewParameter("@pdt", Row("Pers_durch_text")))
        lp.Add(ds.GetNewParameter("@pdp", Row("Pers_durch_pnr")))
        lp.Add(ds.GetNewParameter("@ppn", Row("Pers_pruef_name")))
        lp.Add(ds.GetNewParameter("@ppp", Row("Pers_pruef_pnr")))
        lp.Add(ds.GetNewParameter("@typ", Row("TypUID")))
        lp.Add(ds.GetNewParameter("@katid", Row("RG_PRUEF_KATALOG_ID")))

        ' A DBNull IsDeleted is stored as False, and a DBNull IS_EDITABLE is stored as True.
        lp.Add(ds.GetNewParameter("@isdel", If(IsDBNull(Row("IsDeleted")), False, Row("IsDeleted"))))
        lp.Add(ds.GetNewParameter("@editable", If(IsDBNull(Row("IS_EDITABLE")), True, Row("IS_EDITABLE"))))
        ds.ExcecuteNonQuery(PrepareSql(Sql, Table_Massnahmen), lp.ToArray)
        ' Row("ID") is an Object here and is converted to the Guid return type.
        Return Row("ID")
    End Function
    ''' <summary>
    ''' Removes the measure row by ID with a DELETE instead of setting IsDeleted; an ID with no
    ''' matching row removes nothing.
    ''' </summary>
    Public Shared Sub DeleteMassnahme(ds As TORTERIODataSource, mid As Guid)
        Dim Sql As String = "DELETE FROM @schema.@table where ID=@id"
        ds.ExcecuteNonQuery(PrepareSql(Sql, Table_Massnahmen), ds.GetNewParameter("@id", mid))
    End Sub

#End Region

#Region "Messwert"
    ''' <summary>
    ''' Returns the non-deleted measurements for all history IDs that SelectRG_EL_HIST_IDs yields
    ''' from the given one, with the display text for unit and measurement type taken from the
    ''' lookup table. The result is passed to SetDefaultValues before it is returned.
    ''' </summary>
    Public Shared Function SelectMessungen(ds As TORTERIODataSource, RG_ABSCHN_ID As Guid, RG_EL_HIST_ID As Guid) As DataTable
        Dim RG_EL_HIST_IDs As List(Of String) = SelectRG_EL_HIST_IDs(ds, RG_EL_HIST_ID)
        ' The lookup table is joined twice, as e for Einheit and m for messa; the LEFT JOINs keep
        ' measurements whose unit or type has no lookup row, with NULL text.
        Dim Sql As String = "SELECT mess.*,e.VALUE_STR as Einheit_Text,m.VALUE_STR as messa_Text FROM @schema.@table0 as mess" & vbNewLine
        Sql &= "LEFT JOIN @schema.@table1 as e on mess.Einheit = e.ID" & vbNewLine
        Sql &= "LEFT JOIN @schema.@table1 as m on mess.messa = m.ID" & vbNewLine
        ' The ID list is put into the SQL text as quoted literals: for IDs a and b, Join gives
        ' a','b and the clause reads IN ('a','b').
        Sql &= "WHERE RG_EL_HIST_ID in ('" & Join(RG_EL_HIST_IDs.ToArray(), "','") & "') AND mess.IsDeleted = 0"

        Dim dt As DataTable = ds.RunQuery(PrepareSql(Sql, New String() {Table_Messungen, Table_Lookup_Valus}))

        SetDefaultValues(dt)

        Return dt
    End Function
    ''' <summary>
    ''' Same insert-or-update pattern as SaveMassnahme for a measurement row: a DBNull ID selects
    ''' INSERT and gets a new Guid, anything else updates by ID and keeps the history and section
    ''' IDs. messdat is passed unchanged without date parsing.
    ''' </summary>
    Public Shared Function SaveMessung(ds As TORTERIODataSource, Row As DataRow) As Guid
        Dim Sql As String = ""
        If IsDBNull(Row("ID")) Then
            Sql = "INSERT INTO @schema.@table (ID,RG_EL_HIST_ID,RG_ABSCHN_ID,messw,Einheit,mess_wo,messa,mssg_bem,nbel,kbel,IsDeleted,messdat)" & vbNewLine
            Sql &= "VALUES (@id,@histid,@absid,@messw,@einh,@wo,@art,@bem,@nbel,@kbel,@del,@mdate)"

            Row("ID") = Guid.NewGuid
        Else
            Sql = "UPDATE @schema.@table SET messw=@messw,Einheit=@einh,mess_wo=@wo,messa=@art,mssg_bem=@bem,nbel=@nbel,kbel=@kbel,IsDeleted=@del,messdat=@mdate WHERE ID=@id"
        End If

        Dim lp As New List(Of DbParameter)
        lp.Add(ds.GetNewParameter("@id", Row("ID")))
        lp.Add(ds.GetNewParameter("@histid", Row("RG_EL_HIST_ID")))
        lp.Add(ds.GetNewParameter("@absid", Row("RG_ABSCHN_ID")))

        lp.Add(ds.GetNewParameter("@messw", Row("messw")))
        lp.Add(ds.GetNewParameter("@einh", Row("Einheit")))
        lp.Add(ds.GetNewParameter("@wo", Row("mess_wo")))
        lp.Add(ds.GetNewParameter("@art", Row("messa")))
        lp.Add(ds.GetNewParameter("@bem", Row("mssg_bem")))
        lp.Add(ds.GetNewParameter("@nbel", Row("nbel")))
        lp.Add(ds.GetNewParameter("@kbel", Row("kbel")))
        ' A DBNull IsDeleted is stored as False so the row stays visible to SelectMessungen, which
        ' filters on IsDeleted = 0.
        lp.Add(ds.GetNewParameter("@del", If(IsDBNull(Row("IsDeleted")), False, Row("IsDeleted"))))
        lp.Add(ds.GetNewParameter("@mdate", Row("messdat")))

        ds.ExcecuteNonQuery(PrepareSql(Sql, Table_Messungen), lp.ToArray)
        Return Row("ID")
    End Function

#End Region

#Region "Gerätedaten"
    ''' <summary>
    ''' Reads the history row of one element of type 30 together with its name/value data rows and
    ''' passes the result to PivotTable with RG_EL_HIST_ID as key, EL_DATEN_NAME as name column and
    ''' EL_DATEN_WERT as value column.
    ''' </summary>
    Public Shared Function SelectGeraeteByElementID(ds As TORTERIODataSource, RG_EL_HIST_ID As Guid) As DataTable
        Dim Sql As String = "SELECT hist.*, data.EL_DATEN_NAME,data.EL_DATEN_WERT" & vbNewLine
        Sql &= "FROM @schema.@table0 as hist" & vbNewLine
        ' The LEFT JOIN yields one row per data entry, each repeating the history columns; for one
        ' history row with three data entries the query returns three rows before pivoting, and a
        ' history row with no data still returns one row with NULL name and value.
        Sql &= "LEFT JOIN @schema.@table1 as data on hist.RG_EL_HIST_ID=data.RG_EL_HIST_ID" & vbNewLine
        ' The Guid is put into the SQL text as a quoted string; if the element's EL_TYP_ID is not
        ' 30, the query returns no rows.
        Sql &= "where hist.RG_EL_HIST_ID = '" & RG_EL_HIST_ID.ToString & "' and hist.EL_TYP_ID = 30" & vbNewLine

        Return TORTERIO.BLL.FMCommon.PivotTable(ds.RunQuery(PrepareSql(Sql, New String() {Table_ELEMENTE_HISTORIE, Table_ELEMENTE_DATEN})), "RG_EL_HIST_ID", "EL_DATEN_NAME", "EL_DATEN_WERT")
    End Function
#End Region

#Region "Rundgang-Art"
    ''' <summary>
    ''' Reads the ART data value of a history element and returns it as a Guid. A DBNull or Nothing
    ''' from GetValue gives Guid.Empty; text that is not in Guid format makes New Guid throw a
    ''' FormatException.
    ''' </summary>
    Public Shared Function SelectRundgangart(ds As TORTERIODataSource, RG_EL_HIST_ID As Guid) As Guid
        Dim Sql As String = "SELECT EL_DATEN_WERT FROM @schema.@table WHERE RG_EL_HIST_ID = @elid AND EL_DATEN_NAME = 'ART'"
        Dim rgart = ds.GetValue(PrepareSql(Sql, Table_ELEMENTE_DATEN), ds.GetNewParameter("@elid", RG_EL_HIST_ID))
        If IsDBNull(rgart) OrElse rgart Is Nothing Then
            Return Guid.Empty
        Else
            Return New Guid(rgart.ToString)
        End If
    End Function
#End Region

#Region "Rundgang"
    ''' <summary>
    ''' Returns every round whose STATUSNUM is not 50, plus the two empty-string columns
    ''' LastUpdateUser and LastUpdateDate that every round query in this file adds.
    ''' </summary>
    Public Shared Function SelectRundgang(ds As TORTERIODataSource) As DataTable
        Dim Sql As String = "select *,'' as LastUpdateUser,'' as LastUpdateDate from @schema.@table where STATUSNUM <> 50"
        Return ds.RunQuery(PrepareSql(Sql, Table_Rundgang))
    End Function

    ''' <summary>
    ''' Lists all rounds with type name, status text, creator and last editor names, duration, round
    ''' kind, branch name and description, property fields and a first-inspection flag, newest CRDAT
    ''' first. The [BGH] tables are named directly in the SQL text, so PrepareSql receives only the
    ''' round table name.
    ''' </summary>
    Public Shared Function SelectRundgangListe(ds As TORTERIODataSource) As DataTable
        Dim Sql As String = ""
        Sql &= "select rg.*,rgtyp.NAME as RG_TYP_NAME,rgtyp.DEFAULT_REPORT,'' as LastUpdateUser,'' as LastUpdateDate," & vbNewLine
        ' A STATUSNUM not listed in the CASE gives a NULL STATUS_TEXT.
        Sql &= "case rg.statusnum" & vbNewLine
        Sql &= vbTab & "when 10 then 'Erstellt'" & vbNewLine
        Sql &= "When 20 Then 'Daten hinzugefügt'" & vbNewLine
        Sql &= "when 30 then 'Ausgecheckt'" & vbNewLine
        Sql &= "When 35 Then 'Onlinebearbeitung'" & vbNewLine
        Sql &= "when 40 then 'Eingecheckt'" & vbNewLine
        Sql &= "When 50 Then 'Abgeschlossen'" & vbNewLine
        Sql &= "when 60 then 'Gelöscht'" & vbNewLine
        Sql &= "End As STATUS_TEXT," & vbNewLine
        Sql &= "rg.crdat,ixUserCr.Name as CRUser,rg.chdat,ixUserCh.Name as CHUser," & vbNewLine
        ' The duration value is split into hours and minutes with integer division and modulo: a
        ' stored 135 becomes '2 h 15 min', and DAUER_WERT keeps the raw value.
        Sql &= "convert(nvarchar,data_DAUER.EL_DATEN_WERT / 60) + ' h ' + convert(nvarchar,data_DAUER.EL_DATEN_WERT % 60) + ' min' as DAUER,data_DAUER.EL_DATEN_WERT as DAUER_WERT," & vbNewLine
        Sql &= "lookup_ART.VALUE_STR as RG_ART,lookup_ART.ID as RG_ART_ID, p.NAME as Ast_Name, p.DESCRIPTION" & vbNewLine
        ' ERSTBEGEHUNG is 1 only when the RG_ERSTBEGEHUNG value is exactly the text 'True'; a
        ' missing data row or any other text gives 0.
        Sql &= ",l.liegid, l.wirtschaftskoerper,CONVERT(bit, case when data_Erst.EL_DATEN_WERT = 'True' then 1 else 0 end) ERSTBEGEHUNG" & vbNewLine
        Sql &= "from [BGH].[RG] As rg" & vbNewLine
        Sql &= "left join (select RG_EL_HIST_ID,EL_DATEN_WERT from [BGH].[RG_ELEMENTE_HISTORIE_DATEN] where EL_DATEN_NAME='LIEGID') As data_lieg  On data_lieg.RG_EL_HIST_ID  = rg.RG_ID" & vbNewLine
        Sql &= "left join (select RG_EL_HIST_ID,EL_DATEN_WERT from [BGH].[RG_ELEMENTE_HISTORIE_DATEN] where EL_DATEN_NAME='DAUER' ) as data_DAUER on data_DAUER.RG_EL_HIST_ID = rg.RG_ID " & vbNewLine
        Sql &= "left join (select RG_EL_HIST_ID,EL_DATEN_WERT from [BGH].[RG_ELEMENTE_HISTORIE_DATEN] where EL_DATEN_NAME='RG_ART') as data_ART   on data_ART.RG_EL_HIST_ID   = rg.RG_ID" & vbNewLine
        Sql &= "left join (select RG_EL_HIST_ID,EL_DATEN_WERT from [BGH].[RG_ELEMENTE_HISTORIE_DATEN] where EL_DATEN_NAME='RG_ERSTBEGEHUNG') as data_Erst   on data_Erst.RG_EL_HIST_ID   = rg.RG_ID" & vbNewLine
        Sql &= "left join [BGH].[RG_LOOKUP] as lookup_ART on data_ART.EL_DATEN_WERT = lookup_ART.ID" & vbNewLine
        ' The inner joins on round type, element history and pidx drop rounds without a matching
        ' row there, and each round appears once for every history element of type 30 it has (see
        ' the WHERE clause).
        Sql &= "INNER JOIN [BGH].[RG_TYP] as rgtyp on rg.RG_TYP_ID = rgtyp.RG_TYP_ID" & vbNewLine
        Sql &= "LEFT JOIN ixUser as ixUserCr on rg.cruid = ixUserCr.id" & vbNewLine
        Sql &= "LEFT JOIN ixUser as ixUserCh on rg.chuid = ixUserCh.id" & vbNewLine
        Sql &= "inner join [BGH].RG_ELEMENTE_HISTORIE el on rg.RG_ID = el.RG_ID" & vbNewLine
        Sql &= "inner join torterio_dox.pidx p on el.el_id = p.HID" & vbNewLine
        Sql &= "left join t_liegenschaft l on data_lieg.EL_DATEN_WERT = l.liegid" & vbNewLine
        Sql &= "where EL_TYP_ID = 30" & vbNewLine
        Sql &= "order by rg.crdat desc"
        ' Runs through RunQueryTimeOut with 1000 as the timeout value instead of the plain
        ' RunQuery.
        Return ds.RunQueryTimeOut(PrepareSql(Sql, Table_Rundgang), 1000)
    End Function

    ''' <summary>
    ''' Same listing, restricted to rounds whose OBJID data value equals objId. The inner joins on
    ''' the LIEGID and OBJID data rows exclude rounds that lack either one. There is no branch or
    ''' property column and no filter on element type.
    ''' </summary>
    Public Shared Function SelectRundgangListe(ds As TORTERIODataSource, objId As String) As DataTable
        Dim Sql As String = ""
        Sql &= "select rg.*,rgtyp.NAME as RG_TYP_NAME,rgtyp.DEFAULT_REPORT,'' as LastUpdateUser,'' as LastUpdateDate," & vbNewLine
        Sql &= "case rg.statusnum" & vbNewLine
        Sql &= vbTab & "when 10 then 'Erstellt'" & vbNewLine
        Sql &= "When 20 Then 'Daten hinzugefügt'" & vbNewLine
        Sql &= "when 30 then 'Ausgecheckt'" & vbNewLine
        Sql &= "When 35 Then 'Onlinebearbeitung'" & vbNewLine
        Sql &= "when 40 then 'Eingecheckt'" & vbNewLine
        Sql &= "When 50 Then 'Abgeschlossen'" & vbNewLine
        Sql &= "when 60 then 'Gelöscht'" & vbNewLine
        Sql &= "End As STATUS_TEXT," & vbNewLine
        Sql &= "rg.crdat,ixUserCr.Name as CRUser,rg.chdat,ixUserCh.Name as CHUser," & vbNewLine
        Sql &= "convert(nvarchar,data_DAUER.EL_DATEN_WERT / 60) + ' h ' + convert(nvarchar,data_DAUER.EL_DATEN_WERT % 60) + ' min' as DAUER,data_DAUER.EL_DATEN_WERT as DAUER_WERT," & vbNewLine
        Sql &= "lookup_ART.VALUE_STR as RG_ART,lookup_ART.ID as RG_ART_ID,CONVERT(bit, case when data_Erst.EL_DATEN_WERT = 'True' then 1 else 0 end) ERSTBEGEHUNG" & vbNewLine
        Sql &= "from [BGH].[RG] As rg" & vbNewLine
        ' Unlike the other overload, duration and kind are joined directly on the data table with
        ' the name in the ON clause instead of through filtered subqueries.
        Sql &= "inner join [BGH].[RG_ELEMENTE_HISTORIE_DATEN] As data On data.RG_EL_HIST_ID = rg.RG_ID And data.EL_DATEN_NAME='LIEGID'" & vbNewLine
        Sql &= "inner join [BGH].[RG_ELEMENTE_HISTORIE_DATEN] as data_obj on data_obj.RG_EL_HIST_ID = rg.RG_ID and data_obj.EL_DATEN_NAME='OBJID'" & vbNewLine
        Sql &= "left join [BGH].[RG_ELEMENTE_HISTORIE_DATEN] as data_DAUER on data_DAUER.RG_EL_HIST_ID = rg.RG_ID and data_DAUER.EL_DATEN_NAME='DAUER'" & vbNewLine
        Sql &= "left join [BGH].[RG_ELEMENTE_HISTORIE_DATEN] as data_ART on data_ART.RG_EL_HIST_ID = rg.RG_ID and data_ART.EL_DATEN_NAME='RG_ART'" & vbNewLine
        Sql &= "left join [BGH].[RG_LOOKUP] as lookup_ART on data_ART.EL_DATEN_WERT = lookup_ART.ID" & vbNewLine
        Sql &= "left join (select RG_EL_HIST_ID,EL_DATEN_WERT from [BGH].[RG_ELEMENTE_HISTORIE_DATEN] where EL_DATEN_NAME='RG_ERSTBEGEHUNG') as data_Erst   on data_Erst.RG_EL_HIST_ID   = rg.RG_ID" & vbNewLine
        Sql &= "INNER JOIN [BGH].[RG_TYP] as rgtyp on rg.RG_TYP_ID = rgtyp.RG_TYP_ID" & vbNewLine
        Sql &= "LEFT JOIN ixUser as ixUserCr on rg.cruid = ixUserCr.id" & vbNewLine
        Sql &= "LEFT JOIN ixUser as ixUserCh on rg.chuid = ixUserCh.id" & vbNewLine
        Sql &= "where data_obj.EL_DATEN_WERT=@objid" & vbNewLine
        Sql &= "order by rg.crdat desc"
        Return ds.RunQuery(PrepareSql(Sql, Table_Rundgang), ds.GetNewParameter("@objid", objId))
    End Function


    ''' <summary>
    ''' Same listing, restricted to rounds having a data entry whose name starts with HID and whose
    ''' value equals HID, and an APPSPACE entry equal to appSpace. Both are inner joins, so a round
    ''' missing either entry is not returned.
    ''' </summary>
    Public Shared Function SelectRundgangListeForHID(ds As TORTERIODataSource, HID As String, appSpace As String) As DataTable
        Dim Sql As String = ""
        Sql &= "select rg.*,rgtyp.NAME as RG_TYP_NAME,rgtyp.DEFAULT_REPORT,'' as LastUpdateUser,'' as LastUpdateDate," & vbNewLine
        Sql &= "case rg.statusnum" & vbNewLine
        Sql &= vbTab & "when 10 then 'Erstellt'" & vbNewLine
        Sql &= "When 20 Then 'Daten hinzugefügt'" & vbNewLine
        Sql &= "when 30 then 'Ausgecheckt'" & vbNewLine
        Sql &= "When 35 Then 'Onlinebearbeitung'" & vbNewLine
        Sql &= "when 40 then 'Eingecheckt'" & vbNewLine
        Sql &= "When 50 Then 'Abgeschlossen'" & vbNewLine
        Sql &= "when 60 then 'Gelöscht'" & vbNewLine
        Sql &= "End As STATUS_TEXT," & vbNewLine
        Sql &= "rg.crdat,ixUserCr.Name as CRUser,rg.chdat,ixUserCh.Name as CHUser," & vbNewLine
        Sql &= "convert(nvarchar,data_DAUER.EL_DATEN_WERT / 60) + ' h ' + convert(nvarchar,data_DAUER.EL_DATEN_WERT % 60) + ' min' as DAUER,data_DAUER.EL_DATEN_WERT as DAUER_WERT," & vbNewLine
        Sql &= "lookup_ART.VALUE_STR as RG_ART,lookup_ART.ID as RG_ART_ID,CONVERT(bit, case when data_Erst.EL_DATEN_WERT = 'True' then 1 else 0 end) ERSTBEGEHUNG" & vbNewLine
        Sql &= "from [BGH].[RG] As rg" & vbNewLine
        ' LIKE 'HID%' lets any data name beginning with HID carry the searched value, so a match
        ' on any such entry is enough.
        Sql &= "inner join [BGH].[RG_ELEMENTE_HISTORIE_DATEN] As data_HID On data_HID.RG_EL_HIST_ID = rg.RG_ID And data_HID.EL_DATEN_NAME like 'HID%'" & vbNewLine
        Sql &= "inner join [BGH].[RG_ELEMENTE_HISTORIE_DATEN] as data_APP on data_APP.RG_EL_HIST_ID = rg.RG_ID and data_APP.EL_DATEN_NAME='APPSPACE'" & vbNewLine
        Sql &= "left join [BGH].[RG_ELEMENTE_HISTORIE_DATEN] as data_DAUER on data_DAUER.RG_EL_HIST_ID = rg.RG_ID and data_DAUER.EL_DATEN_NAME='DAUER'" & vbNewLine
        Sql &= "left join [BGH].[RG_ELEMENTE_HISTORIE_DATEN] as data_ART on data_ART.RG_EL_HIST_ID = rg.RG_ID and data_ART.EL_DATEN_NAME='RG_ART'" & vbNewLine
        Sql &= "left join (select RG_EL_HIST_ID,EL_DATEN_WERT from [BGH].[RG_ELEMENTE_HISTORIE_DATEN] where EL_DATEN_NAME='RG_ERSTBEGEHUNG') as data_Erst   on data_Erst.RG_EL_HIST_ID   = rg.RG_ID" & vbNewLine
        Sql &= "left join [BGH].[RG_LOOKUP] as lookup_ART on data_ART.EL_DATEN_WERT = lookup_ART.ID" & vbNewLine
        Sql &= "INNER JOIN [BGH].[RG_TYP] as rgtyp on rg.RG_TYP_ID = rgtyp.RG_TYP_ID" & vbNewLine
        Sql &= "LEFT JOIN ixUser as ixUserCr on rg.cruid = ixUserCr.id" & vbNewLine
        Sql &= "LEFT JOIN ixUser as ixUserCh on rg.chuid = ixUserCh.id" & vbNewLine
        Sql &= "where data_HID.EL_DATEN_WERT=@hid AND data_APP.EL_DATEN_WERT=@app" & vbNewLine
        Sql &= "order by rg.crdat desc"
        Return ds.RunQuery(PrepareSql(Sql, Table_Rundgang), ds.GetNewParameter("@hid", HID), ds.GetNewParameter("@app", appSpace))
    End Function

    Public Shared Function SelectRundgangOnline(ds As TORTERIODataSource, rgId As Guid) As DataTable
        Dim Sql As String = "select rg.*,rgtyp.NAME as RG_TYP_NAME,rgtyp.DEFAULT_REPORT,'' as LastUpdateUser,'' as LastUpdateDate," & vbNewLine
        Sql &= "case rg.statusnum" & vbNewLine
        Sql &= vbTab & "when 10 then 'Erstellt'" & vbNewLine
        Sql &= "When 20 Then 'Daten hinzugefügt'" & vbNewLine
        Sql &= "when 30 then 'Ausgecheckt'" & vbNewLine
        Sql &= "When 35 Then 'Onlinebearbeitung'" & vbNewLine
        Sql &= "when 40 then 'Eingecheckt'" & vbNewLine
        Sql &= "When 50 Then 'Abgeschlossen'" & vbNewLine
        Sql &= "when 60 then 'Gelöscht'" & vbNewLine
        Sql &= "End As STATUS_TEXT," & vbNewLine
        Sql &= "rg.crdat,ixUserCr.Name as CRUser,rg.chdat,ixUserCh.Name as CHUser," & vbNewLine
        Sql &= "convert(nvarchar,data_DAUER.EL_DATEN_WERT / 60) + ' h ' + convert(nvarchar,data_DAUER.EL_DATEN_WERT % 60) + ' min' as DAUER,data_DAUER.EL_DATEN_WERT as DAUER_WERT," & vbNewLine
        Sql &= "lookup_ART.VALUE_STR as RG_ART,lookup_ART.ID as RG_ART_ID" & vbNewLine
        Sql &= "from @schema.@table0 as rg" & vbNewLine
        Sql &= "INNER JOIN @schema.@table1 as rgtyp on rg.RG_TYP_ID = rgtyp.RG_TYP_ID" & vbNewLine
        ' The element data table is joined twice under different aliases, once for the DAUER entry
        ' and once for the RG_ART entry.
        Sql &= "left join @schema.@table2 as data_DAUER on data_DAUER.RG_EL_HIST_ID = rg.RG_ID and data_DAUER.EL_DATEN_NAME='DAUER'" & vbNewLine
        Sql &= "left join @schema.@table2 as data_ART on data_ART.RG_EL_HIST_ID = rg.RG_ID and data_ART.EL_DATEN_NAME='RG_ART'" & vbNewLine
        Sql &= "left join @schema.@table3 as lookup_ART on data_ART.EL_DATEN_WERT = lookup_ART.ID" & vbNewLine
        Sql &= "LEFT JOIN ixUser as ixUserCr on rg.cruid = ixUserCr.id" & vbNewLine
        Sql &= "LEFT JOIN ixUser as ixUserCh on rg.chuid = ixUserCh.id" & vbNewLine
        Sql &= "WHERE rg.RG_ID=@rgid"
        Return ds.RunQuery(PrepareSql(Sql, New String() {Table_Rundgang, Table_RundgangTyp, Table_ELEMENTE_DATEN, Table_Lookup_Valus}), ds.GetNewParameter("@rgid", rgId))
    End Function

    ''' <summary>
    ''' Reads one round by RG_ID with type name, default report, status text and formatted duration
    ''' only; the creator and editor names and the round kind are not joined.
    ''' </summary>
    Public Shared Function SelectRundgang(ds As TORTERIODataSource, rgId As Guid) As DataTable
        Dim Sql As String = "select rg.*,rgtyp.NAME as RG_TYP_NAME,rgtyp.DEFAULT_REPORT,'' as LastUpdateUser,'' as LastUpdateDate," & vbNewLine
        Sql &= "case rg.statusnum" & vbNewLine
        Sql &= vbTab & "when 10 then 'Erstellt'" & vbNewLine
        Sql &= "When 20 Then 'Daten hinzugefügt'" & vbNewLine
        Sql &= "when 30 then 'Ausgecheckt'" & vbNewLine
        Sql &= "When 35 Then 'Onlinebearbeitung'" & vbNewLine
        Sql &= "when 40 then 'Eingecheckt'" & vbNewLine
        Sql &= "When 50 Then 'Abgeschlossen'" & vbNewLine
        Sql &= "when 60 then 'Gelöscht'" & vbNewLine
        Sql &= "End As STATUS_TEXT," & vbNewLine

        ' The duration is converted to nvarchar and then explicitly to int before division, so a
        ' stored '90' becomes '1 h 30 min'; a value that is not an integer makes the conversion
        ' fail and the query raise an error, while a missing DAUER row gives NULL.
        Sql &= "convert(nvarchar,convert(int,convert(nvarchar,data_DAUER.EL_DATEN_WERT)) / 60) + ' h ' + convert(nvarchar,convert(int,convert(nvarchar,data_DAUER.EL_DATEN_WERT)) % 60) + ' min' as DAUER" & vbNewLine
        Sql &= "from @schema.@table0 as rg" & vbNewLine
        Sql &= "INNER JOIN @schema.@table1 as rgtyp on rg.RG_TYP_ID = rgtyp.RG_TYP_ID" & vbNewLine
        Sql &= "left join @schema.@table2 as data_DAUER on data_DAUER.RG_EL_HIST_ID = rg.RG_ID and data_DAUER.EL_DATEN_NAME='DAUER'" & vbNewLine
        Sql &= "WHERE rg.RG_ID=@rgid"
        Return ds.RunQuery(PrepareSql(Sql, New String() {Table_Rundgang, Table_RundgangTyp, Table_ELEMENTE_DATEN}), ds.GetNewParameter("@rgid", rgId))
    End Function

#End Region

End Class
