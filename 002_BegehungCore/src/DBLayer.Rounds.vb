Option Strict Off
Imports System.Data.Common
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL
Imports DOX.Framework.Core
Imports TORTERIO.PM.Runtime.ClientInterface

Partial Public Class DBLayer

#Region "Fields"

    Private Const PMStateChanged As String = "StateChanged"

#End Region 'Fields

#Region "Rundgang"

    ''' <summary>
    ''' Finds the latest earlier closed round for the same object. It takes the given round's OBJID
    ''' element-data row, finds every other round with the same OBJID value and the same RG_TYP_ID,
    ''' created strictly before it and at STATUSNUM 50, and returns the newest of them. It returns
    ''' Guid.Empty when the given round has no OBJID row or no such predecessor exists.
    ''' </summary>
    Public Shared Function SelectPreviousRundgangID(ds As TORTERIODataSource, rgId As Guid) As Guid

        Dim sql As String = ""
        sql &= "select top 1 rg1.*" & vbCrLf
        sql &= "from @schema.@table0 as rg" & vbCrLf
        sql &= "inner join @schema.@table1 as obj on rg.RG_ID = obj.RG_EL_HIST_ID And obj.EL_DATEN_NAME = 'OBJID'" & vbCrLf
        ' The self-join on name and value finds every element-data row carrying the same OBJID
        ' value, including the given round's own row, which the rg.RG_ID <> rg1.RG_ID condition on
        ' the next join then discards.
        sql &= "inner join @schema.@table1 as obj1 on obj.EL_DATEN_WERT = obj1.EL_DATEN_WERT and obj.EL_DATEN_NAME = obj1.EL_DATEN_NAME" & vbCrLf
        ' The strict CRDAT comparison means a round created at exactly the same timestamp is never
        ' treated as a predecessor. STATUSNUM 50 is the value the stats query labels
        ' 'Abgeschlossen'.
        sql &= "inner join @schema.@table0 as rg1 on obj1.RG_EL_HIST_ID = rg1.RG_ID and rg.RG_ID <> rg1.RG_ID and rg.RG_TYP_ID = rg1.RG_TYP_ID and rg.CRDAT > rg1.CRDAT and rg1.STATUSNUM = 50" & vbCrLf
        sql &= "where rg.RG_ID = @rg_id" & vbCrLf
        ' Descending CRDAT together with top 1 picks the most recent predecessor; with rounds
        ' created on day 1, 5 and 9 and the given round on day 10, the day-9 round is returned.
        sql &= "order by rg1.CRDAT desc" & vbCrLf


        Dim tabl As DataTable = ds.RunQuery(PrepareSql(sql, Table_Rundgang, Table_ELEMENTE_DATEN), ds.GetNewParameter("@rg_id", rgId))
        If Not tabl Is Nothing AndAlso tabl.Rows.Count > 0 Then
            ' The row comes from rg1.*, so RG_ID here is the predecessor's id. With Option Strict
            ' Off, the Object value converts implicitly to the Guid return type.
            Return tabl.Rows(0)("RG_ID")
        End If

        Return Guid.Empty

    End Function

    Public Shared Function SelectRundgaenge(ds As TORTERIODataSource, rgIds As Generic.List(Of String)) As DataTable
        Dim paramList As New List(Of DbParameter)
        Dim paramNames As New List(Of String)
        For i As Integer = 0 To rgIds.Count - 1
            Dim paramName As String = "@rgid" & i
            paramNames.Add(paramName)
            paramList.Add(ds.GetNewParameter(paramName, rgIds(i)))
        Next
        ' An empty list produces IN (''), which keeps the SQL valid and matches no round, so the
        ' result is an empty table rather than an error.
        Dim inList As String = If(paramNames.Count > 0, Join(paramNames.ToArray, ","), "''")

        ' RG_ID is converted to nvarchar(36) because the ids arrive as strings. Rounds at
        ' STATUSNUM 50 are excluded. LastUpdateUser and LastUpdateDate are added as empty-string
        ' columns so every row carries them.
        Dim sql As String = String.Format("select *,'' as LastUpdateUser,'' as LastUpdateDate from @schema.@table WHERE CONVERT(nvarchar(36),RG_ID) IN ({0}) and STATUSNUM <> 50", inList)
        Return ds.RunQuery(PrepareSql(sql, Table_Rundgang), paramList.ToArray)
    End Function


    ''' <summary>
    ''' The string is placed into the IN clause unchanged, so the caller must pass a ready SQL value
    ''' list such as 'id1','id2'. Apart from that, the filter matches the list overload.
    ''' </summary>
    Public Shared Function SelectRundgaenge(ds As TORTERIODataSource, rgIds As String) As DataTable

        Dim sql As String = String.Format("select *,'' as LastUpdateUser,'' as LastUpdateDate from @schema.@table WHERE CONVERT(nvarchar(36),RG_ID) IN ({0}) and STATUSNUM <> 50", rgIds)
        Dim tabl As DataTable = ds.RunQuery(PrepareSql(sql, Table_Rundgang))

        Return tabl
    End Function

    Public Shared Function SelectRundgaengeLiegList(ds As TORTERIODataSource) As DataTable
        ' The inner joins keep only rounds that have both a LIEGID and an OBJID element-data row.
        ' A round with several rows of either name appears once per combination.
        Dim sql As String = "select rg.RG_ID,data.EL_DATEN_WERT as LIEG_ID,data_obj.EL_DATEN_WERT as OBJ_ID from @schema.@table0 as rg" & vbCrLf
        sql &= "inner join @schema.@table1 As data On data.RG_EL_HIST_ID = rg.RG_ID And data.EL_DATEN_NAME='LIEGID'" & vbCrLf
        sql &= "inner join @schema.@table1 as data_obj on data_obj.RG_EL_HIST_ID = rg.RG_ID and data_obj.EL_DATEN_NAME='OBJID'" & vbCrLf
        Return ds.RunQuery(PrepareSql(sql, Table_Rundgang, Table_ELEMENTE_DATEN))
    End Function

    Public Shared Function SelectRundgaengeAnlagenList(ds As TORTERIODataSource) As DataTable
        Dim sql As String = "select rg.RG_ID,data.EL_DATEN_WERT as HID from @schema.@table0 as rg" & vbCrLf
        ' LIKE 'HID%' matches every element-data name that starts with HID, so a round yields one
        ' row per such entry. The query runs through RunQueryTimeOut with a timeout value of 60
        ' rather than through RunQuery.
        sql &= "inner join @schema.@table1 As data On data.RG_EL_HIST_ID = rg.RG_ID And data.EL_DATEN_NAME like 'HID%'" & vbCrLf
        Return ds.RunQueryTimeOut(PrepareSql(sql, Table_Rundgang, Table_ELEMENTE_DATEN), 60)
    End Function

    ''' <summary>
    ''' Returns a table with the appspace, the number of rundgänge for that appspace, sorted by statusnum and the appspace
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="appSpaceName">If not empty, only query that appspace. If empty, query all appspaces</param>
    ''' <returns></returns>
    Public Shared Function SelectRundgaengeListStats(ds As TORTERIODataSource, appSpaceName As String) As DataTable
        Dim paramList As New List(Of DbParameter)
        ' Counts rounds per combination of status, LIEGID, OBJID, HID and APPSPACE. The left joins
        ' keep rounds that lack any of these data rows and group them under NULL values.
        Dim sql As String = "select count(rg.statusnum) as ANZ_STATUS," & vbCrLf
        ' A STATUSNUM outside the listed cases gets a NULL STATUS_TEXT, but it still forms its own
        ' group.
        sql &= "case rg.statusnum" & vbCrLf
        sql &= vbTab & "when 10 then 'Erstellt'" & vbCrLf
        sql &= "When 20 Then 'Daten hinzugefügt'" & vbCrLf
        sql &= "when 30 then 'Ausgecheckt'" & vbCrLf
        sql &= "When 35 Then 'Onlinebearbeitung'" & vbCrLf
        sql &= "when 40 then 'Eingecheckt'" & vbCrLf
        sql &= "When 50 Then 'Abgeschlossen'" & vbCrLf
        sql &= "when 60 then 'Gelöscht'" & vbCrLf
        sql &= "End As STATUS_TEXT, rg.STATUSNUM, data.EL_DATEN_WERT As LIEG_ID, data_obj.EL_DATEN_WERT As OBJ_ID,data_HID.EL_DATEN_WERT as HID,data_APP.EL_DATEN_WERT as APPSPACE" & vbCrLf
        sql &= "from @schema.@table0 as rg" & vbCrLf
        sql &= "left join @schema.@table1 As data On data.RG_EL_HIST_ID = rg.RG_ID And data.EL_DATEN_NAME='LIEGID'" & vbCrLf
        sql &= "left join @schema.@table1 as data_obj on data_obj.RG_EL_HIST_ID = rg.RG_ID and data_obj.EL_DATEN_NAME='OBJID'" & vbCrLf
        ' A round with several HID-prefixed rows is counted once per HID row, so ANZ_STATUS counts
        ' joined rows rather than distinct rounds.
        sql &= "left join @schema.@table1 As data_HID On data_HID.RG_EL_HIST_ID = rg.RG_ID And data_HID.EL_DATEN_NAME like 'HID%'" & vbCrLf
        sql &= "left join @schema.@table1 as data_APP on data_APP.RG_EL_HIST_ID = rg.RG_ID and data_APP.EL_DATEN_NAME='APPSPACE'" & vbCrLf

        ' Filtering on the left-joined APPSPACE value drops rounds without an APPSPACE row
        ' whenever a name is given. An empty name skips the WHERE clause and returns all
        ' appspaces.
        If appSpaceName <> String.Empty Then
            sql &= "where data_APP.EL_DATEN_WERT =@appspace" & vbCrLf
            paramList.Add(ds.GetNewParameter("@appspace", appSpaceName))
        End If

        ' STATUS_TEXT is not listed in the GROUP BY because it is derived solely from the grouped
        ' STATUSNUM.
        sql &= "group by data.EL_DATEN_WERT,data_obj.EL_DATEN_WERT,data_HID.EL_DATEN_WERT,data_APP.EL_DATEN_WERT,rg.STATUSNUM" & vbCrLf

        Return ds.RunQuery(PrepareSql(sql, Table_Rundgang, Table_ELEMENTE_DATEN), paramList.ToArray)
    End Function

    ''' <summary>
    ''' Sets the round's begin, end and BEAUF dates and stamps the change time and user. BeginnDT
    ''' and EndeDT are passed through unchanged, while a Nothing beaufDT is mapped to DBNull.Value,
    ''' so that column can be cleared by passing Nothing.
    ''' </summary>
    Public Shared Sub UpdateRundgangDatum(ByVal ds As TORTERIODataSource, ByVal rgId As Guid, ByVal BeginnDT As Object, ByVal EndeDT As Object, ByVal beaufDT As Object, ByVal UserID As Integer)
        Dim iupdate As New InsertUpateManager(ds, PrepareSql("@schema.@table", Table_Rundgang))

        iupdate.AddDataParameter("BEGINN_DT", BeginnDT)
        iupdate.AddDataParameter("ENDE_DT", EndeDT)
        If beaufDT Is Nothing Then
            iupdate.AddDataParameter("BEAUF_DT", DBNull.Value)
        Else
            iupdate.AddDataParameter("BEAUF_DT", beaufDT)
        End If

        iupdate.AddDataParameter("CHDAT", Now)
        iupdate.AddDataParameter("CHUID", UserID)

        iupdate.AddWhereParameter("RG_ID", rgId)

        iupdate.PerformUpdate()

    End Sub

    ''' <summary>
    ''' Keeps the flag and its timestamp consistent. Closing stores the current time, and reopening
    ''' clears ABGESCHLOSSEN_DT to NULL rather than leaving the old date behind.
    ''' </summary>
    Public Shared Sub UpdateRundgangAbgeschlossen(ByVal ds As TORTERIODataSource, ByVal rgId As Guid, ByVal abgeschlossen As Boolean, ByVal UserID As Integer)
        Dim iupdate As New InsertUpateManager(ds, PrepareSql("@schema.@table", Table_Rundgang))

        If abgeschlossen Then
            iupdate.AddDataParameter("ABGESCHLOSSEN", True)
            iupdate.AddDataParameter("ABGESCHLOSSEN_DT", Now)
        Else
            iupdate.AddDataParameter("ABGESCHLOSSEN", False)
            iupdate.AddDataParameter("ABGESCHLOSSEN_DT", DBNull.Value)
        End If
        iupdate.AddDataParameter("CHDAT", Now)
        iupdate.AddDataParameter("CHUID", UserID)

        iupdate.AddWhereParameter("RG_ID", rgId)
        iupdate.PerformUpdate()

    End Sub

