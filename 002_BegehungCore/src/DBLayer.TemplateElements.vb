' Reads and writes template configuration rows for an evaluation type: template elements, their
' per-scale texts with default values, template assignments, and template lists keyed by RG_ID.
' Elements are addressed in two ways: by RG_BEWERTUNGSART_ID plus an HID string, or by
' RG_BEWERTUNGSART_ID plus the ASSIGN_UID, DEF_UID and TYPE_UID triple. Each way has its own
' insert, active-state and update method. The active-state and scale-text methods first check
' whether a row exists and then choose between UPDATE and INSERT, so callers can use them for new
' and existing rows alike. Most methods take the data source as a parameter, while the HID
' hierarchy checks use the class-level DataSource.
Imports System.Data.Common
Imports TORTERIO.BLL
Imports DOX.Framework.Core
Imports TORTERIO.Tools

Partial Public Class DBLayer

    ''' <summary>
    ''' Upserts one scale-text row from a DataRow through InsertUpateManager. The row must carry
    ''' every column read below, since a missing column makes the DataRow indexer throw before
    ''' anything is written.
    ''' </summary>
    Public Shared Sub InsertUpdateElementTextsForLookup(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource, ByVal row As DataRow)

        Dim upManager As New TORTERIO.BLL.InsertUpateManager(ds, "BGH.RG_TYP_TEMPLATE_SKALA_TEXT")

        upManager.AddDataParameter("RG_BEWERTUNGSART_ID", row("RG_BEWERTUNGSART_ID"))
        upManager.AddDataParameter("HID", row("HID"))
        upManager.AddDataParameter("RG_BEWERTUNGSART_SKALA_ID", row("RG_BEWERTUNGSART_SKALA_ID"))
        upManager.AddDataParameter("Text", row("Text"))

        ' The UID triple is copied alongside the HID, so one row can carry both addressing forms
        ' as they stand in the source row.
        upManager.AddDataParameter("ASSIGN_UID", row("ASSIGN_UID"))
        upManager.AddDataParameter("TYPE_UID", row("TYPE_UID"))
        upManager.AddDataParameter("DEF_UID", row("DEF_UID"))

        'Default massnahme, dringlichkeit, gewerk, gefährdung
        upManager.AddDataParameter("DEFAULT_Massnahme", row("DEFAULT_Massnahme"))
        upManager.AddDataParameter("DEFAULT_Dringlichkeit", row("DEFAULT_Dringlichkeit"))
        upManager.AddDataParameter("DEFAULT_Gewerk", row("DEFAULT_Gewerk"))

        'Pruefungszuordnung
        upManager.AddDataParameter("RG_TYP_PRUEFUNG_ID", row("RG_TYP_PRUEFUNG_ID"))
        upManager.AddDataParameter("DEFAULT_Gefaehrdung", row("DEFAULT_Gefaehrdung"))

        'Neue Spalte auffüllen, sofern noch Werte enthalten sind
        upManager.AddDataParameter("IS_EDITABLE", If(IsDBNull(row("IS_EDITABLE")), 0, row("IS_EDITABLE")))

        ' A DBNull ID also gives an empty string here, so a null ID and an empty ID both take the
        ' insert branch. Any other ID value updates the row whose ID matches it.
        If row("ID").ToString <> String.Empty Then
            upManager.AddWhereParameter("ID", row("ID"))
            upManager.PerformUpdate()
        Else
            ' The new Guid is written back into the caller's row, so a later call with the same
            ' row updates this record instead of inserting a second one.
            row("ID") = Guid.NewGuid
            upManager.AddDataParameter("ID", row("ID"))
            upManager.PerformInsert()
        End If

    End Sub

    ''' <summary>
    ''' Inserts a template element keyed by evaluation type and HID without any existence check.
    ''' UpdateTemplateElementActiveState calls it only after its SELECT finds no matching row.
    ''' </summary>
    Public Shared Sub InsertTemplateElement(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource, ByVal RG_BEWERTUNGSART_ID As Integer, ByVal HID As String,
                                             ByVal IS_PARENT As Boolean, ByVal IS_ACTIVE As Boolean)

        Dim SQL As String = "INSERT INTO BGH.RG_TYP_TEMPLATE_ELEMENTS (RG_BEWERTUNGSART_ID,HID,IS_PARENT,IS_ACTIVE) VALUES (@baid,@hid,@par,ISNULL(@act,0))"

        ds.ExcecuteNonQuery(SQL, New DbParameter() {ds.GetNewParameter("@baid", RG_BEWERTUNGSART_ID), ds.GetNewParameter("@hid", HID), ds.GetNewParameter("@par", IS_PARENT), ds.GetNewParameter("@act", IS_ACTIVE)})

    End Sub

    ''' <summary>
    ''' UID-triple counterpart of InsertTemplateElement. HID and IS_PARENT are left out of the
    ''' column list, so they receive whatever the table supplies for omitted columns.
    ''' </summary>
    Public Shared Sub InsertTemplateMTElement(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource, ByVal RG_BEWERTUNGSART_ID As Integer, ByVal ASSIGN_UID As System.Guid, ByVal DEF_UID As System.Guid, ByVal TYPE_UID As System.Guid,
                                             ByVal IS_ACTIVE As Boolean)

        Dim SQL As String = "INSERT INTO BGH.RG_TYP_TEMPLATE_ELEMENTS (RG_BEWERTUNGSART_ID,ASSIGN_UID,DEF_UID,TYPE_UID,IS_ACTIVE) VALUES (@baid,@asguid,@defuid,@typeuid,ISNULL(@act,0))"

        ds.ExcecuteNonQuery(SQL, New DbParameter() {ds.GetNewParameter("@baid", RG_BEWERTUNGSART_ID), ds.GetNewParameter("@asguid", ASSIGN_UID), ds.GetNewParameter("@defuid", DEF_UID), ds.GetNewParameter("@typeuid", TYPE_UID), ds.GetNewParameter("@act", IS_ACTIVE)})

    End Sub

    ''' <summary>
    ''' Upserts the active and parent flags for one (RG_BEWERTUNGSART_ID, HID) pair, with a SELECT
    ''' deciding between UPDATE and the insert method. This method takes IS_ACTIVE before IS_PARENT,
    ''' while InsertTemplateElement takes them the other way round, so the call in the else branch
    ''' passes them in swapped order.
    ''' </summary>
    Public Shared Sub UpdateTemplateElementActiveState(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource, ByVal RG_BEWERTUNGSART_ID As Integer, ByVal HID As String, ByVal IS_ACTIVE As Boolean, ByVal IS_PARENT As Boolean)

        Dim SQL As String = "Select * from BGH.RG_TYP_TEMPLATE_ELEMENTS WHERE RG_BEWERTUNGSART_ID = @baid And HID = @hid"

        Dim dt As DataTable = ds.RunQuery(SQL, New DbParameter() {ds.GetNewParameter("@baid", RG_BEWERTUNGSART_ID), ds.GetNewParameter("@hid", HID)})

        If dt.Rows.Count > 0 Then

            ' If several rows share the pair, this UPDATE changes all of them.
            SQL = "UPDATE BGH.RG_TYP_TEMPLATE_ELEMENTS Set IS_ACTIVE = @act, IS_PARENT = @par WHERE RG_BEWERTUNGSART_ID = @baid And HID = @hid"

            ds.ExcecuteNonQuery(SQL, New DbParameter() {ds.GetNewParameter("@baid", RG_BEWERTUNGSART_ID), ds.GetNewParameter("@hid", HID), ds.GetNewParameter("@act", IS_ACTIVE), ds.GetNewParameter("@par", IS_PARENT)})

        Else
            InsertTemplateElement(ds, RG_BEWERTUNGSART_ID, HID, IS_PARENT, IS_ACTIVE)
        End If

    End Sub

    ''' <summary>
    ''' UID-triple counterpart of UpdateTemplateElementActiveState. Only IS_ACTIVE is written,
    ''' because this form has no parent flag.
    ''' </summary>
    Public Shared Sub UpdateTemplateMTElementActiveState(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource, ByVal RG_BEWERTUNGSART_ID As Integer, ByVal ASSIGN_UID As System.Guid, ByVal DEF_UID As System.Guid, ByVal TYPE_UID As System.Guid,
                                                         ByVal IS_ACTIVE As Boolean)

        Dim SQL As String = "Select * from BGH.RG_TYP_TEMPLATE_ELEMENTS WHERE RG_BEWERTUNGSART_ID = @baid And ASSIGN_UID = @asguid And DEF_UID = @defuid And TYPE_UID = @typeuid"

        Dim dt As DataTable = ds.RunQuery(SQL, New DbParameter() {ds.GetNewParameter("@baid", RG_BEWERTUNGSART_ID), ds.GetNewParameter("@asguid", ASSIGN_UID), ds.GetNewParameter("@defuid", DEF_UID), ds.GetNewParameter("@typeuid", TYPE_UID)})

        If dt.Rows.Count > 0 Then

            SQL = "UPDATE BGH.RG_TYP_TEMPLATE_ELEMENTS Set IS_ACTIVE = @act WHERE RG_BEWERTUNGSART_ID = @baid And ASSIGN_UID = @asguid And DEF_UID = @defuid And TYPE_UID = @typeuid"

            ds.ExcecuteNonQuery(SQL, New DbParameter() {ds.GetNewParameter("@baid", RG_BEWERTUNGSART_ID), ds.GetNewParameter("@asguid", ASSIGN_UID), ds.GetNewParameter("@defuid", DEF_UID), ds.GetNewParameter("@typeuid", TYPE_UID), ds.GetNewParameter("@act", IS_ACTIVE)})

        Else
            InsertTemplateMTElement(ds, RG_BEWERTUNGSART_ID, ASSIGN_UID, DEF_UID, TYPE_UID, IS_ACTIVE)
        End If

    End Sub

    ''' <summary>
    ''' Writes an element's BEURTEILUNG and then one text per scale step of its evaluation type. It
    ''' returns an empty string when scale rows were processed, or a fixed message when the
    ''' evaluation type has no scale rows.
    ''' </summary>
    Public Shared Function UpdateTemplateElement(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource, ByVal Element As DataRow) As String

        Dim retVal As String = String.Empty

        '### update beurteilung
        Dim SQL As String = "UPDATE BGH.RG_TYP_TEMPLATE_ELEMENTS Set BEURTEILUNG = @beurt WHERE RG_BEWERTUNGSART_ID = @baid And HID = @hid"

        ' This UPDATE runs before the scale lookup, so the BEURTEILUNG change is already made even
        ' when the method goes on to return the message.
        ds.ExcecuteNonQuery(SQL, New DbParameter() {ds.GetNewParameter("@baid", Element("RG_BEWERTUNGSART_ID").ToString), ds.GetNewParameter("@hid", Element("HID").ToString), ds.GetNewParameter("@beurt", Element("BEURTEILUNG"))})

        '### update Skala
        SQL = "Select *" & vbNewLine
        SQL &= "FROM BGH.RG_BEWERTUNGSART_SKALA " & vbNewLine
        SQL &= "WHERE RG_BEWERTUNGSART_ID = @baid" & vbNewLine

        Dim dtSkala As DataTable = ds.RunQuery(SQL, New DbParameter() {ds.GetNewParameter("@baid", Element("RG_BEWERTUNGSART_ID").ToString)})

        ' A Nothing result and an empty table both lead to the message branch, and then no scale
        ' text is touched.
        If Not dtSkala Is Nothing AndAlso dtSkala.Rows.Count > 0 Then

            Dim SQLInsert As String = "INSERT INTO BGH.RG_TYP_TEMPLATE_SKALA_TEXT (RG_BEWERTUNGSART_ID,HID,RG_BEWERTUNGSART_SKALA_ID,TEXT) VALUES (@baid,@hid,@sid,@text)"
            Dim SQLUpdate As String = "UPDATE BGH.RG_TYP_TEMPLATE_SKALA_TEXT Set TEXT = @text WHERE RG_BEWERTUNGSART_ID = @baid And HID = @hid And RG_BEWERTUNGSART_SKALA_ID = @sid"

            Dim SQLExist As String = "Select COUNT(*) FROM BGH.RG_TYP_TEMPLATE_SKALA_TEXT WHERE RG_BEWERTUNGSART_ID = @baid And HID = @hid And RG_BEWERTUNGSART_SKALA_ID = @sid"

            ' Each scale row picks its text column by SORT. For a scale row with SORT 2 the text
            ' comes from Element("TEXT_2"), so Element needs one TEXT_ column for every SORT value
            ' present in the scale.
            For Each sk As DataRow In dtSkala.Rows

                Dim exist As Object = ds.GetValue(SQLExist, New DbParameter() {ds.GetNewParameter("@baid", Element("RG_BEWERTUNGSART_ID").ToString), ds.GetNewParameter("@hid", Element("HID").ToString), ds.GetNewParameter("@sid", sk("RG_BEWERTUNGSART_SKALA_ID"))})
                ' COUNT(*) gives 0 when no text row exists yet for this scale step, which selects
                ' the insert. A DBNull result is handled the same way, and any positive count
                ' leads to the update.
                If IsDBNull(exist) OrElse exist = 0 Then
                    'insert
                    ds.ExcecuteNonQuery(SQLInsert, New DbParameter() {ds.GetNewParameter("@baid", Element("RG_BEWERTUNGSART_ID").ToString), ds.GetNewParameter("@hid", Element("HID").ToString), ds.GetNewParameter("@sid", sk("RG_BEWERTUNGSART_SKALA_ID")), ds.GetNewParameter("@text", Element("TEXT_" & sk("SORT").ToString))})
                Else
                    'update
                    ds.ExcecuteNonQuery(SQLUpdate, New DbParameter() {ds.GetNewParameter("@baid", Element("RG_BEWERTUNGSART_ID").ToString), ds.GetNewParameter("@hid", Element("HID").ToString), ds.GetNewParameter("@sid", sk("RG_BEWERTUNGSART_SKALA_ID")), ds.GetNewParameter("@text", Element("TEXT_" & sk("SORT").ToString))})

                End If

            Next

        Else
            retVal = "Es wurde keine Bewertungsskala für diese Bewertungsart gefunden!"
        End If

        Return retVal

    End Function

    ''' <summary>
    ''' Same flow as UpdateTemplateElement for the UID-triple form, except that each scale text also
    ''' carries four default values that are read per SORT.
    ''' </summary>
    Public Shared Function UpdateTemplateMTElement(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource, ByVal Element As DataRow) As String

        Dim retVal As String = String.Empty

        '### update beurteilung
        Dim SQL As String = "UPDATE BGH.RG_TYP_TEMPLATE_ELEMENTS Set BEURTEILUNG = @beurt WHERE RG_BEWERTUNGSART_ID = @baid And ASSIGN_UID = @asguid And DEF_UID = @defuid And TYPE_UID = @typeuid"

        ' The keys are passed as strings from ToString, and every statement in this method passes
        ' them the same way, so the BEURTEILUNG update and the existence check match on the same
        ' values.
        ds.ExcecuteNonQuery(SQL, New DbParameter() {ds.GetNewParameter("@baid", Element("RG_BEWERTUNGSART_ID").ToString),
                                                    ds.GetNewParameter("@asguid", Element("ASSIGN_UID").ToString),
                                                    ds.GetNewParameter("@defuid", Element("DEF_UID").ToString),
                                                    ds.GetNewParameter("@typeuid", Element("TYPE_UID").ToString),
                                                    ds.GetNewParameter("@beurt", Element("BEURTEILUNG"))})

        '### update Skala
        SQL = "Select *" & vbNewLine
        SQL &= "FROM BGH.RG_BEWERTUNGSART_SKALA " & vbNewLine
        SQL &= "WHERE RG_BEWERTUNGSART_ID = @baid" & vbNewLine

        Dim dtSkala As DataTable = ds.RunQuery(SQL, New DbParameter() {ds.GetNewParameter("@baid", Element("RG_BEWERTUNGSART_ID").ToString)})

        If Not dtSkala Is Nothing AndAlso dtSkala.Rows.Count > 0 Then

            Dim SQLInsert As String = "INSERT INTO BGH.RG_TYP_TEMPLATE_SKALA_TEXT (RG_BEWERTUNGSART_ID,ASSIGN_UID,DEF_UID,TYPE_UID,RG_BEWERTUNGSART_SKALA_ID,TEXT,DEFAULT_Massnahme,DEFAULT_Dringlichkeit,DEFAULT_Gewerk,DEFAULT_Gefaehrdung) VALUES (@baid,@asguid,@defuid,@typeuid,@sid,@text,@defmn,@defdrin,@defgew,@defgef)"
            Dim SQLUpdate As String = "UPDATE BGH.RG_TYP_TEMPLATE_SKALA_TEXT Set TEXT = @text, DEFAULT_Massnahme = @defmn, DEFAULT_Dringlichkeit = @defdrin, DEFAULT_Gewerk = @defgew, DEFAULT_Gefaehrdung = @defgef WHERE RG_BEWERTUNGSART_ID = @baid And ASSIGN_UID = @asguid And DEF_UID = @defuid And TYPE_UID = @typeuid And RG_BEWERTUNGSART_SKALA_ID = @sid" & vbNewLine

            Dim SQLExist As String = "Select COUNT(*) FROM BGH.RG_TYP_TEMPLATE_SKALA_TEXT WHERE RG_BEWERTUNGSART_ID = @baid And ASSIGN_UID = @asguid And DEF_UID = @defuid And TYPE_UID = @typeuid And RG_BEWERTUNGSART_SKALA_ID = @sid"

            For Each sk As DataRow In dtSkala.Rows

                Dim exist As Object = ds.GetValue(SQLExist, New DbParameter() {ds.GetNewParameter("@baid", Element("RG_BEWERTUNGSART_ID").ToString), ds.GetNewParameter("@asguid", Element("ASSIGN_UID").ToString), ds.GetNewParameter("@defuid", Element("DEF_UID").ToString), ds.GetNewParameter("@typeuid", Element("TYPE_UID").ToString), ds.GetNewParameter("@sid", sk("RG_BEWERTUNGSART_SKALA_ID"))})
                ' For SORT 3 the row supplies TEXT_3, DEFAULT_Massnahme_3,
                ' DEFAULT_Dringlichkeit_3, DEFAULT_Gewerk_3 and DEFAULT_Gefaehrdung_3. Insert and
                ' update write the same five values and differ only in whether the keys are
                ' inserted or matched.
                If IsDBNull(exist) OrElse exist = 0 Then
                    'insert
                    ds.ExcecuteNonQuery(SQLInsert, New DbParameter() {ds.GetNewParameter("@baid", Element("RG_BEWERTUNGSART_ID").ToString), ds.GetNewParameter("@asguid", Element("ASSIGN_UID").ToString), ds.GetNewParameter("@defuid", Element("DEF_UID").ToString), ds.GetNewParameter("@typeuid", Element("TYPE_UID").ToString), ds.GetNewParameter("@sid", sk("RG_BEWERTUNGSART_SKALA_ID")), ds.GetNewParameter("@text", Element("TEXT_" & sk("SORT").ToString)), ds.GetNewParameter("@defmn", Element("DEFAULT_Massnahme_" & sk("SORT").ToString)), ds.GetNewParameter("@defdrin", Element("DEFAULT_Dringlichkeit_" & sk("SORT").ToString)), ds.GetNewParameter("@defgew", Element("DEFAULT_Gewerk_" & sk("SORT").ToString)), ds.GetNewParameter("@defgef", Element("DEFAULT_Gefaehrdung_" & sk("SORT").ToString))})
                Else
                    'update
                    ds.ExcecuteNonQuery(SQLUpdate, New DbParameter() {ds.GetNewParameter("@baid", Element("RG_BEWERTUNGSART_ID").ToString), ds.GetNewParameter("@asguid", Element("ASSIGN_UID").ToString), ds.GetNewParameter("@defuid", Element("DEF_UID").ToString), ds.GetNewParameter("@typeuid", Element("TYPE_UID").ToString), ds.GetNewParameter("@sid", sk("RG_BEWERTUNGSART_SKALA_ID")), ds.GetNewParameter("@text", Element("TEXT_" & sk("SORT").ToString)), ds.GetNewParameter("@defmn", Element("DEFAULT_Massnahme_" & sk("SORT").ToString)), ds.GetNewParameter("@defdrin", Element("DEFAULT_Dringlichkeit_" & sk("SORT").ToString)), ds.GetNewParameter("@defgew", Element("DEFAULT_Gewerk_" & sk("SORT").ToString)), ds.GetNewParameter("@defgef", Element("DEFAULT_Gefaehrdung_" & sk("SORT").ToString))})
                End If

            Next

        Else
            retVal = "Es wurde keine Bewertungsskala für diese Bewertungsart gefunden!"
        End If

        Return retVal

    End Function

    Public Shared Function SelectTemplateAssigns(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource, ByVal RG_BEWERTUNGSART_ID As Integer) As DataTable
        Dim SQL As String = "Select * FROM @schema.@table WHERE RG_BEWERTUNGSART_ID = @baid"

        Return ds.RunQuery(PrepareSql(SQL, "RG_TYP_TEMPLATE_ASSIGNS"), New DbParameter() {ds.GetNewParameter("@baid", RG_BEWERTUNGSART_ID)})
    End Function

    ''' <summary>
    ''' Reads the same table under the fixed BGH schema, narrowed to one HID. The result may hold
    ''' several rows or none.
    ''' </summary>
    Public Shared Function SelectTemplateAssign(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource, ByVal RG_BEWERTUNGSART_ID As Integer, ByVal HID As String) As DataTable

        Dim SQL As String = "Select * FROM BGH.RG_TYP_TEMPLATE_ASSIGNS WHERE RG_BEWERTUNGSART_ID = @baid And HID = @hid"

        Return ds.RunQuery(SQL, New DbParameter() {ds.GetNewParameter("@baid", RG_BEWERTUNGSART_ID), ds.GetNewParameter("@hid", HID)})

    End Function

    ''' <summary>
    ''' Removes every assignment row for the pair, whatever its XID, Rootname or APPSPACE_UID.
    ''' </summary>
    Public Shared Sub DeleteTemplateAssign(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource, ByVal RG_BEWERTUNGSART_ID As Integer, ByVal HID As String)

        Dim SQL As String = "DELETE FROM BGH.RG_TYP_TEMPLATE_ASSIGNS WHERE RG_BEWERTUNGSART_ID = @baid And HID = @hid"

        ds.ExcecuteNonQuery(SQL, New DbParameter() {ds.GetNewParameter("@baid", RG_BEWERTUNGSART_ID), ds.GetNewParameter("@hid", HID)})

    End Sub

    ''' <summary>
    ''' Replaces rather than adds. Existing assignments for the (RG_BEWERTUNGSART_ID, HID) pair are
    ''' deleted first, so the pair is left with the single row inserted here, whatever values the
    ''' old rows held.
    ''' </summary>
    Public Shared Sub InsertTemplateAssign(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource, ByVal RG_BEWERTUNGSART_ID As Integer, ByVal HID As String, ByVal XID As Integer, ByVal Rootname As String, ByVal APPSPACE_UID As String)

        DeleteTemplateAssign(ds, RG_BEWERTUNGSART_ID, HID)

        Dim SQL As String = "INSERT INTO BGH.RG_TYP_TEMPLATE_ASSIGNS (RG_BEWERTUNGSART_ID, HID, XID, Rootname, APPSPACE_UID) VALUES (@baid, @hid, @xid, @name, @appuid)"

        ds.ExcecuteNonQuery(SQL, New DbParameter() {ds.GetNewParameter("@baid", RG_BEWERTUNGSART_ID), ds.GetNewParameter("@hid", HID), ds.GetNewParameter("@xid", XID), ds.GetNewParameter("@name", Rootname), ds.GetNewParameter("@appuid", APPSPACE_UID)})

    End Sub

    ''' <summary>
    ''' Reports whether any ancestor of HID is registered as a template element under CONFIG_ID. HID
    ''' itself is not checked: the loop starts with its parent, climbs until Parent is Nothing, and
    ''' returns on the first hit.
    ''' </summary>
    Public Shared Function IsParentTemplate(ByVal HID As HID, ByVal CONFIG_ID As Guid) As Boolean

        Dim val As Object

        Dim SQL As String = "Select Count(*) FROM BGH.RG_TYP_TEMPLATE_ELEMENTS WHERE HID = @hid And CONFIG_ID = @cid"

        'check parents
        While Not HID.Parent Is Nothing

            ' Uses the class-level DataSource. A count greater than zero for this ancestor is
            ' enough to end the search with True.
            val = DataSource.GetValue(SQL, New DbParameter() {DataSource.GetNewParameter("@hid", HID.Parent.ToString), DataSource.GetNewParameter("@cid", CONFIG_ID.ToString)})

            If Not IsDBNull(val) AndAlso val > 0 Then
                Return True
            End If

            ' Reassigning the ByVal parameter only moves the local reference one level up. The
            ' caller's variable keeps pointing at the original HID.
            HID = HID.Parent

        End While

        Return False

    End Function

    ''' <summary>
    ''' Single-level counterpart of IsParentTemplate that checks only the given HID under CONFIG_ID.
    ''' A DBNull or zero count gives False.
    ''' </summary>
    Public Shared Function IsTemplate(ByVal HID As HID, ByVal CONFIG_ID As Guid) As Boolean

        Dim val As Object

        Dim SQL As String = "Select Count(*) FROM BGH.RG_TYP_TEMPLATE_ELEMENTS WHERE HID = @hid And CONFIG_ID = @cid"

        val = DataSource.GetValue(SQL, New DbParameter() {DataSource.GetNewParameter("@hid", HID.ToString), DataSource.GetNewParameter("@cid", CONFIG_ID.ToString)})

        If Not IsDBNull(val) AndAlso val > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Clears IS_PARENT on every element below HID within the configuration. For HID "1-2" the
    ''' pattern is "1-2-%", which matches "1-2-3" and "1-2-3-4" but neither "1-2" itself nor "1-20".
    ''' </summary>
    Public Shared Sub SetChildrenNotParent(ByVal HID As String, ByVal CONFIG_ID As Guid)

        Dim SQL As String = "UPDATE BGH.RG_TYP_TEMPLATE_ELEMENTS Set IS_PARENT = 0 WHERE HID Like @hid And CONFIG_ID = @cid"

        DataSource.ExcecuteNonQuery(SQL, New DbParameter() {DataSource.GetNewParameter("@hid", HID.ToString + "-%"), DataSource.GetNewParameter("@cid", CONFIG_ID.ToString)})

    End Sub

    ''' <summary>
    ''' Lists template rows for RG_ID sorted by HID, taking the table name from Table_RG_Templates.
    ''' </summary>
    Public Shared Function SelectTemplates(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource, ByVal rgid As Guid) As DataTable

        Dim SQL As String = "Select * FROM @schema.@table WHERE RG_ID = @rgid ORDER BY HID"

        Return ds.RunQuery(PrepareSql(SQL, Table_RG_Templates), New DbParameter() {ds.GetNewParameter("@rgid", rgid)})

    End Function

    ''' <summary>
    ''' Returns the same rows as SelectTemplates plus a bit column B1300, which tells whether the
    ''' template has at least one matching check row.
    ''' </summary>
    Public Shared Function SelectTemplatesB1300(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource, ByVal rgid As Guid) As DataTable

        ' The CASE turns the count per template into a bit. A template with, for example, 3
        ' matching check rows gets 1. A template with no match gets a null count from the left
        ' join, which falls to the ELSE branch and gives 0.
        Dim SQL As String = "Select templ.*,Convert(bit,case when B1300.B1300> 0 then 1 else 0 end) as B1300" & vbNewLine
        SQL &= "FROM @schema.@table0 as templ" & vbNewLine
        SQL &= "left join (" & vbNewLine
        SQL &= "select pruef.TEMPLATE_UID, count(*) as B1300  from @schema.@table1 as pruef" & vbNewLine
        ' Matching is by substring, so any MTGRUNDLAGE_NAME containing B1300 or B1301 counts. The
        ' RG_ID filter appears both here and on the outer templates, and both use the same @rgid
        ' parameter.
        SQL &= "where pruef.RG_ID = @rgid and (MTGRUNDLAGE_NAME like '%B1300%' or MTGRUNDLAGE_NAME like '%B1301%')" & vbNewLine
        SQL &= "group by pruef.TEMPLATE_UID) as B1300 on templ.EL_TEMPL_UID = B1300.TEMPLATE_UID" & vbNewLine
        SQL &= "WHERE templ.RG_ID = @rgid ORDER BY templ.HID" & vbNewLine

        ' Here PrepareSql gets an array of two table names, since this SQL refers to @table0 and
        ' @table1 rather than a single @table.
        Return ds.RunQuery(PrepareSql(SQL, {Table_RG_Templates, "RG_ElementsTemp_Pruefungen"}), New DbParameter() {ds.GetNewParameter("@rgid", rgid)})

    End Function

    ''' <summary>
    ''' Lists template surface rows for RG_ID, ordered by NAME rather than by HID.
    ''' </summary>
    Public Shared Function SelectTemplateFlaechen(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource, ByVal rgid As Guid) As DataTable

        Dim SQL As String = "Select * FROM @schema.@table WHERE RG_ID = @rgid ORDER BY NAME"

        Return ds.RunQuery(PrepareSql(SQL, Table_RG_Templates_Flaechen), New DbParameter() {ds.GetNewParameter("@rgid", rgid)})

    End Function

End Class
