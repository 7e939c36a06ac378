' Keeps the bgh schema copies of room, door, window, property, person and localization data in
' step with their source tables, and reads and writes the records a walkthrough attaches to its
' elements: activities, measures and orders. UpdateRKVDaten and UpdateAuftragDaten copy source
' rows into bgh tables. Most of the read methods first widen one element history id to every
' history id of the same element through SelectRG_EL_HIST_IDs, so data recorded in earlier rounds
' stays visible. Queries written with @schema and @table tokens go through PrepareSql with the
' table names in token order (@table0, @table1, …).
Imports TORTERIO.XMLStructure
Imports System.Data.Common


Partial Public Class DBLayer
    'TABLES

#Region "Update Procedures"
    ''' <summary>
    ''' Runs nine statements one after another, each as its own command, and returns nothing. Most
    ''' are insert-select copies that skip rows whose key already exists in the bgh target, so
    ''' rerunning adds only new source rows. Source rows whose values changed are not refreshed,
    ''' except persons, who get a separate update. Localization resources are replaced in full.
    ''' </summary>
    Public Shared Sub UpdateRKVDaten()

        'Objekte
        'Tueren
        Dim sqlqrrtuer As String = "insert into bgh.qrr_tuer ( [RKV_ID],[BREITE],[HOEHE],[OL] ,[REINIGUNGSFLAECHE],[MATERIAL],"
        sqlqrrtuer &= vbNewLine
        sqlqrrtuer &= "[FARBE],[SONDERFUNKTIONEN],[ZU_RAUM_INNEN],[ZU_RAUM_AUSSEN],[TUER_ID],[TUERNUMMER])"
        sqlqrrtuer &= vbNewLine
        sqlqrrtuer &= "select [RKV_ID],[BREITE],[HOEHE],[OL] ,[REINIGUNGSFLAECHE],[MATERIAL],"
        sqlqrrtuer &= vbNewLine
        sqlqrrtuer &= "[FARBE],[SONDERFUNKTIONEN],[ZU_RAUM_INNEN],[ZU_RAUM_AUSSEN],[TUER_ID],[TUERNUMMER] from QRR_TUER"
        sqlqrrtuer &= vbNewLine
        sqlqrrtuer &= "where rkv_id not in (select rkv_id from bgh.qrr_tuer)"
        sqlqrrtuer &= vbNewLine
        sqlqrrtuer &= vbNewLine
        DataSource.ExcecuteNonQuery(sqlqrrtuer)

        'Fenster
        Dim sqlrgfenster As String = "insert into bgh.qrr_fenster ([RKV_ID],[WEITE] ,[HOEHE],[OL],[REINIGUNGSFLAECHE],[PARAPET],[F_BKL],[OEFFENBARKEIT]"
        sqlrgfenster &= vbNewLine
        sqlrgfenster &= ",[SONNENSCHUTZ],[MATERIAL],[FARBE],[SONDERFUNKTIONEN],[SONDERNUTZUNG],[ZU_RAUM_INNEN],[ZU_RAUM_AUSSEN])"
        sqlrgfenster &= vbNewLine
        sqlrgfenster &= "select [RKV_ID],[WEITE] ,[HOEHE],[OL],[REINIGUNGSFLAECHE],[PARAPET],[F_BKL],[OEFFENBARKEIT]"
        sqlrgfenster &= vbNewLine
        sqlrgfenster &= ",[SONNENSCHUTZ],[MATERIAL],[FARBE],[SONDERFUNKTIONEN],[SONDERNUTZUNG],[ZU_RAUM_INNEN],[ZU_RAUM_AUSSEN] from qrr_fenster"
        sqlrgfenster &= vbNewLine
        sqlrgfenster &= "where rkv_id not in (select rkv_id from bgh.qrr_fenster)"
        sqlrgfenster &= vbNewLine
        sqlrgfenster &= vbNewLine
        DataSource.ExcecuteNonQuery(sqlrgfenster)

        'Räume
        Dim sqlrgraum As String = "insert into bgh.qrr_raum ([ID],[RKV_ID],[DWG_NAME],[HANDLE],[BODENBELAG],[NUTZUNG],[FLAECHE],[HOEHE],[TUERSNR],[RAUMBUCHNUMMER])"
        sqlrgraum &= vbNewLine
        sqlrgraum &= "select [ID],[RKV_ID],[DWG_NAME],[HANDLE],[BODENBELAG],[NUTZUNG],[FLAECHE],[HOEHE],[TUERSNR],[RAUMBUCHNUMMER] from qrr_raum"
        sqlrgraum &= vbNewLine
        sqlrgraum &= "WHERE id not in (select id from bgh.qrr_raum)"
        sqlrgraum &= vbNewLine
        sqlrgraum &= vbNewLine
        DataSource.ExcecuteNonQuery(sqlrgraum)

        'Liegenschaften in einem eigenen Feld zusammen fassen Liegenschaft (12346573-000)
        Dim sqlrgliega As String = "insert into bgh.qrr_objekt_historie (ID,LIEGID,OBJID,IM,BIS,EREIGNIS,PROJEKTNUMMER,BEZ,Objekttyp,Wirtschaftskoerper,Projektname,Sort,IsObjekt,RKV_ID)"
        sqlrgliega &= vbNewLine
        sqlrgliega &= "select his.*, obj.BEZ, lig.Objekttyp, lig.Wirtschaftskoerper + ' (' + his.LIEGID + '-' + his.OBJID + ')' Wirtschaftskoerper, prj.Projektname,"
        sqlrgliega &= vbNewLine
        ' Sort takes BIS only when IM is an empty string; a NULL IM leaves Sort NULL.
        sqlrgliega &= "case when len(im) = 0 then BIS else IM end Sort,"
        sqlrgliega &= vbNewLine
        sqlrgliega &= "case when his.OBJID = '000' then 'LIG' else 'OBJ' end IsObjekt,"
        sqlrgliega &= vbNewLine
        sqlrgliega &= "his.liegid + '-' + his.objid as RKV_ID"
        sqlrgliega &= vbNewLine
        sqlrgliega &= "from T_OBJEKT_HISTORIE his"
        sqlrgliega &= vbNewLine
        sqlrgliega &= "left join T_OBJEKT obj on his.LIEGID = obj.LIEGID and his.OBJID = obj.OBJID"
        sqlrgliega &= vbNewLine
        sqlrgliega &= "left join T_LIEGENSCHAFT lig on his.LIEGID = lig.LIEGID"
        sqlrgliega &= vbNewLine
        sqlrgliega &= "left join T_BAUP_PROJEKTDATEN prj on his.PROJEKTNUMMER = prj.Projektnr"
        sqlrgliega &= vbNewLine
        sqlrgliega &= "where his.id not in (select id from bgh.qrr_objekt_historie)"
        sqlrgliega &= vbNewLine
        sqlrgliega &= vbNewLine
        DataSource.ExcecuteNonQuery(sqlrgliega)

        ' select * fills (ID, Bezeichnung) by position, so t_fms_person_typ must have exactly
        ' these two columns in this order.
        Dim sqlrgfmstyp As String = "insert into bgh.rg_fms_person_typ (ID,Bezeichnung)"
        sqlrgfmstyp &= vbNewLine
        sqlrgfmstyp &= "select * from t_fms_person_typ where ID not in (select id from bgh.rg_fms_person_typ)"
        sqlrgfmstyp &= vbNewLine
        sqlrgfmstyp &= vbNewLine
        DataSource.ExcecuteNonQuery(sqlrgfmstyp)

        'RG FMS Person
        Dim sqlrgfms As String = "insert into bgh.rg_fms_person (DVERNR, pnr,ident,VNAM,FNAM,DSTNRK,DSTNRZ,DSTNRZK,PersType,ORGBEZ,PENSDT,AUSDAT)"
        sqlrgfms &= vbNewLine
        sqlrgfms &= "SELECT t.DVERNR, t.PNR, t.IDENT, t.VNAM, t.FNAM, t.DSTNRK, t.DSTNRZ, t.DSTNRZK, t.PersType, t.ORGBEZ, t.PENSDT, t.AUSDAT"
        sqlrgfms &= vbNewLine
        sqlrgfms &= "FROM T_FMS_PERSON as t"
        sqlrgfms &= vbNewLine
        sqlrgfms &= "left join bgh.rg_fms_person as r on t.pnr=r.pnr and t.dvernr=r.dvernr"
        sqlrgfms &= vbNewLine
        ' AUSDAT and PENSDT are text read as day in characters 1-2, month in 4-5 and year in 7-10.
        ' They are reassembled as yyyymmdd and compared as strings with today's date built the
        ' same way, zero-padded. A person is copied only if both dates are empty or NULL or later
        ' than today.
        sqlrgfms &= "WHERE (ISNULL(t.AUSDAT,'') = '' OR substring(t.AUSDAT,7,4) + substring(t.ausdat,4,2) + substring(t.ausdat,1,2) > convert(varchar,DATEPART(YEAR,getdate())) + right('00' + convert(varchar,datepart(MONTH,getdate())),2) + right('00' + convert(varchar,DATEPART(DAY,getdate())),2)) "
        sqlrgfms &= vbNewLine
        sqlrgfms &= "AND (ISNULL(t.PENSDT,'') = '' OR substring(t.PENSDT,7,4) + substring(t.PENSDT,4,2) + substring(t.PENSDT,1,2) > convert(varchar,DATEPART(YEAR,getdate())) + right('00' + convert(varchar,datepart(MONTH,getdate())),2) + right('00' + convert(varchar,DATEPART(DAY,getdate())),2))"
        sqlrgfms &= vbNewLine
        sqlrgfms &= "and r.pnr is null"
        sqlrgfms &= vbNewLine
        sqlrgfms &= vbNewLine
        DataSource.ExcecuteNonQuery(sqlrgfms)

        ' Refreshes every matched person from the source, including those the insert filter would
        ' now exclude for an exit or pension date. PersType and DSTNRZ are written only on insert
        ' and never refreshed here.
        Dim sqlUpdate As String = "update bgh.rg_fms_person set ident = t.IDENT, VNAM = t.VNAM, FNAM = t.FNAM, DSTNRK = t.DSTNRK, " _