#End Region 'Rundgang

#Region "Rundgang Abschnitt"
    ''' <summary>
    ''' Returns the first section row with the given id, or Nothing when none exists. The Guid is
    ''' passed to the query as its string form.
    ''' </summary>
    Public Shared Function SelectRundgangAbschnitt(ds As TORTERIODataSource, ID As Guid) As DataRow
        Dim sql = "Select * FROM @schema.@table WHERE RG_ABSCHN_ID = @id"
        Dim tabl As DataTable = ds.RunQuery(PrepareSql(sql, Table_RundgangAbschnitt), ds.GetNewParameter("@id", ID.ToString))
        If tabl.Rows.Count > 0 Then
            Return tabl.Rows(0)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Gibt die ID des Abschnitts für den Rundgang zurück
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="rg_ID"></param>
    ''' <returns></returns>
    Public Shared Function SelectAbschnittIDByRG_ID(ds As TORTERIODataSource, rg_ID As Guid) As Guid
        Dim sql = "SELECT RG_ABSCHN_ID FROM @schema.@table WHERE RG_ID = '" + rg_ID.ToString + "'"
        ' GetValue yields a single value. When no section exists for the round it returns Nothing,
        ' which maps to Guid.Empty; otherwise the value must already be a Guid for DirectCast to
        ' succeed.
        Dim Value As Object = ds.GetValue(PrepareSql(sql, Table_RundgangAbschnitt))

        If Value Is Nothing Then
            Return Guid.Empty
        End If
        Return DirectCast(Value, Guid)
    End Function

    ''' <summary>
    ''' Gibt für Rundgänge vom Typ 2 die Anzahl der offenen und aller Massnahmen als Text zurück
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="RGID"></param>
    ''' <returns></returns>
    Public Shared Function SelectRundgangInformation(ds As TORTERIODataSource, RGID As Guid, RG_TYP_ID As Integer) As String
        ' Only RG_TYP_ID 2 produces text; every other type returns an empty string.
        Dim returnstring As String
        If RG_TYP_ID = 2 Then
            Dim sql As String = ""
            ' CountAll counts every measure linked to the round's element history. CountOpen
            ' counts those whose Status is not one of the two listed ids, and isnull turns the
            ' empty-sum NULL into 0. With 5 measures, 2 of them in the listed statuses, the text
            ' reads "3 von 5 Massnahmen offen ".
            sql &= "select count(*) CountAll, isnull(sum(case when mn.Status not in ('801772cc-0453-4cb0-be64-44fa7d82e698','3c8f829c-3ecb-4086-9357-368326bb6a2c') then 1 else 0 end),0) CountOpen" & vbCrLf
            sql &= "from [BGH].[RG_ELEMENTE_HISTORIE] as elem" & vbCrLf
            sql &= "inner join [BGH].[RG_ABSCHN_MASSNAHMEN] as mn on elem.RG_EL_HIST_ID = mn.RG_EL_HIST_ID" & vbCrLf
            sql &= "where elem.RG_ID = @rgid " & vbCrLf

            Dim CountAll = 0
            Dim CountOpen = 0
            ' This query names its tables directly with the BGH schema and is not passed through
            ' PrepareSql.
            Dim tbl As DataTable = ds.RunQuery(sql, ds.GetNewParameter("@rgid", RGID))
            If Not tbl Is Nothing AndAlso tbl.Rows.Count > 0 Then
                CountAll = tbl.Rows(0)("CountAll")
                CountOpen = tbl.Rows(0)("CountOpen")
            End If

            If Not IsDBNull(CountOpen) Then
                returnstring = CountOpen & " von " & CountAll & " Massnahmen offen "
            Else
                returnstring = ""
            End If
        Else
            returnstring = ""
        End If
        Return returnstring
    End Function

    ''' <summary>
    ''' Returns all section rows of the round, passing the id as its string form as
    ''' SelectRundgangAbschnitt does.
    ''' </summary>
    Public Shared Function SelectRundgangAbschnitte(ds As TORTERIODataSource, rgId As Guid) As DataTable
        Dim sql = "Select * FROM @schema.@table WHERE RG_ID = @id"
        Dim tabl As DataTable = ds.RunQuery(PrepareSql(sql, Table_RundgangAbschnitt), ds.GetNewParameter("@id", rgId.ToString))
        Return tabl
    End Function
    Public Shared Function SelectRundgangMaxBewertung(ds As TORTERIODataSource, rgId As Guid) As DataTable
        ' Returns the rating-scale row for every rating on the round's non-deleted elements.
        ' Descending SORT puts the highest-sorted scale entry in row 0, and several elements with
        ' the same rating yield repeated rows.
        Dim sql As String = "Select scale.* from @schema.@table0 As elem" & vbCrLf
        sql &= "inner join @schema.@table1 As bew On elem.RG_EL_HIST_ID = bew.RG_EL_HIST_ID" & vbCrLf
        sql &= "inner join @schema.@table2 As scale On bew.RG_BEWERTUNGSART_SKALA_ID = scale.RG_BEWERTUNGSART_SKALA_ID" & vbCrLf
        ' The CASE treats a NULL IS_DELETED as 0, so elements that were never flagged count as not
        ' deleted.
        sql &= "where rg_id=@rgid And Case When elem.IS_DELETED Is null Then 0 Else elem.IS_DELETED End = 0" & vbCrLf
        sql &= "order by scale.SORT desc" & vbCrLf
        ' The three table constants are passed to PrepareSql in the order of the @table0, @table1
        ' and @table2 placeholders.
        sql = PrepareSql(sql, Table_ELEMENTE_HISTORIE, Table_ELEMENTE_BEWERTUNG, Table_RundgangBewertungsartSkala)
        Dim tbl As DataTable = ds.RunQuery(sql, ds.GetNewParameter("@rgid", rgId))
        Return tbl
    End Function
