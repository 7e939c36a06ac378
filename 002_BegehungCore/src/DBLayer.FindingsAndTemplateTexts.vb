' Reads and writes the records of an inspection round: its assessment flags, user-entered object
' history, work equipment entries, room lists, and the scale texts attached to evaluation
' templates. Each method builds one SQL statement or fills one insert/update manager, runs it
' through the given TORTERIODataSource, and returns a DataTable, a scalar or a new key. Most
' statements are templates with @schema.@table placeholders that are resolved by PrepareSql with a
' table constant. The template-configuration and scale-text methods instead name BGH and
' TORTERIO_dox tables directly. No state is kept between calls, so the methods can be called in
' any order, except that an update or delete needs the key an insert returned.
Imports TORTERIO.XMLStructure

Partial Public Class DBLayer

    ''' <summary>
    ''' Removes a single hint row by its key. If the key is unknown, the statement simply affects no
    ''' rows.
    ''' </summary>
    Public Shared Sub DeleteRundgangHinweis(ds As TORTERIODataSource, HinweisId As Guid)
        Dim SQL As String
        SQL = PrepareSql("DELETE FROM @schema.@table WHERE RG_HINWEIS_ID=@hinid", Table_Hinweise)
        ds.ExcecuteNonQuery(SQL, ds.GetNewParameter("@hinid", HinweisId))
    End Sub

    ''' <summary>
    ''' Returns the assessment row of a round and creates it on first access, so callers always get
    ''' at least one row for a valid rgId. If the first query finds nothing, a default row is
    ''' inserted and the same query is run again. The second result is returned, so it reflects
    ''' whatever the database stored, including any column defaults.
    ''' </summary>
    Public Shared Function SelectRundgangBefund(ds As TORTERIODataSource, rgId As Guid) As DataTable
        Dim SQL As String
        SQL = PrepareSql("SELECT * FROM @schema.@table WHERE RG_ID=@rgid", Table_Befund)
        Dim dt As DataTable
        dt = ds.RunQuery(SQL, ds.GetNewParameter("@rgid", rgId))
        If dt.Rows.Count > 0 Then
            Return dt
        Else
            InsertRundgangBefund(ds, rgId)
            Return ds.RunQuery(PrepareSql("SELECT * FROM @schema.@table WHERE RG_ID=@rgid", Table_Befund), ds.GetNewParameter("@rgid", rgId))
        End If
    End Function

    ''' <summary>
    ''' Creates the initial assessment row for a round with all five BEURTEILUNG flags set to False.
    ''' The EBLATT columns are not set here, so they get whatever the table supplies. It is private
    ''' because only SelectRundgangBefund calls it, after finding no existing row.
    ''' </summary>
    Private Shared Sub InsertRundgangBefund(ds As TORTERIODataSource, rgId As Guid)

        Dim mgr As New TORTERIO.BLL.InsertUpateManager(ds, PrepareSql("@schema.@table", Table_Befund))
        mgr.AddDataParameter("RG_ID", rgId)

        mgr.AddDataParameter("BEURTEILUNG_A", False)
        mgr.AddDataParameter("BEURTEILUNG_B", False)
        mgr.AddDataParameter("BEURTEILUNG_C", False)
        mgr.AddDataParameter("BEURTEILUNG_D", False)
        mgr.AddDataParameter("BEURTEILUNG_E", False)
        mgr.PerformInsert()
    End Sub

    ''' <summary>
    ''' Writes all five BEURTEILUNG and five EBLATT values of the row back, keyed by the row's
    ''' RG_ID. The row must contain all eleven columns; indexing a DataRow by a column name it lacks
    ''' throws ArgumentException. The usual source is a row returned by SelectRundgangBefund.
    ''' </summary>
    Public Shared Sub UpdateRundgangBefund(ds As TORTERIODataSource, Row As DataRow)
        Dim mgr As New TORTERIO.BLL.InsertUpateManager(ds, PrepareSql("@schema.@table", Table_Befund))
        mgr.AddDataParameter("BEURTEILUNG_A", Row("BEURTEILUNG_A"))
        mgr.AddDataParameter("BEURTEILUNG_B", Row("BEURTEILUNG_B"))
        mgr.AddDataParameter("BEURTEILUNG_C", Row("BEURTEILUNG_C"))
        mgr.AddDataParameter("BEURTEILUNG_D", Row("BEURTEILUNG_D"))
        mgr.AddDataParameter("BEURTEILUNG_E", Row("BEURTEILUNG_E"))
        mgr.AddDataParameter("EBLATT_A", Row("EBLATT_A"))
        mgr.AddDataParameter("EBLATT_B", Row("EBLATT_B"))
        mgr.AddDataParameter("EBLATT_C", Row("EBLATT_C"))
        mgr.AddDataParameter("EBLATT_D", Row("EBLATT_D"))
        mgr.AddDataParameter("EBLATT_E", Row("EBLATT_E"))
        mgr.AddWhereParameter("RG_ID", Row("RG_ID"))
        mgr.PerformUpdate()
    End Sub

    ''' <summary>
    ''' Lists rooms whose RKV_ID starts with the given value, with a display label built in SQL.
    ''' </summary>
    Public Shared Function SelectRaeume(ds As TORTERIODataSource, RKV_ID As String) As DataTable
        Dim nsql As String = "select RKV_ID,"
        nsql &= vbNewLine
        ' Picks the first non-empty identifier in the order TUERSNR, RAUMBUCHNUMMER, RKV_ID, then
        ' appends ' - ' and NUTZUNG. For example, if TUERSNR is '' and RAUMBUCHNUMMER is 'R12'
        ' with NUTZUNG 'Lager', the label is 'R12 - Lager'. A NULL TUERSNR also falls through,
        ' because NULL<>'' is not true.
        nsql &= "case when TUERSNR<>'' then TUERSNR else case when RAUMBUCHNUMMER<>'' then RAUMBUCHNUMMER else RKV_ID end end + ' - ' + NUTZUNG as RAUM"
        nsql &= vbNewLine
        nsql &= "from @schema.@table WHERE RKV_ID like @rkvid order by RKV_ID"
        nsql = PrepareSql(nsql, "QRR_RAUM")

        Dim dt As DataTable
        ' Appending % makes this a prefix match: 'A01' matches 'A01', 'A0105' and so on. A % or _
        ' inside RKV_ID itself also acts as a wildcard.
        dt = ds.RunQuery(nsql, ds.GetNewParameter("@rkvid", RKV_ID & "%"))
        Return dt
    End Function

    ''' <summary>
    ''' Returns the stored history for one object, selected by both its property ID and its object
    ''' ID.
    ''' </summary>
    Public Shared Function SelectObjektHistorie(ds As TORTERIODataSource,
                                                LiegID As String,
                                                ObjektID As String) As DataTable
        Dim nsql = PrepareSql("SELECT * FROM @schema.@table WHERE LIEGID = @lid AND OBJID = @oid", "QRR_OBJEKT_HISTORIE")
        Dim dt = ds.RunQuery(nsql, ds.GetNewParameter("@lid", LiegID), ds.GetNewParameter("@oid", ObjektID))
        Return dt
    End Function

    ''' <summary>
    ''' Returns the history entries that users entered for a round, as opposed to the object history
    ''' read by SelectObjektHistorie.
    ''' </summary>
    Public Shared Function SelectObjektHistorieUser(ds As TORTERIODataSource, rgid As Guid) As DataTable
        Dim nsql = PrepareSql("SELECT * FROM @schema.@table WHERE RG_ID=@rgid", Table_Historie_User)
        Dim dt = ds.RunQuery(nsql, ds.GetNewParameter("@rgid", rgid))
        Return dt
    End Function

    ''' <summary>
    ''' The key is generated in code rather than by the database, so it can be returned to the
    ''' caller immediately for later calls to UpdateObjektHistorieUser or DeleteObjektHistorieUser.
    ''' </summary>
    Public Shared Function InsertObjektHistorieUser(ds As TORTERIODataSource, rgid As Guid, im As String, bis As String, ereignis As String) As Guid
        Dim mgr As New TORTERIO.BLL.InsertUpateManager(ds, PrepareSql("@schema.@table", Table_Historie_User))
        Dim newid As Guid = Guid.NewGuid
        mgr.AddDataParameter("RG_OBJEKT_HISTORIE_ID", newid)
        mgr.AddDataParameter("IM", im)
        mgr.AddDataParameter("BIS", bis)
        mgr.AddDataParameter("EREIGNIS", ereignis)

        mgr.AddDataParameter("RG_ID", rgid)
        mgr.PerformInsert()
        Return newid
    End Function

    ''' <summary>
    ''' Overwrites the three text fields of one user history entry, identified by the key from
    ''' InsertObjektHistorieUser. The RG_ID is left unchanged.
    ''' </summary>
    Public Shared Sub UpdateObjektHistorieUser(ds As TORTERIODataSource, id As Guid, im As String, bis As String, ereignis As String)
        Dim mgr As New TORTERIO.BLL.InsertUpateManager(ds, PrepareSql("@schema.@table", Table_Historie_User))
        mgr.AddDataParameter("IM", im)
        mgr.AddDataParameter("BIS", bis)
        mgr.AddDataParameter("EREIGNIS", ereignis)
        mgr.AddWhereParameter("RG_OBJEKT_HISTORIE_ID", id)
        mgr.PerformUpdate()
    End Sub

    ''' <summary>
    ''' Deletes one user history entry by its key.
    ''' </summary>
    Public Shared Sub DeleteObjektHistorieUser(ds As TORTERIODataSource, id As Guid)
        Dim nsql = PrepareSql("DELETE FROM @schema.@table WHERE RG_OBJEKT_HISTORIE_ID=@id", Table_Historie_User)
        ds.RunQuery(nsql, ds.GetNewParameter("@id", id))
    End Sub

    ''' <summary>
    ''' Looks up a template's NAME within one round. A template UID alone is not enough, because the
    ''' same UID can appear in several rounds.
    ''' </summary>
    Public Shared Function SelectTemplateName(ds As TORTERIODataSource, TEMPL_UID As Guid, RG_ID As Guid) As String
        Dim SQL = "select NAME from @schema.@table WHERE EL_TEMPL_UID = @uid and RG_ID = @rgid"
        SQL = PrepareSql(SQL, Table_RG_Templates)
        Dim ergebnis As Object
        ergebnis = ds.GetValue(SQL, ds.GetNewParameter("@uid", TEMPL_UID), ds.GetNewParameter("@rgid", RG_ID))
        ' Returns Nothing when the query yields no value; otherwise the value is converted with
        ' ToString.
        Return If(ergebnis Is Nothing, Nothing, ergebnis.ToString)
    End Function

    ''' <summary>
    ''' Finds the UID of a parent template through its hierarchy path: a row counts as the parent
    ''' when its hid is a prefix of the child's hid, it has IS_PARENT set, and it belongs to the
    ''' same round. For example, a child with hid '001002' matches a parent with hid '001', because
    ''' '001002' LIKE '001%'.
    ''' </summary>
    Public Shared Function SelectELTEMPLGIDByELTEMPLID(ds As TORTERIODataSource, TEMPL_UID As Guid, RG_ID As Guid) As Guid
        Dim SQL As String
        SQL = "select ptmp.el_templ_uid from @schema.@table as tmp" & vbNewLine
        SQL &= "inner join @schema.@table as ptmp on tmp.hid like ptmp.hid + '%'" & vbNewLine
        ' The child itself also satisfies the prefix test, so a template flagged IS_PARENT can
        ' match itself. The query has no ORDER BY, so when several ancestors qualify, which row
        ' comes first is not fixed.
        SQL &= "WHERE tmp.el_templ_uid = @tmpid AND ptmp.IS_PARENT <> 0 and tmp.RG_ID = @rgid and ptmp.RG_ID = @rgid"
        SQL = PrepareSql(SQL, Table_RG_Templates)
        Dim s = ds.GetValue(SQL, ds.GetNewParameter("@tmpid", TEMPL_UID.ToString), ds.GetNewParameter("@rgid", RG_ID))
        ' A Guid cannot hold Nothing, so returning Nothing gives callers the default Guid value
        ' instead of a null.
        If s Is Nothing Then
            Return Nothing
        End If

        ' The column value must be a Guid; CType fails at run time for any other type.
        Return CType(s, Guid)
    End Function

    ''' <summary>
    ''' Returns the non-deleted work equipment of one element history entry. Each row gets AM_Text,
    ''' the display value looked up from the lookup table through its AM key.
    ''' </summary>
    Public Shared Function SelectArbeitsmittel(ds As TORTERIODataSource, RG_EL_HIST_ID As Guid) As DataTable
        Dim SQL = "SELECT arb.*,a.VALUE_STR as AM_Text FROM @schema.@table0 as arb" & vbNewLine
        ' The LEFT JOIN keeps equipment rows whose AM key has no lookup entry; their AM_Text is
        ' NULL. The @table0 and @table1 placeholders are filled in the order of the two tables
        ' passed to PrepareSql below.
        SQL &= "LEFT JOIN @schema.@table1 as a on arb.AM = a.ID" & vbNewLine
        SQL &= "WHERE RG_EL_HIST_ID = @histid AND arb.IsDeleted = 0"

        SQL = PrepareSql(SQL, Table_Arbeitsmittel, Table_Lookup_Valus)
        Dim dt As DataTable
        dt = ds.RunQuery(SQL, ds.GetNewParameter("@histid", RG_EL_HIST_ID))
        ' The result passes through SetDefaultValues before it is returned, so callers do not see
        ' the raw query result.
        SetDefaultValues(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Adds one equipment row that starts out as not deleted, and returns its newly generated ID.
    ''' The amount is stored from a string, exactly as it is passed in.
    ''' </summary>
    Public Shared Function InsertArbeitsmittel(ds As TORTERIODataSource, RG_EL_HIST_ID As Guid, name As String, Anzahl As String, CE As Boolean, Bemerkung As String, AM As Guid) As Guid
        Dim mgr As New TORTERIO.BLL.InsertUpateManager(ds, PrepareSql("@schema.@table", Table_Arbeitsmittel))
        Dim newid As Guid = Guid.NewGuid
        mgr.AddDataParameter("RG_EL_HIST_ID", RG_EL_HIST_ID)
        mgr.AddDataParameter("NAME", name)
        mgr.AddDataParameter("AMOUNT", Anzahl)
        mgr.AddDataParameter("CE", CE)
        mgr.AddDataParameter("Bemerkung", Bemerkung)
        mgr.AddDataParameter("ID", newid)
        mgr.AddDataParameter("AM", AM)
        mgr.AddDataParameter("IsDeleted", False)
        mgr.PerformInsert()
        Return newid
    End Function

    ''' <summary>
    ''' Updates every editable field of an equipment row by its ID. Passing IsDeleted True removes
    ''' the row from later SelectArbeitsmittel results without deleting it from the table.
    ''' </summary>
    Public Shared Sub UpdateArbeitsmittel(ds As TORTERIODataSource, ID As Guid, name As String, Anzahl As String, CE As Boolean, Bemerkung As String, AM As Guid, IsDeleted As Boolean)
        Dim mgr As New TORTERIO.BLL.InsertUpateManager(ds, PrepareSql("@schema.@table", Table_Arbeitsmittel))
        mgr.AddDataParameter("NAME", name)
        mgr.AddDataParameter("AMOUNT", Anzahl)
        mgr.AddDataParameter("CE", CE)
        mgr.AddDataParameter("Bemerkung", Bemerkung)
        mgr.AddDataParameter("AM", AM)
        mgr.AddDataParameter("IsDeleted", IsDeleted)
        mgr.AddWhereParameter("ID", ID)
        mgr.PerformUpdate()
    End Sub

    ''' <summary>
    ''' Returns the template configuration rows of every round type that belongs to the given rating
    ''' type. The joins run from rating type to round type to configuration. The table names are
    ''' written directly, so PrepareSql is not involved.
    ''' </summary>
    Public Shared Function SelectTemplateConfigs(ds As TORTERIODataSource, Bewertungsart As Integer) As DataTable
        Dim SQL As String
        SQL = "Select conf.*" & vbNewLine
        SQL &= "from BGH.RG_BEWERTUNGSART as bwa" & vbNewLine
        SQL &= "inner join BGH.RG_TYP as rgtyp on bwa.RG_BEWERTUNGSART_ID = rgtyp.RG_BEWERTUNGSART_ID" & vbNewLine
        SQL &= "inner join BGH.RG_TYP_TEMPLATE_CONFIG as conf on rgtyp.RG_TYP_ID = conf.RG_TYP_ID" & vbNewLine
        SQL &= "where bwa.RG_BEWERTUNGSART_ID=@beid" & vbNewLine
        Return ds.RunQuery(SQL, ds.GetNewParameter("@beid", Bewertungsart))
    End Function

    ''' <summary>
    ''' Returns the template configuration rows for a single round type, read from the
    ''' RG_TYP_TEMPLATE_CONFIG table by way of PrepareSql.
    ''' </summary>
    Public Shared Function SelectTemplateConfigsByRG_TYP_ID(ds As TORTERIODataSource, RG_TYP_ID As Integer) As DataTable
        Dim SQL As String
        SQL = "Select *" & vbNewLine
        SQL &= "from @schema.@table" & vbNewLine
        SQL &= "where RG_TYP_ID=@rgtypid" & vbNewLine
        SQL = PrepareSql(SQL, "RG_TYP_TEMPLATE_CONFIG")
        Return ds.RunQuery(SQL, ds.GetNewParameter("@rgtypid", RG_TYP_ID))
    End Function

    ''' <summary>
    ''' Returns one row for a hierarchy element, with its scale texts spread into the columns
    ''' TEXT_010 to TEXT_100. The inner query yields one row per scale text, named 'TEXT_' plus the
    ''' scale SORT value; PIVOT then turns those names into columns.
    ''' </summary>
    Public Shared Function SelectTemplateElementTexts(ds As TORTERIODataSource, RG_BEWERTUNGSART_ID As Integer, HID As String) As DataTable
        Dim SQL As String
        SQL = "select *" & vbNewLine
        SQL &= "from (" & vbNewLine
        SQL &= "	select elem.RG_BEWERTUNGSART_ID, ty.NAME as TYPE_NAME,pidx.intend,pidx.HID,pidx.NAME,elem.BEURTEILUNG,elem.IS_PARENT,elem.IS_ACTIVE,'TEXT_' + skala.SORT as TEXTNAME, ts.[TEXT]" & vbNewLine
        SQL &= "	from TORTERIO_dox.PIDX as pidx" & vbNewLine
        SQL &= "	left join TORTERIO_DOX.TYPES as ty on pidx.TYPE_UID = ty.TYPE_UID" & vbNewLine
        ' The isnull test sits in the join condition, so the element row is kept when its rating
        ' type equals @bewart or is NULL. The PIDX row itself always survives, even when no
        ' element matches.
        SQL &= " left join BGH.RG_TYP_TEMPLATE_ELEMENTS as elem on pidx.HID = elem.HID and isnull(elem.RG_BEWERTUNGSART_ID,@bewart)=@bewart" & vbNewLine
        SQL &= "	left join BGH.RG_TYP_TEMPLATE_SKALA_TEXT as ts on elem.RG_BEWERTUNGSART_ID = ts.RG_BEWERTUNGSART_ID and elem.HID = ts.HID" & vbNewLine
        SQL &= "	left join BGH.RG_BEWERTUNGSART_SKALA as skala on ts.RG_BEWERTUNGSART_SKALA_ID = skala.RG_BEWERTUNGSART_SKALA_ID" & vbNewLine
        SQL &= "	where pidx.HID=@hid" & vbNewLine
        SQL &= ") as s" & vbNewLine
        SQL &= "PIVOT" & vbNewLine
        SQL &= "(" & vbNewLine
        SQL &= "	min([TEXT])" & vbNewLine
        ' A SORT value of '030' lands in TEXT_030, and names outside this list are dropped. PIVOT
        ' groups by all remaining inner columns. MIN picks one text when several rows share the
        ' same scale position.
        SQL &= "	FOR [TEXTNAME] IN (TEXT_010,TEXT_020,TEXT_030,TEXT_040,TEXT_050,TEXT_060,TEXT_070,TEXT_080,TEXT_090,TEXT_100)" & vbNewLine
        SQL &= ") as p" & vbNewLine
        Return ds.RunQuery(SQL, ds.GetNewParameter("@bewart", RG_BEWERTUNGSART_ID), ds.GetNewParameter("@hid", HID))
    End Function

    ''' <summary>
    ''' Works like SelectTemplateElementTexts, but keyed by an assignment (ASSIGN_UID, DEF_UID,
    ''' TYPE_UID) instead of a hierarchy path. Besides the scale texts, it also pivots four default
    ''' GUIDs per scale position into columns.
    ''' </summary>
    Public Shared Function SelectTemplateMTElementTexts(ds As TORTERIODataSource, RG_BEWERTUNGSART_ID As Integer, ASSIGN_UID As Guid, DEF_UID As Guid, TYPE_UID As Guid) As DataTable
        Dim SQL As String
        SQL = "select *" & vbNewLine
        SQL &= "from (" & vbNewLine
        ' The first branch supplies the texts. The four branches after it repeat the same joins
        ' and filter, but each emits a different default GUID under its own name prefix.
        SQL &= "	select elem.RG_BEWERTUNGSART_ID, ty.NAME as TYPE_NAME, mtasg.ASSIGN_UID, mtasg.DEF_UID, mtasg.TYPE_UID, elem.BEURTEILUNG,elem.IS_PARENT,elem.IS_ACTIVE,'TEXT_' + skala.SORT as TEXTNAME, ts.[TEXT]" & vbNewLine
        SQL &= "	from TORTERIO_dox.OT_MT_ASSIGN as mtasg" & vbNewLine
        SQL &= "	left join TORTERIO_DOX.TYPES as ty on mtasg.TYPE_UID = ty.TYPE_UID" & vbNewLine
        SQL &= " left join BGH.RG_TYP_TEMPLATE_ELEMENTS as elem on mtasg.ASSIGN_UID = elem.ASSIGN_UID and mtasg.DEF_UID = elem.DEF_UID and mtasg.TYPE_UID = elem.TYPE_UID and isnull(elem.RG_BEWERTUNGSART_ID,@bewart)=@bewart" & vbNewLine
        SQL &= "	left join BGH.RG_TYP_TEMPLATE_SKALA_TEXT as ts on elem.RG_BEWERTUNGSART_ID = ts.RG_BEWERTUNGSART_ID and elem.ASSIGN_UID = ts.ASSIGN_UID and elem.DEF_UID = ts.DEF_UID and elem.TYPE_UID = ts.TYPE_UID" & vbNewLine
        SQL &= "	left join BGH.RG_BEWERTUNGSART_SKALA as skala on ts.RG_BEWERTUNGSART_SKALA_ID = skala.RG_BEWERTUNGSART_SKALA_ID" & vbNewLine
        SQL &= "	where mtasg.ASSIGN_UID = @asguid and mtasg.DEF_UID = @defuid and mtasg.TYPE_UID = @typeuid" & vbNewLine
        SQL &= vbNewLine
        ' UNION takes its column names from the first branch, so every later branch's value
        ' appears under [TEXT] and is pivoted by the same MIN. Each GUID is converted to
        ' nvarchar(36) so that all branches share one column type. Callers must parse the DEFAULT_
        ' columns back into GUIDs.
        SQL &= "	union" & vbNewLine
        SQL &= vbNewLine
        SQL &= "	select elem.RG_BEWERTUNGSART_ID, ty.NAME as TYPE_NAME, mtasg.ASSIGN_UID, mtasg.DEF_UID, mtasg.TYPE_UID, elem.BEURTEILUNG,elem.IS_PARENT,elem.IS_ACTIVE,'DEFAULT_Massnahme_' + skala.SORT as TEXTNAME, convert(nvarchar(36),ts.DEFAULT_Massnahme)" & vbNewLine
        SQL &= "	from TORTERIO_dox.OT_MT_ASSIGN as mtasg" & vbNewLine
        SQL &= "	left join TORTERIO_DOX.TYPES as ty on mtasg.TYPE_UID = ty.TYPE_UID" & vbNewLine
        SQL &= "	left join BGH.RG_TYP_TEMPLATE_ELEMENTS as elem on mtasg.ASSIGN_UID = elem.ASSIGN_UID and mtasg.DEF_UID = elem.DEF_UID and mtasg.TYPE_UID = elem.TYPE_UID and isnull(elem.RG_BEWERTUNGSART_ID,@bewart)=@bewart" & vbNewLine
        SQL &= "	left join BGH.RG_TYP_TEMPLATE_SKALA_TEXT as ts on elem.RG_BEWERTUNGSART_ID = ts.RG_BEWERTUNGSART_ID and elem.ASSIGN_UID = ts.ASSIGN_UID and elem.DEF_UID = ts.DEF_UID and elem.TYPE_UID = ts.TYPE_UID" & vbNewLine
        SQL &= "	left join BGH.RG_BEWERTUNGSART_SKALA as skala on ts.RG_BEWERTUNGSART_SKALA_ID = skala.RG_BEWERTUNGSART_SKALA_ID" & vbNewLine
        SQL &= "	where mtasg.ASSIGN_UID = @asguid and mtasg.DEF_UID = @defuid and mtasg.TYPE_UID = @typeuid" & vbNewLine
        SQL &= vbNewLine
        SQL &= "	union" & vbNewLine
        SQL &= vbNewLine
        SQL &= "	select elem.RG_BEWERTUNGSART_ID, ty.NAME as TYPE_NAME, mtasg.ASSIGN_UID, mtasg.DEF_UID, mtasg.TYPE_UID, elem.BEURTEILUNG,elem.IS_PARENT,elem.IS_ACTIVE,'DEFAULT_Dringlichkeit_' + skala.SORT as TEXTNAME, convert(nvarchar(36),ts.DEFAULT_Dringlichkeit)" & vbNewLine
        SQL &= "	from TORTERIO_dox.OT_MT_ASSIGN as mtasg" & vbNewLine
        SQL &= "	left join TORTERIO_DOX.TYPES as ty on mtasg.TYPE_UID = ty.TYPE_UID" & vbNewLine
        SQL &= "	left join BGH.RG_TYP_TEMPLATE_ELEMENTS as elem on mtasg.ASSIGN_UID = elem.ASSIGN_UID and mtasg.DEF_UID = elem.DEF_UID and mtasg.TYPE_UID = elem.TYPE_UID and isnull(elem.RG_BEWERTUNGSART_ID,@bewart)=@bewart" & vbNewLine
        SQL &= "	left join BGH.RG_TYP_TEMPLATE_SKALA_TEXT as ts on elem.RG_BEWERTUNGSART_ID = ts.RG_BEWERTUNGSART_ID and elem.ASSIGN_UID = ts.ASSIGN_UID and elem.DEF_UID = ts.DEF_UID and elem.TYPE_UID = ts.TYPE_UID" & vbNewLine
        SQL &= "	left join BGH.RG_BEWERTUNGSART_SKALA as skala on ts.RG_BEWERTUNGSART_SKALA_ID = skala.RG_BEWERTUNGSART_SKALA_ID" & vbNewLine
        SQL &= "	where mtasg.ASSIGN_UID = @asguid and mtasg.DEF_UID = @defuid and mtasg.TYPE_UID = @typeuid" & vbNewLine
        SQL &= vbNewLine
        SQL &= "	union" & vbNewLine
        SQL &= vbNewLine
        SQL &= "	select elem.RG_BEWERTUNGSART_ID, ty.NAME as TYPE_NAME, mtasg.ASSIGN_UID, mtasg.DEF_UID, mtasg.TYPE_UID, elem.BEURTEILUNG,elem.IS_PARENT,elem.IS_ACTIVE,'DEFAULT_Gewerk_' + skala.SORT as TEXTNAME, convert(nvarchar(36),ts.DEFAULT_Gewerk)" & vbNewLine
        SQL &= "	from TORTERIO_dox.OT_MT_ASSIGN as mtasg" & vbNewLine
        SQL &= "	left join TORTERIO_DOX.TYPES as ty on mtasg.TYPE_UID = ty.TYPE_UID" & vbNewLine
        SQL &= "	left join BGH.RG_TYP_TEMPLATE_ELEMENTS as elem on mtasg.ASSIGN_UID = elem.ASSIGN_UID and mtasg.DEF_UID = elem.DEF_UID and mtasg.TYPE_UID = elem.TYPE_UID and isnull(elem.RG_BEWERTUNGSART_ID,@bewart)=@bewart" & vbNewLine
        SQL &= "	left join BGH.RG_TYP_TEMPLATE_SKALA_TEXT as ts on elem.RG_BEWERTUNGSART_ID = ts.RG_BEWERTUNGSART_ID and elem.ASSIGN_UID = ts.ASSIGN_UID and elem.DEF_UID = ts.DEF_UID and elem.TYPE_UID = ts.TYPE_UID" & vbNewLine
        SQL &= "	left join BGH.RG_BEWERTUNGSART_SKALA as skala on ts.RG_BEWERTUNGSART_SKALA_ID = skala.RG_BEWERTUNGSART_SKALA_ID" & vbNewLine
        SQL &= "	where mtasg.ASSIGN_UID = @asguid and mtasg.DEF_UID = @defuid and mtasg.TYPE_UID = @typeuid" & vbNewLine
        SQL &= vbNewLine
        SQL &= "	union" & vbNewLine
        SQL &= vbNewLine
        SQL &= "	select elem.RG_BEWERTUNGSART_ID, ty.NAME as TYPE_NAME, mtasg.ASSIGN_UID, mtasg.DEF_UID, mtasg.TYPE_UID, elem.BEURTEILUNG,elem.IS_PARENT,elem.IS_ACTIVE,'DEFAULT_Gefaehrdung_' + skala.SORT as TEXTNAME, convert(nvarchar(36),ts.DEFAULT_Gefaehrdung)" & vbNewLine
        SQL &= "	from TORTERIO_dox.OT_MT_ASSIGN as mtasg" & vbNewLine
        SQL &= "	left join TORTERIO_DOX.TYPES as ty on mtasg.TYPE_UID = ty.TYPE_UID" & vbNewLine
        SQL &= "	left join BGH.RG_TYP_TEMPLATE_ELEMENTS as elem on mtasg.ASSIGN_UID = elem.ASSIGN_UID and mtasg.DEF_UID = elem.DEF_UID and mtasg.TYPE_UID = elem.TYPE_UID and isnull(elem.RG_BEWERTUNGSART_ID,@bewart)=@bewart" & vbNewLine
        SQL &= "	left join BGH.RG_TYP_TEMPLATE_SKALA_TEXT as ts on elem.RG_BEWERTUNGSART_ID = ts.RG_BEWERTUNGSART_ID and elem.ASSIGN_UID = ts.ASSIGN_UID and elem.DEF_UID = ts.DEF_UID and elem.TYPE_UID = ts.TYPE_UID" & vbNewLine
        SQL &= "	left join BGH.RG_BEWERTUNGSART_SKALA as skala on ts.RG_BEWERTUNGSART_SKALA_ID = skala.RG_BEWERTUNGSART_SKALA_ID" & vbNewLine
        SQL &= "	where mtasg.ASSIGN_UID = @asguid and mtasg.DEF_UID = @defuid and mtasg.TYPE_UID = @typeuid" & vbNewLine
        SQL &= ") as s" & vbNewLine
        SQL &= "PIVOT" & vbNewLine
        SQL &= "(" & vbNewLine
        SQL &= "	min([TEXT])" & vbNewLine
        ' These fifty names must match the prefixes built in the branches above combined with the
        ' scale SORT values; any name that is not listed here never becomes a column.
        SQL &= "	FOR [TEXTNAME] IN (TEXT_010,TEXT_020,TEXT_030,TEXT_040,TEXT_050,TEXT_060,TEXT_070,TEXT_080,TEXT_090,TEXT_100," & vbNewLine
        SQL &= "	DEFAULT_Massnahme_010,DEFAULT_Massnahme_020,DEFAULT_Massnahme_030,DEFAULT_Massnahme_040,DEFAULT_Massnahme_050,DEFAULT_Massnahme_060,DEFAULT_Massnahme_070,DEFAULT_Massnahme_080,DEFAULT_Massnahme_090,DEFAULT_Massnahme_100," & vbNewLine
        SQL &= "	DEFAULT_Dringlichkeit_010,DEFAULT_Dringlichkeit_020,DEFAULT_Dringlichkeit_030,DEFAULT_Dringlichkeit_040,DEFAULT_Dringlichkeit_050,DEFAULT_Dringlichkeit_060,DEFAULT_Dringlichkeit_070,DEFAULT_Dringlichkeit_080,DEFAULT_Dringlichkeit_090,DEFAULT_Dringlichkeit_100," & vbNewLine
        SQL &= "	DEFAULT_Gewerk_010,DEFAULT_Gewerk_020,DEFAULT_Gewerk_030,DEFAULT_Gewerk_040,DEFAULT_Gewerk_050,DEFAULT_Gewerk_060,DEFAULT_Gewerk_070,DEFAULT_Gewerk_080,DEFAULT_Gewerk_090,DEFAULT_Gewerk_100," & vbNewLine
        SQL &= "	DEFAULT_Gefaehrdung_010,DEFAULT_Gefaehrdung_020,DEFAULT_Gefaehrdung_030,DEFAULT_Gefaehrdung_040,DEFAULT_Gefaehrdung_050,DEFAULT_Gefaehrdung_060,DEFAULT_Gefaehrdung_070,DEFAULT_Gefaehrdung_080,DEFAULT_Gefaehrdung_090,DEFAULT_Gefaehrdung_100)" & vbNewLine
        SQL &= ") as p" & vbNewLine
        Return ds.RunQuery(SQL, ds.GetNewParameter("@bewart", RG_BEWERTUNGSART_ID), ds.GetNewParameter("@asguid", ASSIGN_UID), ds.GetNewParameter("@defuid", DEF_UID), ds.GetNewParameter("@typeuid", TYPE_UID))
    End Function

    ''' <summary>
    ''' Returns the non-empty scale texts that can be offered for an assignment and rating type,
    ''' together with their default GUIDs. The text is returned twice, as TEXT and as WERT, so that
    ''' the display and value fields can be bound separately.
    ''' </summary>
    Public Shared Function SelectElementTextsForLookup(ds As TORTERIODataSource, RG_BEWERTUNGSART_ID As Integer, ASSIGN_UID As Guid, DEF_UID As Guid, TYPE_UID As Guid) As DataTable
        Dim SQL As String
        SQL = "select [TEXT],[TEXT] as WERT, DEFAULT_Massnahme, DEFAULT_Dringlichkeit, DEFAULT_Gewerk, DEFAULT_Gefaehrdung FROM @schema.@table" & vbNewLine
        ' COALESCE makes a NULL column act as a wildcard: a row whose ASSIGN_UID is NULL matches
        ' every passed ASSIGN_UID, while a filled one must match exactly. The same holds for
        ' DEF_UID and TYPE_UID. RG_BEWERTUNGSART_ID has no such fallback and must always match.
        SQL &= "where COALESCE(ASSIGN_UID,@asguid) = @asguid " & vbNewLine
        SQL &= "and COALESCE(DEF_UID,@defuid) = @defuid " & vbNewLine
        SQL &= "and COALESCE(TYPE_UID,@typeuid) = @typeuid " & vbNewLine
        SQL &= "and RG_BEWERTUNGSART_ID = @bewart " & vbNewLine
        ' LEN ignores trailing spaces, so besides empty and NULL texts, any text whose first
        ' character is a space is also left out.
        SQL &= "AND LEN(SUBSTRING([TEXT],1,1)) > 0" & vbNewLine 'Wenn Text leer ist nicht anzeigen
        ' CONVERT to nvarchar without a length keeps only the first 30 characters, so the sort
        ' uses that prefix. Ties are ordered by scale ID.
        SQL &= "ORDER BY convert(nvarchar,[TEXT]),RG_BEWERTUNGSART_SKALA_ID"
        SQL = PrepareSql(SQL, "RG_TYP_TEMPLATE_SKALA_TEXT")
        Return ds.RunQuery(SQL, ds.GetNewParameter("@bewart", RG_BEWERTUNGSART_ID), ds.GetNewParameter("@asguid", ASSIGN_UID), ds.GetNewParameter("@defuid", DEF_UID), ds.GetNewParameter("@typeuid", TYPE_UID))
    End Function

    ''' <summary>
    ''' Inserts one scale text for an assignment and scale position, leaving the DEFAULT_ columns
    ''' unset. Nothing checks for an existing text, so calling it twice stores two rows. The table
    ''' is named directly instead of going through PrepareSql.
    ''' </summary>
    Public Shared Sub InsertElementTextsForLookup(ds As TORTERIODataSource, RG_BEWERTUNGSART_ID As Integer, ASSIGN_UID As Guid, DEF_UID As Guid, TYPE_UID As Guid, Text As String, RG_SkalaID As Integer)
        Dim SQL As String
        SQL = "INSERT INTO BGH.RG_TYP_TEMPLATE_SKALA_TEXT (ASSIGN_UID,DEF_UID,TYPE_UID,RG_BEWERTUNGSART_ID,TEXT,RG_BEWERTUNGSART_SKALA_ID) VALUES (@asguid,@defuid,@typeuid,@bewart,@text,@sid)"
        ds.ExcecuteNonQuery(SQL, ds.GetNewParameter("@bewart", RG_BEWERTUNGSART_ID), ds.GetNewParameter("@asguid", ASSIGN_UID), ds.GetNewParameter("@defuid", DEF_UID), ds.GetNewParameter("@typeuid", TYPE_UID), ds.GetNewParameter("@text", Text), ds.GetNewParameter("@sid", RG_SkalaID))
    End Sub


End Class