& vbNewLine _
& "DSTNRZK = t.DSTNRZK, ORGBEZ = t.ORGBEZ, " _
& vbNewLine _
& "PENSDT = t.PENSDT, AUSDAT = t.AUSDAT" _
& vbNewLine _
& "FROM bgh.rg_fms_person r" _
& vbNewLine _
& "inner join T_FMS_PERSON as t on t.pnr=r.pnr and t.dvernr=r.dvernr"

        DataSource.ExcecuteNonQuery(sqlUpdate)

        ' Fills the history-id-to-element-id map that SelectRG_EL_HIST_IDs joins on. Rows of
        ' rounds with STATUSNUM 60 are left out, and ids already mapped are skipped.
        Dim sqlrghist As String = "insert into bgh.rg_el_hist_id_el_id (RG_EL_HIST_ID,EL_ID)"
        sqlrghist &= vbNewLine
        sqlrghist &= "select el.RG_EL_HIST_ID,el.EL_ID"
        sqlrghist &= vbNewLine
        sqlrghist &= "from bgh.[rg_elemente_historie] el"
        sqlrghist &= vbNewLine
        sqlrghist &= "inner join bgh.rg rg on el.RG_ID = rg.RG_ID"
        sqlrghist &= vbNewLine
        sqlrghist &= "where rg.STATUSNUM <> 60 AND el.RG_EL_HIST_ID not in (select RG_EL_HIST_ID from bgh.rg_el_hist_id_el_id)"
        sqlrghist &= vbNewLine
        DataSource.ExcecuteNonQuery(sqlrghist)

        ' The delete and the reinsert run as separate commands, so between them the table is
        ' empty. Source rows with IsDeleted NULL count as not deleted.
        Dim sqldel As String = "delete from bgh.LocalizationResources"
        sqldel &= vbNewLine
        DataSource.ExcecuteNonQuery(sqldel)
        Dim sqlrglokal As String = "insert into bgh.LocalizationResources ([ResourceLanguage],[ResourceKey],[ResourceValue],[ResourceType],[ResourceValueBinary],[ResourceParameters])"
        sqlrglokal &= vbNewLine
        sqlrglokal &= "select [ResourceLanguage],[ResourceKey],[ResourceValue],[ResourceType],[ResourceValueBinary],[ResourceParameters] from LocalizationResources where isnull(IsDeleted,0) = 0"
        DataSource.ExcecuteNonQuery(sqlrglokal)

    End Sub