#End Region 'Rundgang Abschnitt

#Region "Rundgang speichern"
    ''' <summary>
    ''' Generates the round's Guid in code so it can be returned without reading it back. The round
    ''' starts at RGStates.None, and the shared UID fills both the creator and the last-changer
    ''' columns.
    ''' </summary>
    Public Shared Function InsertRundgang(ByVal ds As TORTERIODataSource, ByVal beschreibung As String, ByVal typId As Integer) As Guid

        Dim rgId As Guid = Guid.NewGuid
        Dim iupdate As New InsertUpateManager(ds, "BGH.RG")
        iupdate.AddDataParameter("RG_ID", rgId)
        iupdate.AddDataParameter("BESCHREIBUNG", beschreibung)
        iupdate.AddDataParameter("RG_TYP_ID", typId)
        iupdate.AddDataParameter("STATUSNUM", RGStates.None)
        iupdate.AddDataParameter("CRUID", UID)
        iupdate.AddDataParameter("CRDAT", Now)
        iupdate.AddDataParameter("CHUID", UID)
        iupdate.AddDataParameter("CHDAT", Now)

        iupdate.PerformInsert()

        Return rgId

    End Function


    ''' <summary>
    ''' Identical to the overload above except that CONTENT_FRAME is also written.
    ''' </summary>
    Public Shared Function InsertRundgang(ByVal ds As TORTERIODataSource, ByVal beschreibung As String, ByVal typId As Integer, ByVal content_frame As String) As Guid

        Dim rgId As Guid = Guid.NewGuid
        Dim iupdate As New InsertUpateManager(ds, "BGH.RG")
        iupdate.AddDataParameter("RG_ID", rgId)
        iupdate.AddDataParameter("BESCHREIBUNG", beschreibung)
        iupdate.AddDataParameter("RG_TYP_ID", typId)
        iupdate.AddDataParameter("STATUSNUM", RGStates.None)
        iupdate.AddDataParameter("CONTENT_FRAME", content_frame)
        iupdate.AddDataParameter("CRUID", UID)
        iupdate.AddDataParameter("CRDAT", Now)
        iupdate.AddDataParameter("CHUID", UID)
        iupdate.AddDataParameter("CHDAT", Now)

        iupdate.PerformInsert()

        Return rgId

    End Function

    ''' <summary>
    ''' Writes the new status first. For Deleted, it then removes the round's rows from
    ''' rg_el_hist_id_el_id, selected through the element history of the round. Finally, for every
    ''' state, it raises the StateChanged process event keyed by the round id.
    ''' </summary>
    Public Shared Sub UpdateRundgangStatus(ByVal ds As TORTERIODataSource, ByVal rgId As Guid, ByVal state As RGStates, ByVal chuid As Integer)
        Dim iupdate As New InsertUpateManager(ds, "BGH.RG")
        iupdate.AddDataParameter("STATUSNUM", state)
        iupdate.AddDataParameter("CHUID", chuid)
        iupdate.AddDataParameter("CHDAT", Now)
        iupdate.AddWhereParameter("RG_ID", rgId)

        iupdate.PerformUpdate()

        If state = RGStates.Deleted Then
            'Das Löschen von Objekten einer nicht mehr benötigten Begehung löschen
            Dim sql = "DELETE FROM @schema.@table0 WHERE RG_EL_HIST_ID in (SELECT RG_EL_HIST_ID FROM @schema.@table1 WHERE RG_ID = @rgid)"
            ds.ExcecuteNonQuery(
                PrepareSql(sql, "rg_el_hist_id_el_id", Table_ELEMENTE_HISTORIE),
                ds.GetNewParameter("@rgid", rgId))
        End If

        ' Runs after the update and the optional delete, so the event is created once the new
        ' status has been written.
        PMClient.CreateEventAbortExsisting(ds, "BGH", PMStateChanged, rgId.ToString, Nothing, chuid)
    End Sub

    ''' <summary>
    ''' The UID parameter hides the shared UID, so the checkout columns receive the caller's value.
    ''' CHDAT and CHUID are left unchanged.
    ''' </summary>
    Public Shared Sub SetRundgangCheckoutUser(ds As TORTERIODataSource, rgid As Guid, UID As Integer, Workstation As String)
        Dim iupdate As New InsertUpateManager(ds, "BGH.RG")
        iupdate.AddDataParameter("CheckoutUID", UID)
        iupdate.AddDataParameter("CheckoutDAT", Now)
        iupdate.AddDataParameter("CheckoutWS", Workstation)
        iupdate.AddWhereParameter("RG_ID", rgid)
        iupdate.PerformUpdate()
    End Sub

    Public Shared Sub UpdateRundgangBeschreibung(ByVal ds As TORTERIODataSource, ByVal rgId As Guid, ByVal Beschreibung As String, ByVal UserID As Integer)
        ' Unlike the InsertUpateManager-based updates, which stamp CHDAT with the client's Now,
        ' this statement takes the timestamp from the database server's GETDATE().
        Dim sql As String = "UPDATE @schema.@table Set BESCHREIBUNG_LANG = @beschr, CHDAT=GETDATE(), CHUID=@uid WHERE RG_ID = @rgid"
        ds.ExcecuteNonQuery(PrepareSql(sql, Table_Rundgang), ds.GetNewParameter("@beschr", Beschreibung), ds.GetNewParameter("@rgid", rgId), ds.GetNewParameter("@uid", UserID))
    End Sub

    Public Shared Sub UpdateRundgangBeschreibungKurz(ByVal ds As TORTERIODataSource, ByVal rgId As Guid, ByVal Beschreibung As String, ByVal UserID As Integer)
        ' Same statement as UpdateRundgangBeschreibung, but it writes the short BESCHREIBUNG
        ' column instead of BESCHREIBUNG_LANG.
        Dim sql As String = "UPDATE @schema.@table Set BESCHREIBUNG = @beschr, CHDAT=GETDATE(), CHUID=@uid WHERE RG_ID = @rgid"
        ds.ExcecuteNonQuery(PrepareSql(sql, Table_Rundgang), ds.GetNewParameter("@beschr", Beschreibung), ds.GetNewParameter("@rgid", rgId), ds.GetNewParameter("@uid", UserID))
    End Sub
#End Region 'Rundgang speichern

#Region "Abschnitt"

    Public Shared Function SelectRundgangAbschnitte(rgId As Guid) As DataTable
        ' Uses the class-wide DataSource instead of a passed data source and names the table
        ' directly.
        Return DataSource.RunQuery("Select * FROM BGH.RG_ABSCHN WHERE RG_ID=@rgid", DataSource.GetNewParameter("@rgid", rgId))
    End Function

    ''' <summary>
    ''' Creates a section for the round with status RGAbschnStates.None and returns the Guid
    ''' generated here.
    ''' </summary>
    Public Shared Function InsertRundgangAbschnitt(ByVal rgId As Guid, ByVal anmerkung As String, ByVal durchgefuehrtAm As Date) As Guid
        Dim iupdate As New InsertUpateManager(DataSource, "BGH.RG_ABSCHN")
        Dim rgAbschId As Guid = Guid.NewGuid
        iupdate.AddDataParameter("RG_ID", rgId)
        iupdate.AddDataParameter("RG_ABSCHN_ID", rgAbschId)
        iupdate.AddDataParameter("DURCHGEFUEHRT_AM_DT", durchgefuehrtAm)
        iupdate.AddDataParameter("ANMERKUNGEN", anmerkung)
        iupdate.AddDataParameter("STATUSNUM", RGAbschnStates.None)
        iupdate.PerformInsert()

        Return rgAbschId
    End Function

    Public Shared Function UpdateRundgangAbschnitt(ByVal rgId As Guid, ByVal rgAbschnId As Integer, ByVal anmerkung As String, ByVal durchgeführtAm As Date) As Integer

    End Function

#End Region 'Abschnitt

#Region "Personen"
    ''' <summary>
    ''' Keeps at most one person row per round and person type. If none exists, it inserts one with
    ''' the type and round as data. Otherwise, it updates ident and PNR on the row matched by those
    ''' two keys.
    ''' </summary>
    Public Shared Sub InsertUpdatePerson(ds As TORTERIODataSource, Rg_ID As Guid, PersTyp As Int32, Ident As String, PNR As String)
        Try
            ' PersTyp is an Int32, so concatenating it yields a plain number in the SQL text.
            Dim sql As String = "select * from BGH.RG_PERSONEN where  RG_ID=@rgid and rg_personentyp_id=" & PersTyp
            Dim TBL As DataTable = ds.RunQuery(sql, ds.GetNewParameter("@rgid", Rg_ID))
            Dim uPdate As New TORTERIO.BLL.InsertUpateManager(ds, "BGH.RG_PERSONEN")
            uPdate.AddDataParameter("person_ident", Ident)
            uPdate.AddDataParameter("person_pnr", PNR)
            If TBL.Rows.Count = 0 Then
                'Insert

                uPdate.AddDataParameter("rg_personentyp_id", PersTyp)
                uPdate.AddDataParameter("rg_id", Rg_ID)
                uPdate.PerformInsert()
            Else
                'Update

                uPdate.AddWhereParameter("rg_personentyp_id", PersTyp)
                uPdate.AddWhereParameter("rg_id", Rg_ID)
                uPdate.PerformUpdate()

            End If

        Catch ex As Exception
            TORTERIO.LogHandler.ShowError(GetType(DBLayer), "Fehler beim Speichern " & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    Public Shared Function SelectRundgangPersonen(ds As TORTERIODataSource, rg_id As Guid) As DataTable
        ' Adds the person type's name as PERSONEN_TYP in front of all person columns; the inner
        ' join drops persons whose type id has no entry.
        Dim sql As String = "SELECT ptyp.RG_PERSONENTYP as PERSONEN_TYP,pers.* FROM @schema.@table0 as pers" & vbCrLf
        sql &= "INNER JOIN @schema.@table1 as ptyp on pers.RG_PERSONENTYP_ID=ptyp.RG_PERSONENTYP_ID" & vbCrLf
        sql &= "WHERE pers.RG_ID=@rgid"

        Dim tabl As DataTable = ds.RunQuery(PrepareSql(sql, Table_Personen, "RG_PERSONENTYP"), ds.GetNewParameter("@rgid", rg_id))

        Return tabl
    End Function

    Public Shared Function SelectRundgangPersonenByAbschnittID(ds As TORTERIODataSource, abid As Guid) As DataTable
        Dim sql As String = "SELECT ptyp.RG_PERSONENTYP as PERSONEN_TYP,pers.* FROM @schema.@table0 as pers" & vbCrLf
        sql &= "INNER JOIN @schema.@table1 as ptyp on pers.RG_PERSONENTYP_ID=ptyp.RG_PERSONENTYP_ID" & vbCrLf
        ' The section is joined by the parameter alone, and the persons are then matched to that
        ' section's round. For an unknown section id, absch.RG_ID is NULL and no rows come back.
        sql &= "LEFT JOIN @schema.@table2 as absch on @abid = absch.RG_ABSCHN_ID" & vbCrLf
        sql &= "WHERE pers.RG_ID=absch.RG_ID"

        Dim tabl As DataTable = ds.RunQuery(PrepareSql(sql, Table_Personen, "RG_PERSONENTYP", Table_RundgangAbschnitt), ds.GetNewParameter("@abid", abid))

        Return tabl
    End Function

    Public Shared Function SelectRundgangPersonenHistoryByType(ds As TORTERIODataSource, rgTypId As Integer, timeSpanMonths As Integer, perstTypId As Integer, userId As Integer) As DataTable
        Dim sql As String = ""
        ' Returns PNR and IDENT for every distinct personnel number recorded for the given person
        ' type on rounds of the given type that the user created within the time span. Rows are
        ' sorted by IDENT.
        sql &= "select fms.PNR,fms.IDENT from" & vbCrLf
        sql &= "(" & vbCrLf
        sql &= "select distinct pnr from bgh.RG_PERSONEN rgPers" & vbCrLf
        sql &= "inner join bgh.rg on rgPers.RG_ID = rg.RG_ID" & vbCrLf
        ' PERSON_PNR can hold several numbers separated by ';'. The split function turns them into
        ' one pnr row each before DISTINCT removes repeats.
        sql &= "cross apply dbo.spSplitString(rgPers.PERSON_PNR,';')" & vbCrLf
        sql &= "where rgPers.RG_PERSONENTYP_ID=@persTyp and isnull(PERSON_PNR,'') <> '' and rg.cruid=@userid" & vbCrLf
        ' DATEDIFF(month) counts month boundaries crossed, so a timespan of 0 keeps only rounds
        ' created in the current calendar month, and 1 also admits the previous month.
        sql &= "and datediff(month,rg.CRDAT,getdate()) <=@timespanMonth" & vbCrLf
        sql &= "and rg.RG_TYP_ID = @rgtyp" & vbCrLf
        sql &= ") as xx" & vbCrLf
        ' The inner join drops split numbers that have no matching T_FMS_Person row.
        sql &= "inner join T_FMS_Person fms on xx.PNR = fms.PNR" & vbCrLf
        sql &= "order by fms.IDENT" & vbCrLf
        Dim tabl As DataTable = ds.RunQuery(sql, ds.GetNewParameter("@rgtyp", rgTypId), ds.GetNewParameter("@timespanMonth", timeSpanMonths), ds.GetNewParameter("@persTyp", perstTypId), ds.GetNewParameter("@userid", userId))
        Return tabl
    End Function
#End Region 'Personen

#Region "RG_ELEMENTE_FILTER_DOX"

    Public Shared Function SelectRGElementFilterDOX(ds As TORTERIODataSource, rgId As Guid) As DataTable
        ' Lists the round's DOX filter entries with the element name and type name. The left joins
        ' keep entries whose HID is not in PIDX, with NULL name and type columns.
        Dim sql As String = "Select f.*, p.NAME, t.NAME As HIDTYPE_NAME, t.TYPE_UID" & vbCrLf
        sql &= "from bgh.RG_ELEMENTE_FILTER_DOX As F" & vbCrLf
        sql &= "left join torterio_dox.PIDX As p On f.HID = p.HID" & vbCrLf
        sql &= "left join torterio_dox.TYPES As t On p.TYPE_UID = t.TYPE_UID" & vbCrLf
        sql &= "where RG_ID=@rgid order by p.HID"

        Dim tabl As DataTable = ds.RunQuery(sql, ds.GetNewParameter("@rgid", rgId))
        Return tabl
    End Function

    ''' <summary>
    ''' Diese Funktion liefert zu jedem HID-Eintrag in der Tabelle RG_ELEMENTE_FILTER_DOX den Eintrag selbst und alle seine Kinder.
    ''' </summary>
    ''' <param name="rgId"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Ist UseTemplates gesetzt, werden dabei nur jene Kinder geliefert, bei welchen das in der Tabelle 
    ''' RG_TYP_TEMPLATE_ELEMENTS hinerlegt HID-Template folgende Eigenschaften erfüllt:
    ''' - IS_ACTIVE=true
    ''' - RG_BEWERTUNGSART_ID entspricht dem im Rundgang hinterlegten RG_BEWERTUNGSART_ID
    ''' </remarks>
    Public Shared Function SelectRGElementFilterDOXSubTree(ds As TORTERIODataSource, rgId As Guid, UseTemplates As Boolean) As DataTable
        Dim sql As String = "Select f.MAINTAIN_INCLUDE, p.HID, p.NAME, t.NAME As HIDTYPE_NAME, t.TYPE_UID" & vbCrLf
        sql &= "from BGH.RG as rg" & vbCrLf
        sql &= "inner join bgh.RG_ELEMENTE_FILTER_DOX As F on rg.RG_ID = f.rg_id" & vbCrLf
        sql &= "inner join BGH.RG_TYP as rgtyp on rg.RG_TYP_ID = rgtyp.RG_TYP_ID" & vbCrLf
        ' Matches the filter HID itself and every HID that starts with it plus '-'. Filter "A-1"
        ' matches "A-1" and "A-1-3" but not "A-10", because the dash is part of the prefix.
        sql &= "left join torterio_dox.PIDX As p On f.HID = p.HID Or f.HID + '-' = LEFT(p.HID,LEN(f.HID + '-'))" & vbCrLf
        sql &= "left join torterio_dox.TYPES as t on p.TYPE_UID = t.TYPE_UID" & vbCrLf
        sql &= "left join torterio_dox.pidx as ptempl on p.REF_TEMPLATE_UID = ptempl.UID" & vbCrLf
        sql &= "left join bgh.RG_TYP_TEMPLATE_ELEMENTS as rgtempl on ptempl.hid = rgtempl.hid and rgtyp.RG_BEWERTUNGSART_ID = rgtempl.RG_BEWERTUNGSART_ID" & vbCrLf
        ' p.HID is not NULL discards filter entries with no matching PIDX row, and only PIDX rows
        ' in STATE 10 are returned.
        sql &= "where rg.RG_ID=@rgid and p.HID is not NULL and p.STATE=10" & vbCrLf
        ' Without UseTemplates, the template join still runs, but its rows are not required to
        ' exist or to be active.
        If UseTemplates Then sql &= "and rgtempl.IS_ACTIVE = 1" & vbCrLf
        sql &= "order by p.HID"

        Dim tabl As DataTable = ds.RunQuery(sql, ds.GetNewParameter("@rgid", rgId))
        Return tabl
    End Function

    Public Shared Function SelectHIDsForB1300(ds As TORTERIODataSource, rgId As Guid) As Generic.HashSet(Of String)

        '
        ' Da es immer eine Website pro AppSpace zu erstellen gibt, reicht es gleich im Vorhinein die entsprechenden 
        ' Root-Knoten so einzugrenzen, dass kein Knoten entsteht, der keine Kinder (alleine aufgrund der Struktur) hat.
        ' Dadurch wird auch ein DOX-Baum-Rebuild vermieden.
        '
        ' Hypothese:
        ' Wenn nur AppSpaces berücksichtigt werden, in welchen Anlagen existieren, so muss der entsprechende 
        ' Anlagenroot-Knoten im DOX-Baum bereits existieren (ansonsten gibt es kein Kind, da alle AppSpaces 
        ' diesen Anlagenroot-Knoten als Kind haben). Wenn ein Anlagenroot-Knoten bereits vorhanden ist, so gibt es
        ' dann (mindestens) ein Kind in diesem Anlagenroot-Knoten. 
        '
        ' Achtung:
        ' Würden aber auch andere HIDs als Website übernommen werden, als die, welche eine Anlage sind, wäre dies
        ' aufgrund der dynamischen Struktur nicht mehr aufrecht zu erhalten.
        '
        Dim HIDs As New HashSet(Of String)
        ' Uses the same subtree match as SelectRGElementFilterDOXSubTree, written with LIKE. Here
        ' an active template is always required, and only HIDs whose MA_RANGES_IDS contains one of
        ' the two listed ids are kept.
        Dim sql As String = "Select distinct p.HID" & vbCrLf
        sql &= "from BGH.RG as rg" & vbCrLf
        sql &= "inner join bgh.RG_ELEMENTE_FILTER_DOX As F on rg.RG_ID = f.rg_id" & vbCrLf
        sql &= "inner join BGH.RG_TYP as rgtyp on rg.RG_TYP_ID = rgtyp.RG_TYP_ID" & vbCrLf
        sql &= "left join torterio_dox.PIDX As p On f.HID = p.HID Or p.HID like f.HID + '-%'" & vbCrLf
        sql &= "left join torterio_dox.pidx as ptempl on p.REF_TEMPLATE_UID = ptempl.UID" & vbCrLf
        sql &= "left join bgh.RG_TYP_TEMPLATE_ELEMENTS as rgtempl on ptempl.hid = rgtempl.hid and rgtyp.RG_BEWERTUNGSART_ID = rgtempl.RG_BEWERTUNGSART_ID" & vbCrLf
        sql &= "left join torterio_dox.MT_LIST_ROOT_DETAIL as det on p.HID = det.PIDX_HID" & vbCrLf
        sql &= "where rg.RG_ID=@rgid and p.HID is not NULL" & vbCrLf
        sql &= "and rgtempl.IS_ACTIVE = 1 and (MA_RANGES_IDS like '%8DD2B999-BB1B-4D99-ABF8-8530BA173696%' OR MA_RANGES_IDS like '%73f1bc7d-32d9-47cd-9c6e-ebdb090aea6c%')" & vbCrLf
        sql &= "order by p.HID"

        Dim tabl As DataTable = ds.RunQuery(sql, ds.GetNewParameter("@rgid", rgId))
        ' Adds each returned HID and then walks GetHIDParent until it returns an empty string, so
        ' the set contains every ancestor of every selected HID. The order of the query rows does
        ' not matter for the resulting set.
        For Each row As DataRow In tabl.Rows
            Dim HID As String = row.Item("HID").ToString
            If Not HIDs.Contains(HID) Then
                Call HIDs.Add(HID)
                Dim Parent = HID.GetHIDParent
                While Parent <> String.Empty
                    ' Each HID already in the set had its own ancestor chain added when it was
                    ' inserted, so stopping here loses nothing and avoids walking the shared part
                    ' of the chain again.
                    If HIDs.Contains(Parent) Then
                        '
                        ' Wenn der Eindtrag bereits drinnen ist, so kann 
                        ' auch keiner seiner Vorgänger noch nicht drinnen sein.
                        '
                        Exit While
                    Else
                        Call HIDs.Add(Parent)
                        Parent = Parent.GetHIDParent
                    End If
                End While

            End If
        Next

        Return HIDs
    End Function
    ''' <summary>
    ''' Creates a filter entry with the fixed Operator "Or", SORT "000" and subtree scope, and
    ''' returns its Guid generated here. maintainInclude defaults to True.
    ''' </summary>
    Public Shared Function InsertRGElementFilterDOX(ds As TORTERIODataSource, rgId As Guid, elementKey As String, elementType As Guid, Optional maintainInclude As Boolean = True) As Guid
        Dim id As Guid = Guid.NewGuid

        Dim iupdate As New TORTERIO.BLL.InsertUpateManager(ds, "BGH.RG_ELEMENTE_FILTER_DOX")
        iupdate.AddDataParameter("ID", id)
        iupdate.AddDataParameter("RG_ID", rgId)
        iupdate.AddDataParameter("Operator", "Or")
        iupdate.AddDataParameter("SORT", "000")
        iupdate.AddDataParameter("HID", elementKey)
        iupdate.AddDataParameter("TYPE_UID", elementType)
        iupdate.AddDataParameter("MAINTAIN_INCLUDE", maintainInclude)
        iupdate.AddDataParameter("HIDSCOPE", SecTreeAssignment.TreeScope.Subtree)


        iupdate.PerformInsert()
        Return id
    End Function

    Public Shared Sub DeleteRGElementFilterDOX(ds As TORTERIODataSource, hid As String, rgId As Guid)
        ' Removes every filter entry of the round with this HID; entries with the same HID on
        ' other rounds are left untouched.
        ds.ExcecuteNonQuery("DELETE FROM BGH.RG_ELEMENTE_FILTER_DOX WHERE HID=@hid And RG_ID=@rgid",
                            ds.GetNewParameter("@hid", hid),
                            ds.GetNewParameter("@rgid", rgId)
                            )
    End Sub

    ''' <summary>
    ''' Removes all filter entries of the round regardless of HID.
    ''' </summary>
    Public Shared Sub DeleteRGElementFilterDOXFromRG(ds As TORTERIODataSource, rgId As Guid)
        ds.ExcecuteNonQuery("DELETE FROM BGH.RG_ELEMENTE_FILTER_DOX WHERE RG_ID=@rgid",
                            ds.GetNewParameter("@rgid", rgId)
                            )
    End Sub
#End Region 'RG_ELEMENTE_FILTER_DOX
End Class