#End Region


#Region "Auftrag"
    ''' <summary>
    ''' Rebuilds the order rows of round RG_ID and, if there is one, of its previous round: both
    ''' rounds are deleted first, then reinserted from the assignment tables. Without the delete,
    ''' rerunning would duplicate rows because the insert has no existence check.
    ''' </summary>
    Public Shared Function UpdateAuftragDaten(RG_ID As Guid)
        Dim sql As String = ""
        ' A Guid.Empty result means there is no previous round; the delete and the subquery below
        ' then cover RG_ID alone.
        Dim prev_id As Guid = SelectPreviousRundgangID(DataSource, RG_ID) 'leitet ab auf dem vorhergehenden Rundgang

        sql = String.Format("Delete from bgh.QRR_Auftrag where RG_ID = '{0}'", RG_ID.ToString)
        If prev_id <> Guid.Empty Then sql &= String.Format(" or RG_ID = '{0}'", prev_id) 'auch auf dem vorhergehenden Rundgang
        DataSource.ExcecuteNonQuery(sql)


        ' Several target columns take source fields with other names: Massnahme from Erstgericht,
        ' Abweichung from Bemerkung (so Bemerkung is stored twice), Vermerk from
        ' KlagsentscheidungBerufung and Oertlichkeit from AddRooms.
        sql = "Insert into bgh.QRR_Auftrag (HID, AuftragID, Auftragsnummer, Kurztitel, Langtitel, Bemerkung, StatusText, Beginndatum, Endedatum, Firma, RG_ID, Massnahme, Abweichung, Vermerk, Oertlichkeit)" & vbNewLine
        sql &= "Select zuw.hid,a.id,a.Auftragsnummer,a.Kurztitel,a.Langtitel,a.Bemerkung,StatusText,a.Beginndatum,a.Endedatum, firma.Firma, hist.RG_ID, a.Erstgericht, a.Bemerkung, a.KlagsentscheidungBerufung, a.AddRooms" & vbNewLine
        sql &= "from ATV_Auftrag_Zuw zuw" & vbNewLine
        sql &= "inner join ATV_Auftrag a on zuw.AuftragID = a.ID" & vbNewLine
        ' Inner join: an order whose StatusNum has no ATV_Status row is not copied. A missing firm
        ' only leaves Firma NULL.
        sql &= "inner join ATV_Status astat on a.StatusNum=astat.StatusNum" & vbNewLine
        sql &= "left join T_FIRMENVERWALTUNG firma on a.Firma=firma.AutoId" & vbNewLine
        ' hist is limited to the two rounds (a prev_id of Guid.Empty matches none). One assignment
        ' yields a row for each history entry of the element in them, and each row carries that
        ' entry's RG_ID.
        sql &= "left join bgh.RG_ELEMENTE_HISTORIE hist on zuw.HID = hist.EL_ID and hist.RG_ID in (@rgid, @previd)" & vbNewLine
        ' Only assignments to history entries of element type 30 in either round are copied.
        sql &= "where zuw.hid in" & vbNewLine
        sql &= String.Format("(select EL_ID from bgh.rg_elemente_historie where el_typ_id=30 and (rg_id='{0}' ", RG_ID.ToString)
        If prev_id <> Guid.Empty Then sql &= String.Format(" or rg_id='{0}'", prev_id)
        sql &= "))"

        ' @previd is bound even when it is Guid.Empty, because the hist join text always names it.
        DataSource.ExcecuteNonQuery(sql, DataSource.GetNewParameter("@rgid", RG_ID), DataSource.GetNewParameter("@previd", prev_id))

    End Function
#End Region

#Region "Raum"
    ''' <summary>
    ''' Returns the element id (EL_ID) stored for one history entry, converted with CStr.
    ''' </summary>
    Public Shared Function SelectRaumID(ds As TORTERIODataSource, RG_EL_HIST_ID As Guid) As String
        Dim sql As String = "SELECT EL_ID FROM @schema.@table WHERE RG_EL_HIST_ID='" & RG_EL_HIST_ID.ToString & "'"
        Return CStr(ds.GetValue(PrepareSql(sql, Table_ELEMENTE_HISTORIE)))
    End Function
#End Region

#Region "Fensteer"

    ''' <summary>
    ''' Returns every window whose ZU_RAUM_INNEN equals the given RKV id. A Nothing id is sent as an
    ''' empty string, so the parameter always has a value.
    ''' </summary>
    Public Shared Function SelectFenster(ds As TORTERIODataSource, RKV_ID As String) As DataTable
        Dim sql As String = "SELECT * FROM @schema.@table WHERE ZU_RAUM_INNEN=@rkvid"
        Return ds.RunQuery(PrepareSql(sql, Table_FENSTER), _
            ds.GetNewParameter("@rkvid", If(RKV_ID, String.Empty)))
    End Function
#End Region

#Region "Türen"

    ''' <summary>
    ''' Same lookup as SelectFenster, run on the door table.
    ''' </summary>
    Public Shared Function SelectTueren(ds As TORTERIODataSource, RKV_ID As String) As DataTable
        Dim sql As String = "SELECT * FROM @schema.@table WHERE ZU_RAUM_INNEN=@rkvid"
        Return ds.RunQuery(PrepareSql(sql, Table_TUEREN), _
            ds.GetNewParameter("@rkvid", If(RKV_ID, String.Empty)))
    End Function
#End Region

#Region "Tätigkeit"
    ''' <summary>
    ''' Reads only the given history entry and skips soft-deleted rows. The three-argument
    ''' SelectTaetigkeiten also covers the same element in other rounds.
    ''' </summary>
    Public Shared Function SelectTaetigkeitenByElement(ds As TORTERIODataSource, RG_EL_HIST_ID As Guid) As DataTable
        Dim sql As String = "SELECT * FROM @schema.@table WHERE RG_EL_HIST_ID = @histid AND IsDeleted = 0"
        Return ds.RunQuery(PrepareSql(sql, Table_Taetigkeiten), _
            ds.GetNewParameter("@histid", RG_EL_HIST_ID))
    End Function

    Public Shared Function SelectTaetigkeiten(ds As TORTERIODataSource, RG_ABSCHN_ID As Guid) As DataTable
        Dim sql As String = "SELECT * FROM @schema.@table WHERE RG_ABSCHN_ID = @absid AND IsDeleted = 0"
        Return ds.RunQuery(PrepareSql(sql, Table_Taetigkeiten), _
            ds.GetNewParameter("@absid", RG_ABSCHN_ID))
    End Function

    ''' <summary>
    ''' Widens the element to all its history ids, so activities entered in earlier rounds are
    ''' returned too. The lookup table is joined three times to add text for activity, frequency and
    ''' duration. The ids are Guid strings quoted into the IN list, and the list always has at least
    ''' one entry.
    ''' </summary>
    Public Shared Function SelectTaetigkeiten(ds As TORTERIODataSource, RG_ABSCHN_ID As Guid, RG_EL_HIST_ID As Guid) As DataTable

        Dim RG_EL_HIST_IDs As List(Of String) = SelectRG_EL_HIST_IDs(ds, RG_EL_HIST_ID)

        Dim sql As String = "SELECT taet.*,t.VALUE_STR as Taetigkeit_Text,h.VALUE_STR as Haeufigkeit_Text,d.VALUE_STR as Dauer_Text, FromDate, ToDate FROM @schema.@table0 as taet" & vbNewLine
        sql &= "LEFT JOIN @schema.@table1 as t on taet.Taetigkeit = t.ID" & vbNewLine
        sql &= "LEFT JOIN @schema.@table1 as h on taet.Haeufigkeit = h.ID" & vbNewLine
        sql &= "LEFT JOIN @schema.@table1 as d on taet.Dauer = d.ID" & vbNewLine
        sql &= "WHERE RG_EL_HIST_ID in ('" & Join(RG_EL_HIST_IDs.ToArray, "','") & "') AND taet.IsDeleted = 0"

        Dim ret As DataTable = ds.RunQuery(PrepareSql(sql, Table_Taetigkeiten, Table_Lookup_Valus))
        SetDefaultValues(ret)
        Return ret
    End Function

    ''' <summary>
    ''' Inserts when Row("ID") is DBNull and updates otherwise. The row's ID afterwards, new or
    ''' existing, is returned.
    ''' </summary>
    Public Shared Function SaveTaetigkeit(ds As TORTERIODataSource, Row As DataRow) As Guid
        Dim sql As String = ""

        If IsDBNull(Row("ID")) Then
            sql = "INSERT INTO @schema.@table (ID,RG_EL_HIST_ID,RG_ABSCHN_ID,Taetigkeit,Haeufigkeit,Dauer,Bemerkung,IsDeleted,FromDate,ToDate)" & vbNewLine
            sql &= "VALUES (@id,@histid,@absid,@taet,@haeuf,@dauer,@bem,@del,@from,@to)"
            ' The new Guid is written into the row before the parameters are built, so @id carries
            ' it and the caller's row keeps its key for later saves. Moving this after the
            ' parameter list would insert a DBNull ID.
            Row.Item("ID") = Guid.NewGuid
        Else
            ' The update leaves RG_EL_HIST_ID and RG_ABSCHN_ID as stored; their parameters are
            ' bound but not referenced here.
            sql = "UPDATE @schema.@table SET Taetigkeit=@taet, Haeufigkeit=@haeuf, Dauer=@dauer, Bemerkung=@bem, IsDeleted=@del, FromDate=@from, ToDate=@to WHERE ID=@id"
        End If

        Dim pl As New List(Of DbParameter)
        pl.Add(ds.GetNewParameter("@id", Row.Item("ID")))
        pl.Add(ds.GetNewParameter("@histid", Row.Item("RG_EL_HIST_ID")))
        pl.Add(ds.GetNewParameter("@absid", Row.Item("RG_ABSCHN_ID")))
        pl.Add(ds.GetNewParameter("@taet", Row.Item("Taetigkeit")))
        pl.Add(ds.GetNewParameter("@haeuf", Row.Item("Haeufigkeit")))
        pl.Add(ds.GetNewParameter("@dauer", Row.Item("Dauer")))
        pl.Add(ds.GetNewParameter("@bem", Row.Item("Bemerkung")))
        ' A DBNull IsDeleted is saved as False.
        pl.Add(ds.GetNewParameter("@del", If(IsDBNull(Row.Item("IsDeleted")), False, Row.Item("IsDeleted"))))
        pl.Add(ds.GetNewParameter("@from", Row.Item("FromDate")))
        pl.Add(ds.GetNewParameter("@to", Row.Item("ToDate")))
        ds.ExcecuteNonQuery(PrepareSql(sql, Table_Taetigkeiten), pl.ToArray())
        Return Row.Item("ID")
    End Function
#End Region

#Region "Elemente"

    ''' <summary>
    ''' Returns the history ids b that share the element id (EL_ID) of the given entry a in the id
    ''' map, a included. Both entries' parents must also be in the map, and for element type 40 both
    ''' parents must belong to the same element. For entry A (round 1) and B (round 2), both on
    ''' element X, the result is A and B. If nothing matches, for example because the entry is not
    ''' in the map yet, the list holds just the input id, so callers never build an empty IN list.
    ''' </summary>
    Public Shared Function SelectRG_EL_HIST_IDs(ds As TORTERIODataSource, RG_EL_HIST_ID As Guid) As List(Of String)
        Dim sql As String = "SELECT b.RG_EL_HIST_ID FROM @schema.@table0 as a" + vbNewLine
        sql &= "INNER JOIN @schema.@table0 as b on a.EL_ID=b.EL_ID" + Environment.NewLine
        sql &= "inner join @schema.@table1 hista on a.RG_EL_HIST_ID = hista.RG_EL_HIST_ID" + Environment.NewLine
        sql &= "inner join @schema.@table1 histb on b.RG_EL_HIST_ID = histb.RG_EL_HIST_ID" + Environment.NewLine
        sql &= "inner join @schema.@table0 pa on hista.RG_EL_HIST_PID = pa.RG_EL_HIST_ID" + Environment.NewLine
        sql &= "inner Join @schema.@table0 pb on histb.RG_EL_HIST_PID = pb.RG_EL_HIST_ID" + Environment.NewLine
        sql &= "WHERE a.RG_EL_HIST_ID = '" & RG_EL_HIST_ID.ToString & "' and (hista.EL_TYP_ID <> 40 or pa.EL_ID = pb.EL_ID)"
        Dim dt As DataTable = ds.RunQuery(PrepareSql(sql, "rg_el_hist_id_el_id", Table_ELEMENTE_HISTORIE))
        Dim ret As New List(Of String)
        For Each Row As DataRow In dt.Rows
            ret.Add(Row("RG_EL_HIST_ID").ToString)
        Next
        If ret.Count = 0 Then
            ret.Add(RG_EL_HIST_ID.ToString)
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Finds the entry of the same element in round rg_id, using the same matching rules as
    ''' SelectRG_EL_HIST_IDs. It writes that entry's id and parent id into the ByRef arguments. With
    ''' no match both arguments keep the values the caller passed in. With several matches only the
    ''' first row returned is used.
    ''' </summary>
    Public Shared Sub SelectRG_EL_HIST_IDFromRG_ID(
                                  ds As TORTERIODataSource,
                                  RG_EL_HIST_ID_Source As String,
                                  rg_id As Guid,
                                  ByRef RG_EL_HIST_ID As Guid,
                                  ByRef RG_EL_HIST_PID As Guid)

        Dim sql As String = "SELECT b.RG_EL_HIST_ID,histb.RG_EL_HIST_PID FROM @schema.@table0 as a" + vbNewLine
        sql &= "INNER JOIN @schema.@table0 as b on a.EL_ID=b.EL_ID" + Environment.NewLine
        sql &= "inner join @schema.@table1 hista on a.RG_EL_HIST_ID = hista.RG_EL_HIST_ID" + Environment.NewLine
        sql &= "inner join @schema.@table1 histb on b.RG_EL_HIST_ID = histb.RG_EL_HIST_ID" + Environment.NewLine
        sql &= "inner join @schema.@table0 pa on hista.RG_EL_HIST_PID = pa.RG_EL_HIST_ID" + Environment.NewLine
        sql &= "inner Join @schema.@table0 pb on histb.RG_EL_HIST_PID = pb.RG_EL_HIST_ID" + Environment.NewLine
        sql &= "WHERE a.RG_EL_HIST_ID = @sourceid and (hista.EL_TYP_ID <> 40 or pa.EL_ID = pb.EL_ID) and histb.RG_ID = '" & rg_id.ToString & "'"
        Dim dt As DataTable = ds.RunQuery(PrepareSql(sql, "rg_el_hist_id_el_id", Table_ELEMENTE_HISTORIE), _
            ds.GetNewParameter("@sourceid", RG_EL_HIST_ID_Source.ToString))
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            Dim row As DataRow = dt.Rows(0)
            RG_EL_HIST_ID = New Guid(row("RG_EL_HIST_ID").ToString)
            RG_EL_HIST_PID = New Guid(row("RG_EL_HIST_PID").ToString)
        End If
    End Sub

#End Region

#Region "Massnahmen"

    ''' <summary>
    ''' Measures of the element across all its rounds, leaving out rows whose Status is the empty
    ''' Guid. A non-empty excludedId drops that one measure. ErsatzmassnahmeText is the mn1 of the
    ''' measure named in ErsatzmassnahmeUID, or NULL if there is none.
    ''' </summary>
    Public Shared Function SelectMassnahmen(ds As TORTERIODataSource, RG_ABSCHN_ID As Guid, RG_EL_HIST_ID As Guid, Optional excludedId As String = "") As DataTable

        Dim RG_EL_HIST_IDs As List(Of String) = SelectRG_EL_HIST_IDs(ds, RG_EL_HIST_ID)

        Dim sql As String = "SELECT ma.*, er.mn1 as ErsatzmassnahmeText FROM @schema.@table as ma" & vbNewLine
        sql &= "left join @schema.@table as er on ma.ErsatzmassnahmeUID = er.ID " & vbNewLine
        sql &= " WHERE ma.RG_EL_HIST_ID in ('" & Join(RG_EL_HIST_IDs.ToArray, "','") & "') AND ma.Status <> '" & Guid.Empty.ToString & "'"
        Dim pl As New List(Of DbParameter)
        If excludedId <> String.Empty Then
            sql &= " and ma.ID <> @excludedid"
            pl.Add(ds.GetNewParameter("@excludedid", excludedId))
        End If

        Dim ret As DataTable = ds.RunQuery(PrepareSql(sql, Table_Massnahmen), pl.ToArray())
        SetDefaultValues(ret)
        Return ret
    End Function

    ''' <summary>
    ''' Uses the BGH schema by name instead of PrepareSql. It returns every measure attached to any
    ''' element history entry of the round.
    ''' </summary>
    Public Shared Function SelectMassnahmenForRundgang(ds As TORTERIODataSource, RG_ID As Guid) As DataTable

        Dim sql As String = "SELECT mn.* FROM BGH.RG_ABSCHN_MASSNAHMEN as mn" & vbNewLine
        sql &= "INNER JOIN BGH.RG_ELEMENTE_HISTORIE as hist on mn.RG_EL_HIST_ID = hist.RG_EL_HIST_ID" & vbNewLine
        sql &= "WHERE hist.RG_ID = @rgid"

        Return ds.RunQuery(sql, ds.GetNewParameter("@rgid", RG_ID.ToString))

    End Function

    ''' <summary>
    ''' Lists the measures of the child entries of the given history entry (entries whose
    ''' RG_EL_HIST_PID is that id), together with each child's NAME data value. Because of the inner
    ''' joins, children with no NAME row or no measure are missing. Pruefung is NULL when the
    ''' catalog has no matching check.
    ''' </summary>
    Public Shared Function SelectMassnahmenForFlaechenKategorien(ds As TORTERIODataSource, RG_EL_HIST_ID As Guid) As DataTable
        Dim sql As String = ""
        sql &= "select elname.EL_DATEN_WERT as Elementname,pruef.NAME as Pruefung,mn.mn1" & vbNewLine
        sql &= "from @schema.@table0 as el" & vbNewLine
        sql &= "inner join @schema.@table3 as elname on el.RG_EL_HIST_ID = elname.RG_EL_HIST_ID and elname.EL_DATEN_NAME='NAME'" & vbNewLine
        sql &= "inner join @schema.@table1 as mn on el.RG_EL_HIST_ID = mn.RG_EL_HIST_ID" & vbNewLine
        sql &= "left join @schema.@table2 as pruef on mn.RG_PRUEF_KATALOG_ID = pruef.ID" & vbNewLine
        sql &= "where el.RG_EL_HIST_PID= @rg_el_hist_pid" & vbNewLine
        Return ds.RunQuery(PrepareSql(sql, Table_ELEMENTE_HISTORIE, Table_Massnahmen, "RG_TYP_PRUEFUNGEN_HAUPTKATALOG", Table_ELEMENTE_DATEN), _
                            ds.GetNewParameter("@rg_el_hist_pid", RG_EL_HIST_ID))
    End Function

    ''' <summary>
    ''' Collects (element, check) pairs from two sources: RG_ASSIGN rows with XID 10 (ID1 the check,
    ''' ID2 the element) and the check's own element. UNION removes duplicates. It then returns each
    ''' measure of those elements that has the same catalog id as the check.
    ''' </summary>
    Public Shared Function SelectMassnahmenForPruefung(ds As TORTERIODataSource, pruefID As Guid) As DataTable
        Dim sql As String = "SELECT ma.*,s.VALUE_STR as Status_Text,p.VALUE_STR as Prioritaet_Text, er.mn1 as ErsatzmassnahmeText,elname.EL_DATEN_WERT as Elementname FROM @schema.@table2 as pr" + Environment.NewLine
        sql &= "left join (" + Environment.NewLine
        sql &= vbTab & "select ID2 as RG_EL_HIST_ID,ID1 as RG_PRUEF_ID,RG_ID from @schema.@table3 WHERE XID=10 and ISNULL(ID1,'')<>'' and ISNULL(ID2,'')<>''" + Environment.NewLine
        sql &= vbTab & "union " + Environment.NewLine
        sql &= vbTab & "select pr.RG_EL_HIST_ID,pr.RG_PRUEF_ID,elem.RG_ID from @schema.@table2 as pr" + Environment.NewLine
        sql &= vbTab & "inner join @schema.@table5 as elem on pr.RG_EL_HIST_ID = elem.RG_EL_HIST_ID" + Environment.NewLine
        sql &= ") as asg on pr.RG_PRUEF_ID = asg.RG_PRUEF_ID" + Environment.NewLine
        sql &= "left join @schema.@table0 as ma on asg.RG_EL_HIST_ID = ma.RG_EL_HIST_ID  and ma.RG_PRUEF_KATALOG_ID = pr.RG_PRUEF_KATALOG_ID" + Environment.NewLine
        sql &= "left join @schema.@table0 as er on ma.ErsatzmassnahmeUID = er.ID " & vbNewLine
        sql &= "LEFT JOIN @schema.@table1 as s on ma.Status = s.ID" + Environment.NewLine
        sql &= "LEFT JOIN @schema.@table1 as p on ma.Prioritaet = p.ID" + Environment.NewLine
        sql &= "LEFT JOIN @schema.@table4 as elname on ma.RG_EL_HIST_ID = elname.RG_EL_HIST_ID and elname.EL_DATEN_NAME = 'NAME'" + Environment.NewLine
        ' These conditions on ma reject the NULLs from the left joins, so a check with no matching
        ' measure gives no rows. IsDeleted <> 1 also drops rows whose IsDeleted is NULL.
        sql &= String.Format("where pr.rg_pruef_id = @pruefid and ma.Status <> '{0}' AND ma.IsDeleted <> 1", Guid.Empty) & Environment.NewLine
        Dim ret As DataTable = ds.RunQuery(PrepareSql(sql, Table_Massnahmen, Table_Lookup_Valus, Table_ELEMENTE_PRUEFUNGEN, "RG_ASSIGN", Table_ELEMENTE_DATEN, Table_ELEMENTE_HISTORIE), _
                            ds.GetNewParameter("pruefid", pruefID))
        SetDefaultValues(ret)
        Return ret
    End Function

    ''' <summary>
    ''' Soft delete: the rows stay and get IsDeleted=1. Only this exact history entry is touched,
    ''' not the element's entries in other rounds.
    ''' </summary>
    Public Shared Sub DeleteMassnahmenForElementPruefung(ds As TORTERIODataSource, RG_EL_HIST_ID As Guid, RG_PRUEF_KATALOG_ID As Guid)
        Dim sql As String = "UPDATE @schema.@table set IsDeleted=1 WHERE RG_EL_HIST_ID = '" & RG_EL_HIST_ID.ToString & "' AND RG_PRUEF_KATALOG_ID = '" & RG_PRUEF_KATALOG_ID.ToString & "'"
        ds.ExcecuteNonQuery(PrepareSql(sql, Table_Massnahmen))
    End Sub

    ''' <summary>
    ''' Runs the whole SelectMassnahmenForPruefung query, including SetDefaultValues, just to test
    ''' whether it returns any row.
    ''' </summary>
    Public Shared Function HasPruefungMassnahmen(ds As TORTERIODataSource, pruefID As Guid) As Boolean
        Dim dt As DataTable = SelectMassnahmenForPruefung(ds, pruefID)
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Like SelectMassnahmen but limited to the single given history entry, with no widening to
    ''' other rounds. It also adds status and priority text from the lookup table.
    ''' </summary>
    Public Shared Function SelectMassnahmenWOHistory(ds As TORTERIODataSource, RG_ABSCHN_ID As Guid, RG_EL_HIST_ID As Guid, Optional excludedId As String = "") As DataTable

        Dim sql As String = "SELECT ma.*,s.VALUE_STR as Status_Text,p.VALUE_STR as Prioritaet_Text, er.mn1 as ErsatzmassnahmeText FROM @schema.@table0 as ma" + Environment.NewLine
        sql &= "left join @schema.@table0 as er on ma.ErsatzmassnahmeUID = er.ID " & vbNewLine
        sql &= "LEFT JOIN @schema.@table1 as s on ma.Status = s.ID" + Environment.NewLine
        sql &= "LEFT JOIN @schema.@table1 as p on ma.Prioritaet = p.ID" + Environment.NewLine
        sql &= " WHERE ma.RG_EL_HIST_ID = '" & RG_EL_HIST_ID.ToString & "' AND ma.Status <> '" & Guid.Empty.ToString & "'"
        Dim pl As New List(Of DbParameter)
        If excludedId <> String.Empty Then
            sql &= " and ma.ID <> @excludedid"
            pl.Add(ds.GetNewParameter("@excludedid", excludedId))
        End If

        Dim ret As DataTable = ds.RunQuery(PrepareSql(sql, Table_Massnahmen, Table_Lookup_Valus), pl.ToArray())
        SetDefaultValues(ret)
        Return ret
    End Function

#End Region

End Class
