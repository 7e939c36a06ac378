' Stores and reads the history of inspection elements and their attached records in SQL tables:
' element rows, name/value data rows, ratings and test results, all keyed by a client-generated
' RG_EL_HIST_ID Guid. Elements and data rows are written either one by one through
' InsertUpateManager or buffered in shared DataTables and flushed with SqlBulkCopy. The buffers
' are shared by every caller of the class: the AddToBulk methods fill them and the matching
' Insert…Bulk methods write them out and reset them. Guid.Empty is used as "no value" for parent,
' template and link ids.
Imports TORTERIO.XMLStructure.DataStructures
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL
Imports System.Data.Common
Partial Public Class DBLayer

    ''' <summary>
    ''' Inserts one element row and returns its new RG_EL_HIST_ID, which callers use as the key for
    ''' data, rating and test rows. When parentId is Guid.Empty, no RG_EL_HIST_PID value is passed
    ''' at all. New rows always start with BEWERTET False and CRDAT set to the local time of the
    ''' call.
    ''' </summary>
    Public Shared Function InsertElementHist(ds As TORTERIODataSource, rgId As Guid, parentId As Guid, elTyp As String, elId As String, elTypId As RGElementType, cruid As Integer, contentFrame As String, eltempluid As Guid) As Guid
        Dim histId As Guid = Guid.NewGuid
        Dim iu As New InsertUpateManager(ds, PrepareSql("@schema.@table", Table_ELEMENTE_HISTORIE))
        iu.AddDataParameter("RG_ID", rgId)
        If parentId <> Guid.Empty Then
            iu.AddDataParameter("RG_EL_HIST_PID", parentId)
        End If
        iu.AddDataParameter("RG_EL_HIST_ID", histId)
        iu.AddDataParameter("EL_TYP", elTyp)
        iu.AddDataParameter("EL_ID", elId)
        iu.AddDataParameter("EL_TYP_ID", elTypId)
        iu.AddDataParameter("CRUID", cruid)
        iu.AddDataParameter("CRDAT", Now)
        iu.AddDataParameter("CONTENT_FRAME", contentFrame)
        iu.AddDataParameter("EL_TEMPL_UID", eltempluid)
        iu.AddDataParameter("BEWERTET", False)
        iu.PerformInsert()
        Return histId
    End Function


    ''' <summary>
    ''' Same as the other overload, but it also writes RG_EL_LINK_ID. The linkuid is passed as
    ''' given, including Guid.Empty, whereas ElementHistAddToBulk turns an empty link id into NULL.
    ''' </summary>
    Public Shared Function InsertElementHist(ds As TORTERIODataSource, rgId As Guid, parentId As Guid, elTyp As String, elId As String, elTypId As RGElementType, cruid As Integer, contentFrame As String, eltempluid As Guid, linkuid As Guid) As Guid
        Dim histId As Guid = Guid.NewGuid
        Dim iu As New InsertUpateManager(ds, PrepareSql("@schema.@table", Table_ELEMENTE_HISTORIE))
        iu.AddDataParameter("RG_ID", rgId)
        If parentId <> Guid.Empty Then
            iu.AddDataParameter("RG_EL_HIST_PID", parentId)
        End If
        iu.AddDataParameter("RG_EL_HIST_ID", histId)
        iu.AddDataParameter("EL_TYP", elTyp)
        iu.AddDataParameter("EL_ID", elId)
        iu.AddDataParameter("EL_TYP_ID", elTypId)
        iu.AddDataParameter("CRUID", cruid)
        iu.AddDataParameter("CRDAT", Now)
        iu.AddDataParameter("CONTENT_FRAME", contentFrame)
        iu.AddDataParameter("EL_TEMPL_UID", eltempluid)
        iu.AddDataParameter("BEWERTET", False)
        iu.AddDataParameter("RG_EL_LINK_ID", linkuid)
        iu.PerformInsert()
        Return histId
    End Function
    ''' <summary>
    ''' Inserts one name/value data row for an element. The display name and the value are stored as
    ''' given.
    ''' </summary>
    Public Shared Sub InsertElementHistData(ds As TORTERIODataSource, elHistId As Guid, name As String, displName As String, data As String, rgid As Guid)
        ' Reads no rows and only fetches the column schema, so RG_ID is written only on tables
        ' that have that column. This costs an extra round trip on every call.
        Dim ColumnSource As DataTable = ds.RunQuery(PrepareSql("SELECT top(0) * from @schema.@table", Table_ELEMENTE_DATEN))
        Dim iu As New InsertUpateManager(ds, PrepareSql("@schema.@table", Table_ELEMENTE_DATEN))
        iu.AddDataParameter("RG_EL_HIST_ID", elHistId)
        iu.AddDataParameter("EL_DATEN_NAME", name)
        iu.AddDataParameter("EL_DATEN_ANZ_NAME", displName)
        iu.AddDataParameter("EL_DATEN_WERT", data)
        If ColumnSource.Columns.Contains("RG_ID") Then
            ' An empty rgid is stored as NULL instead of the zero Guid.
            iu.AddDataParameter("RG_ID", If(rgid = Guid.Empty, DBNull.Value, rgid))
        End If
        iu.PerformInsert()
    End Sub

    ''' <summary>
    ''' Copies every data row of the element templId onto elHistId with a single INSERT…SELECT.
    ''' Source and target are both the data table. Only name, display name and value are copied, so
    ''' RG_ID is not carried over.
    ''' </summary>
    Public Shared Sub InsertElementHistDataFromTemplate(ds As TORTERIODataSource, elHistId As Guid, templId As Guid)
        Dim sql As String = "INSERT INTO @schema.@table ([RG_EL_HIST_ID],[EL_DATEN_NAME],[EL_DATEN_ANZ_NAME],[EL_DATEN_WERT])" & vbNewLine
        sql &= "SELECT '" & elHistId.ToString & "',[EL_DATEN_NAME],[EL_DATEN_ANZ_NAME],[EL_DATEN_WERT] FROM @schema.@table WHERE RG_EL_HIST_ID = '" & templId.ToString & "'"
        ds.ExcecuteNonQuery(PrepareSql(sql, Table_ELEMENTE_DATEN))
    End Sub

    ''' <summary>
    ''' Appends one data row to the shared data buffer and creates the buffer on first use. Nothing
    ''' reaches the database until InsertElementHistDataBulk runs. Unlike InsertElementHistData,
    ''' rg_id is stored as given, with no mapping of Guid.Empty to NULL.
    ''' </summary>
    Public Shared Sub ElementHistDataAddToBulk(elHistId As Guid, name As String, displName As String, data As String, rg_id As Guid)
        If m_ElementHistDataBulkTable Is Nothing Then
            m_ElementHistDataBulkTable = New DataTable
            m_ElementHistDataBulkTable.Columns.Add("RG_EL_HIST_ID", GetType(Guid))
            m_ElementHistDataBulkTable.Columns.Add("EL_DATEN_NAME", GetType(String))
            m_ElementHistDataBulkTable.Columns.Add("EL_DATEN_ANZ_NAME", GetType(String))
            m_ElementHistDataBulkTable.Columns.Add("EL_DATEN_WERT", GetType(String))
            m_ElementHistDataBulkTable.Columns.Add("RG_ID", GetType(Guid))

        End If

        ' The values are passed by position and must match the column order added above.
        m_ElementHistDataBulkTable.Rows.Add(elHistId, name, displName, data, rg_id)
    End Sub

    ''' <summary>
    ''' Writes the buffered data rows and then drops the buffer, so the next
    ''' ElementHistDataAddToBulk starts a fresh table. When nothing was buffered, it does nothing.
    ''' </summary>
    Public Shared Sub InsertElementHistDataBulk(ds As TORTERIODataSource)
        If m_ElementHistDataBulkTable IsNot Nothing Then
            ' The buffer is cleared only after the copy succeeded. BulkInsert logs and rethrows a
            ' failure, so the buffered data rows are kept in that case.
            BulkInsert(ds, "BGH.RG_ELEMENTE_HISTORIE_DATEN", m_ElementHistDataBulkTable)
            m_ElementHistDataBulkTable.Dispose()
            m_ElementHistDataBulkTable = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Buffers one element row in memory and returns its Guid at once. Callers can therefore attach
    ''' data rows through ElementHistDataAddToBulk before either buffer is written. Omitted optional
    ''' Guids arrive as Guid.Empty and, like an empty parentId, become DBNull.
    ''' </summary>
    Public Shared Function ElementHistAddToBulk(rgId As Guid, parentId As Guid, elTyp As String, elId As String, elTypId As RGElementType, cruid As Integer, contentFrame As String, Optional eltempluid As Guid = Nothing, Optional linkuid As Guid = Nothing) As Guid
        If m_ElementHistBulkTable Is Nothing Then
            m_ElementHistBulkTable = New DataTable
            m_ElementHistBulkTable.Columns.Add("RG_EL_HIST_ID", GetType(Guid))
            m_ElementHistBulkTable.Columns.Add("RG_EL_HIST_PID", GetType(Guid))
            m_ElementHistBulkTable.Columns.Add("RG_ID", GetType(Guid))
            m_ElementHistBulkTable.Columns.Add("EL_TYP", GetType(String))
            m_ElementHistBulkTable.Columns.Add("EL_ID", GetType(String))
            m_ElementHistBulkTable.Columns.Add("EL_TYP_ID", GetType(Integer))
            m_ElementHistBulkTable.Columns.Add("CONTENT_FRAME", GetType(String))
            m_ElementHistBulkTable.Columns.Add("IS_DELETED", GetType(Boolean))
            m_ElementHistBulkTable.Columns.Add("CRUID", GetType(Integer))
            m_ElementHistBulkTable.Columns.Add("CRDAT", GetType(Date))
            m_ElementHistBulkTable.Columns.Add("EL_TEMPL_UID", GetType(Guid))
            m_ElementHistBulkTable.Columns.Add("BEWERTET", GetType(Boolean))
            m_ElementHistBulkTable.Columns.Add("RG_EL_LINK_ID", GetType(Guid))
        End If

        Dim histId As Guid = Guid.NewGuid
        ' The values follow the column order above. IS_DELETED and BEWERTET start as False and
        ' CRDAT is the local time when the row is buffered, not when it is flushed. The
        ' RGElementType value goes into the Integer column EL_TYP_ID.
        m_ElementHistBulkTable.Rows.Add(histId, If(parentId <> Guid.Empty, parentId, DBNull.Value), rgId, elTyp, elId, elTypId, contentFrame, False, cruid, Now, If(eltempluid <> Guid.Empty, eltempluid, DBNull.Value), False, If(linkuid <> Guid.Empty, linkuid, DBNull.Value))
        Return histId
    End Function

    Public Shared Sub InsertElementHistBulk(ds As TORTERIODataSource)
        If m_ElementHistBulkTable IsNot Nothing Then
            ' The buffer is cleared only after the copy succeeded. BulkInsert logs and rethrows a
            ' failure, so the buffered history rows are kept in that case.
            BulkInsert(ds, "BGH.RG_ELEMENTE_HISTORIE", m_ElementHistBulkTable)
            m_ElementHistBulkTable.Dispose()
            m_ElementHistBulkTable = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Flushes the shared m_MTTable buffer. Rows whose RG_EL_HIST_ID is NULL are dropped first, so
    ''' only linked rows are copied. If the copy throws, those rows are already gone but the rest of
    ''' the buffer is kept.
    ''' </summary>
    Public Shared Sub InsertElementHistMTBulk(ds As TORTERIODataSource)
        If m_MTTable IsNot Nothing Then
            ' Select returns a snapshot array, so deleting while iterating it does not disturb the
            ' loop.
            Dim rows As DataRow() = m_MTTable.Select("RG_EL_HIST_ID IS NULL")
            For Each row As DataRow In rows
                row.Delete()
            Next
            ' Committing the deletions removes the marked rows from the table for good before the
            ' copy.
            m_MTTable.AcceptChanges()
            BulkInsert(ds, "BGH.RG_ELEMENTE_MT_INSLIST", m_MTTable)
            m_MTTable.Dispose()
            m_MTTable = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Any exception is logged and then thrown again to the caller, so the caller keeps its
    ''' buffered rows.
    ''' </summary>
    Private Shared Function BulkInsert(ds As TORTERIODataSource, TableName As String, Table As DataTable) As Boolean
        ' The result is True whenever the function returns normally, because every failure leaves
        ' through the rethrow.
        Dim success As Boolean = False
        Try
            ' Commits pending row states so that rows marked Deleted are removed and the remaining
            ' rows are copied as plain rows.
            Table.AcceptChanges()
            ' Uses the data source's open connection, which must be a SqlConnection or the
            ' DirectCast throws. TableLock locks the target table for the whole copy. No external
            ' transaction is given.
            Dim bulkcopy = New System.Data.SqlClient.SqlBulkCopy(DirectCast(ds.Connection, System.Data.SqlClient.SqlConnection), System.Data.SqlClient.SqlBulkCopyOptions.TableLock, Nothing)
            bulkcopy.DestinationTableName = TableName
            ' Mapping every column by name means the buffer's column order does not have to match
            ' the column order of the target table. Every buffer column must, however, exist in
            ' the target table.
            For Each column As DataColumn In Table.Columns
                bulkcopy.ColumnMappings.Add(column.ColumnName, column.ColumnName)
            Next
            bulkcopy.WriteToServer(Table)
            success = True
        Catch ex As Exception
            TORTERIO.LogHandler.LogError(GetType(DBLayer), "Fehler beim Bulkinsert!" & vbNewLine & ex.ToString, ex)
            Throw
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Returns all element rows of one RG_ID, including rows flagged IS_DELETED.
    ''' </summary>
    Public Shared Function SelectElementHistorie(ds As TORTERIODataSource, rgId As Guid) As DataTable
        Dim sql As String = "SELECT * FROM @schema.@table WHERE RG_ID=@rgId"
        Return ds.RunQuery(PrepareSql(sql, Table_ELEMENTE_HISTORIE), _
                           {ds.GetNewParameter("@rgid", rgId)})
    End Function

    Public Shared Function SelectElementHistorieSorted(ds As TORTERIODataSource, rgId As Guid) As DataTable
        'Case eingebaut, bei leerer sort ist null, das bereitet jedoch in Excel Probleme
        Dim sql As String = "SELECT elem.*,case when sort.EL_DATEN_WERT is NULL then 'zzz' else sort.EL_DATEN_WERT end " & "SORT " & "FROM @schema.@table0 as elem" & vbNewLine
        ' The left join keeps elements that have no SORT data row. The name test sits in the join
        ' condition so that such elements are not filtered out.
        sql &= "left join @schema.@table1 as sort on elem.RG_EL_HIST_ID = SORT.RG_EL_HIST_ID AND SORT.EL_DATEN_NAME = 'SORT'" & vbNewLine
        sql &= "WHERE elem.RG_ID=@rgId" & vbNewLine
        Return ds.RunQuery(PrepareSql(sql, {Table_ELEMENTE_HISTORIE, Table_ELEMENTE_DATEN}), _
                           {ds.GetNewParameter("@rgid", rgId)})
    End Function


    ''' <summary>
    ''' Narrows the lookup to one EL_ID within the RG_ID, which can return several rows if that
    ''' EL_ID was inserted more than once.
    ''' </summary>
    Public Shared Function SelectElementHistorie(ds As TORTERIODataSource, rgId As Guid, el_id As String) As DataTable
        Dim sql As String = "SELECT * FROM @schema.@table WHERE RG_ID=@rgid AND EL_ID=@elid"
        Return ds.RunQuery(PrepareSql(sql, Table_ELEMENTE_HISTORIE), _
                           {ds.GetNewParameter("@rgid", rgId), ds.GetNewParameter("@elid", el_id)})
    End Function

    Public Shared Function SelectElementDatenHistorieByElementId(ds As TORTERIODataSource, rgHistId As Guid) As DataTable
        Dim sql As String = "SELECT * FROM @schema.@table WHERE RG_EL_HIST_ID=@rgHistId"
        Return ds.RunQuery(PrepareSql(sql, Table_ELEMENTE_DATEN), _
                           {ds.GetNewParameter("@rgHistId", rgHistId)})
    End Function

    Public Shared Function SelectElementDatenHistorie(ds As TORTERIODataSource, rgId As Guid) As DataTable
        ' RG_EL_HIST_ID is taken from the element side, so an element with no data rows still
        ' yields one row with that id and empty data columns.
        Dim sql As String = "select elems.RG_EL_HIST_ID, daten.* from @schema.@table1 as elems" & vbNewLine
        sql &= "left join @schema.@table0 as daten on elems.RG_EL_HIST_ID = daten.RG_EL_HIST_ID" & vbNewLine
        sql &= "where elems.RG_ID = @rgid" & vbNewLine

        Return ds.RunQuery(PrepareSql(sql, {Table_ELEMENTE_DATEN, Table_ELEMENTE_HISTORIE}), _
                           {ds.GetNewParameter("@rgid", rgId)})
    End Function

    ''' <summary>
    ''' Returns True when at least one row matches RG_ID, type and EL_ID, for example a count of 2
    ''' gives True. A Nothing result or a count of 0 gives False.
    ''' </summary>
    Public Shared Function ExistsElementHistorie(ds As TORTERIODataSource, rgId As Guid, elTypId As RGElementType, elid As String) As Boolean
        Dim sql As String = "select ISNULL(count(rg_el_hist_id),0) as anz from @schema.@table where RG_ID = @rgid and EL_TYP_ID = @eltyp and EL_ID = @elid"
        Dim res As Object = ds.GetValue(PrepareSql(sql, Table_ELEMENTE_HISTORIE), _
                     {ds.GetNewParameter("@rgid", rgId), ds.GetNewParameter("@eltyp", elTypId), ds.GetNewParameter("@elid", elid)})
        ' res is an Object, so the comparison with 0 is late-bound.
        If res Is Nothing OrElse res = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Counts every element row of the RG_ID, soft-deleted ones included, so a set where all
    ''' elements are flagged IS_DELETED still returns True. The table name is written out here
    ''' rather than built through PrepareSql.
    ''' </summary>
    Public Shared Function HasRGElementesApplied(ds As TORTERIODataSource, rgId As Guid) As Boolean
        Return ds.GetValue("SELECT isnull(Count(*),0) from BGH.RG_ELEMENTE_HISTORIE WHERE RG_ID=@rgid", {ds.GetNewParameter("@rgid", rgId)}) > 0
    End Function

    ''' <summary>
    ''' Hard-deletes all elements of one RG_ID and their data rows.
    ''' </summary>
    Public Shared Sub DeleteRGElemente(ds As TORTERIODataSource, rgId As Guid)
        ' The data rows must go first: their subquery finds the element ids through the history
        ' rows, which the second statement then removes.
        ds.ExcecuteNonQuery(PrepareSql("DELETE FROM @schema.@table WHERE RG_EL_HIST_ID in (SELECT RG_EL_HIST_ID FROM BGH.RG_ELEMENTE_HISTORIE WHERE RG_ID=@rgid)", Table_ELEMENTE_DATEN), _
                            {ds.GetNewParameter("@rgid", rgId)})
        ds.ExcecuteNonQuery(PrepareSql("DELETE FROM @schema.@table WHERE RG_ID=@rgid", Table_ELEMENTE_HISTORIE), _
                            {ds.GetNewParameter("@rgid", rgId)})
    End Sub

    ''' <summary>
    ''' Returning Nothing from a Guid function yields Guid.Empty, so a missing element comes back as
    ''' Guid.Empty and not as Nothing.
    ''' </summary>
    Public Shared Function SelectRG_IDFromElement(ds As TORTERIODataSource, RG_EL_HIST_ID As Guid) As Guid
        Dim rgid As Object = ds.GetValue(PrepareSql("SELECT RG_ID FROM @schema.@table WHERE RG_EL_HIST_ID = @histid", Table_ELEMENTE_HISTORIE), {ds.GetNewParameter("@histid", RG_EL_HIST_ID)})
        If rgid Is Nothing Then Return Nothing
        Return DirectCast(rgid, Guid)
    End Function

    ''' <summary>
    ''' Filters by element type and RG_ID and does not exclude soft-deleted rows.
    ''' </summary>
    Public Shared Function SelectElemente(ds As TORTERIODataSource, RG_ID As Guid, Type As RGElementType) As DataTable
        Return ds.RunQuery(PrepareSql("SELECT * FROM @schema.@table WHERE EL_TYP_ID = @eltyp AND RG_ID = @rgid", Table_ELEMENTE_HISTORIE), _
                           {ds.GetNewParameter("@eltyp", Type), ds.GetNewParameter("@rgid", RG_ID)})
    End Function

    ''' <summary>
    ''' Reads one value by element id and exact name and converts it with CType to T.
    ''' UpdateElementDaten calls it with String and treats a Nothing result as a missing row.
    ''' </summary>
    Public Shared Function SelectElementDaten(Of T)(ds As TORTERIODataSource, RG_EL_HIST_ID As Guid, EL_DATEN_NAME As String) As T
        Dim sql As String = "SELECT EL_DATEN_WERT FROM @schema.@table WHERE RG_EL_HIST_ID = @elid AND EL_DATEN_NAME = @name"
        Return CType(ds.GetValue(PrepareSql(sql, Table_ELEMENTE_DATEN), _
                           {ds.GetNewParameter("@elid", RG_EL_HIST_ID), ds.GetNewParameter("@name", EL_DATEN_NAME)}), T)
    End Function

    ''' <summary>
    ''' Returns the value of one data name for every element in the table, with no RG_ID
    ''' restriction.
    ''' </summary>
    Public Shared Function SelectElementDaten(ds As TORTERIODataSource, EL_DATEN_NAME As String) As DataTable
        Dim sql As String = "SELECT RG_EL_HIST_ID, EL_DATEN_WERT FROM @schema.@table WHERE EL_DATEN_NAME = @name"
        Return ds.RunQuery(PrepareSql(sql, Table_ELEMENTE_DATEN), _
                           {ds.GetNewParameter("@name", EL_DATEN_NAME)})
    End Function

    ''' <summary>
    ''' Matches names by prefix. For example, "FOTO" matches "FOTO", "FOTO_1" and "FOTOS". Any LIKE
    ''' wildcards inside the name act as patterns.
    ''' </summary>
    Public Shared Function SelectElementDatenMulti(ds As TORTERIODataSource, RG_EL_HIST_ID As Guid, EL_DATEN_NAME As String) As DataTable
        Dim sql As String = "SELECT * FROM @schema.@table WHERE RG_EL_HIST_ID = @elid and EL_DATEN_NAME like @name + '%'"
        Return ds.RunQuery(PrepareSql(sql, Table_ELEMENTE_DATEN), _
                           {ds.GetNewParameter("@elid", RG_EL_HIST_ID), ds.GetNewParameter("@name", EL_DATEN_NAME)})
    End Function

    ''' <summary>
    ''' Deletes by the same prefix rule as SelectElementDatenMulti. The statement goes through
    ''' RunQuery and the table it returns is passed back unchanged.
    ''' </summary>
    Public Shared Function DeleteElementDatenMulti(ds As TORTERIODataSource, RG_EL_HIST_ID As Guid, EL_DATEN_NAME As String) As DataTable
        Dim sql As String = "delete FROM @schema.@table WHERE RG_EL_HIST_ID = @elid and EL_DATEN_NAME like @name + '%'"
        Return ds.RunQuery(PrepareSql(sql, Table_ELEMENTE_DATEN), _
                           {ds.GetNewParameter("@elid", RG_EL_HIST_ID), ds.GetNewParameter("@name", EL_DATEN_NAME)})
    End Function

    ''' <summary>
    ''' A missing row comes back as Guid.Empty, which matches how the insert methods treat an empty
    ''' parent id as "no parent".
    ''' </summary>
    Public Shared Function SelectRG_EL_HIST_PID(ds As TORTERIODataSource, RG_EL_HIST_ID As Guid) As Guid
        Dim parentId As Object = ds.GetValue(PrepareSql("SELECT RG_EL_HIST_PID FROM @schema.@table WHERE RG_EL_HIST_ID = @histid", Table_ELEMENTE_HISTORIE), {ds.GetNewParameter("@histid", RG_EL_HIST_ID)})
        If parentId Is Nothing Then Return Nothing
        Return DirectCast(parentId, Guid)
    End Function

    ''' <summary>
    ''' Soft delete: the row stays and is only flagged. The select methods here still return it, and
    ''' RestoreRGElement clears the flag again.
    ''' </summary>
    Public Shared Sub DeleteRGElement(ds As TORTERIODataSource, rgHistId As Guid)
        ds.ExcecuteNonQuery(PrepareSql("UPDATE @schema.@table SET IS_DELETED = 1 WHERE RG_EL_HIST_ID='" & rgHistId.ToString & "'", Table_ELEMENTE_HISTORIE))
    End Sub

    Public Shared Sub RestoreRGElement(ds As TORTERIODataSource, rgHistId As Guid)
        ds.ExcecuteNonQuery(PrepareSql("UPDATE @schema.@table SET IS_DELETED = 0 WHERE RG_EL_HIST_ID='" & rgHistId.ToString & "'", Table_ELEMENTE_HISTORIE))
    End Sub

    ''' <summary>
    ''' Upserts one data value by name. If no value exists yet, it inserts a new row, using the name
    ''' also as the display name and looking up the element's RG_ID. Otherwise it updates
    ''' EL_DATEN_WERT in place.
    ''' </summary>
    Public Shared Sub UpdateElementDaten(ds As TORTERIODataSource, RG_EL_HIST_ID As Guid, EL_DATEN_NAME As String, EL_DATEN_WERT As String)
        Dim wert As String = SelectElementDaten(Of String)(ds, RG_EL_HIST_ID, EL_DATEN_NAME)
        Dim iu As InsertUpateManager
        ' wert is a String, so the IsDBNull test does not decide anything here. The Nothing check
        ' is what selects the insert path.
        If IsDBNull(wert) OrElse wert Is Nothing Then
            Dim rgid As Guid = SelectRG_IDFromElement(ds, RG_EL_HIST_ID)
            InsertElementHistData(ds, RG_EL_HIST_ID, EL_DATEN_NAME, EL_DATEN_NAME, EL_DATEN_WERT, rgid)
        Else
            iu = New InsertUpateManager(ds, PrepareSql("@schema.@table", Table_ELEMENTE_DATEN))
            iu.AddDataParameter("EL_DATEN_WERT", EL_DATEN_WERT)
            iu.AddWhereParameter("RG_EL_HIST_ID", RG_EL_HIST_ID)
            iu.AddWhereParameter("EL_DATEN_NAME", EL_DATEN_NAME)
            iu.PerformUpdate()
        End If

    End Sub

    ''' <summary>
    ''' Removes only the row whose name matches exactly, unlike the prefix match of
    ''' DeleteElementDatenMulti.
    ''' </summary>
    Public Shared Sub DeleteElementDaten(ds As TORTERIODataSource, RG_EL_HIST_ID As Guid, EL_DATEN_NAME As String)
        Dim sql As Object = PrepareSql("DELETE FROM @schema.@table WHERE RG_EL_HIST_ID=@elid AND EL_DATEN_NAME=@name", Table_ELEMENTE_DATEN)
        ds.ExcecuteNonQuery(sql, _
                            {ds.GetNewParameter("@elid", RG_EL_HIST_ID), ds.GetNewParameter("@name", EL_DATEN_NAME)})
    End Sub

    ''' <summary>
    ''' Sets the rated flag. It starts as False on insert, and no method here sets it back to 0.
    ''' </summary>
    Public Shared Sub SetElementBewertet(ds As TORTERIODataSource, RG_EL_HIST_ID As Guid)
        Dim sql As Object = PrepareSql("UPDATE @schema.@table SET BEWERTET = 1 WHERE RG_EL_HIST_ID=@elid", Table_ELEMENTE_HISTORIE)
        ds.ExcecuteNonQuery(sql, _
                            {ds.GetNewParameter("@elid", RG_EL_HIST_ID)})
    End Sub

    ''' <summary>
    ''' Stores one rating per element and rating scale entry. UpdateElementBewertung and
    ''' DeleteElementBewertung find the row again by that pair. EL_TEMPL_GUID is set only here,
    ''' because the update does not touch it.
    ''' </summary>
    Public Shared Sub InsertElementBewertung(ds As TORTERIODataSource, elemtHistId As Guid, evalScaleId As Integer, bemerkung As String, kosten As Single, _
                                             anzahl As String, ort As String, mangel As String, ort_text As String, ort_bem As String, EL_TEMPL_GUID As Guid)
        Dim iu As New InsertUpateManager(ds, PrepareSql("@schema.@table", Table_ELEMENTE_BEWERTUNG))
        iu.AddDataParameter("RG_EL_HIST_ID", elemtHistId)
        iu.AddDataParameter("RG_BEWERTUNGSART_SKALA_ID", evalScaleId)
        ' A kosten value of -1 means no cost and is stored as NULL. UpdateElementBewertung does
        ' the same.
        iu.AddDataParameter("KOSTEN", If(kosten = -1, DBNull.Value, kosten))
        iu.AddDataParameter("BEMERKUNG", bemerkung)
        iu.AddDataParameter("ANZAHL", anzahl)
        iu.AddDataParameter("ORT", ort)
        iu.AddDataParameter("MANGEL", mangel)
        iu.AddDataParameter("ORT_TEXT", ort_text)
        iu.AddDataParameter("ORT_BEMERKUNG", ort_bem)
        iu.AddDataParameter("EL_TEMPL_GUID", EL_TEMPL_GUID)
        iu.PerformInsert()
    End Sub

    ''' <summary>
    ''' Overwrites the text, cost and location fields of the rating found by element id and scale
    ''' id. The scale id itself and EL_TEMPL_GUID stay unchanged.
    ''' </summary>
    Public Shared Sub UpdateElementBewertung(ds As TORTERIODataSource, elemtHistId As Guid, evalScaleId As Integer, bemerkung As String, kosten As Single, _
                                             anzahl As String, ort As String, mangel As String, ort_text As String, ort_bem As String)
        Dim iu As New InsertUpateManager(ds, PrepareSql("@schema.@table", Table_ELEMENTE_BEWERTUNG))
        iu.AddDataParameter("KOSTEN", If(kosten = -1, DBNull.Value, kosten))
        iu.AddDataParameter("BEMERKUNG", bemerkung)
        iu.AddDataParameter("ANZAHL", anzahl)
        iu.AddDataParameter("ORT", ort)
        iu.AddDataParameter("MANGEL", mangel)
        iu.AddDataParameter("ORT_TEXT", ort_text)
        iu.AddDataParameter("ORT_BEMERKUNG", ort_bem)
        iu.AddWhereParameter("RG_EL_HIST_ID", elemtHistId)
        iu.AddWhereParameter("RG_BEWERTUNGSART_SKALA_ID", evalScaleId)
        iu.PerformUpdate()
    End Sub

    ''' <summary>
    ''' Removes the rating for one scale entry, leaving the element's other ratings in place.
    ''' </summary>
    Public Shared Sub DeleteElementBewertung(ds As TORTERIODataSource, elemtHistId As Guid, evalScaleId As Integer)
        Dim sql As String = PrepareSql("DELETE FROM @schema.@table WHERE RG_EL_HIST_ID=@histid and RG_BEWERTUNGSART_SKALA_ID=@scaleid", Table_ELEMENTE_BEWERTUNG)
        ds.ExcecuteNonQuery(sql,
                            {ds.GetNewParameter("@histid", elemtHistId), _
                             ds.GetNewParameter("@scaleid", evalScaleId)})
    End Sub

    ''' <summary>
    ''' Removes every rating of the element, whatever the scale entry.
    ''' </summary>
    Public Shared Sub DeleteElementBewertung(ds As TORTERIODataSource, elementHistId As Guid)
        Dim sql As String = PrepareSql("DELETE FROM @schema.@table WHERE RG_EL_HIST_ID=@histid", Table_ELEMENTE_BEWERTUNG)
        ds.ExcecuteNonQuery(sql,
                            {ds.GetNewParameter("@histid", elementHistId)})
    End Sub

    ''' <summary>
    ''' Stores one test result per element and template test id, and the update and delete below use
    ''' that pair as the key. Unlike the rating methods, kosten is written as given, so -1 is stored
    ''' as -1.
    ''' </summary>
    Public Shared Sub InsertElementHTpruefung(ds As TORTERIODataSource, elemtHistId As Guid, rgTemplPruefUId As Guid, bemerkung As String, ort As String, _
                                              ort_text As String, ort_bemerkung As String, geprueft As Boolean, kosten As Single, anzahl As String)
        Dim iu As New InsertUpateManager(ds, PrepareSql("@schema.@table", Table_ELEMENTE_HT_PRUEFUNGEN))
        iu.AddDataParameter("RG_EL_HIST_ID", elemtHistId)
        iu.AddDataParameter("RG_EL_TEMPL_PRUEF_UID", rgTemplPruefUId)
        iu.AddDataParameter("GEPRUEFT", geprueft)
        iu.AddDataParameter("BEMERKUNG", bemerkung)
        iu.AddDataParameter("ORT", ort)
        iu.AddDataParameter("ORT_TEXT", ort_text)
        iu.AddDataParameter("ORT_BEMERKUNG", ort_bemerkung)
        iu.AddDataParameter("ANZAHL", anzahl)
        iu.AddDataParameter("KOSTEN", kosten)
        iu.PerformInsert()
    End Sub

    ''' <summary>
    ''' Updates the result found by element id and template test id. The same kosten handling
    ''' applies as on insert.
    ''' </summary>
    Public Shared Sub UpdateElementHTpruefung(ds As TORTERIODataSource, elemtHistId As Guid, rgTemplPruefUId As Guid, bemerkung As String, ort As String, _
                                          ort_text As String, ort_bemerkung As String, geprueft As Boolean, kosten As Single, anzahl As String)
        Dim iu As New InsertUpateManager(ds, PrepareSql("@schema.@table", Table_ELEMENTE_HT_PRUEFUNGEN))
        iu.AddDataParameter("GEPRUEFT", geprueft)
        iu.AddDataParameter("BEMERKUNG", bemerkung)
        iu.AddDataParameter("ORT", ort)
        iu.AddDataParameter("ORT_TEXT", ort_text)
        iu.AddDataParameter("ORT_BEMERKUNG", ort_bemerkung)
        iu.AddDataParameter("ANZAHL", anzahl)
        iu.AddDataParameter("KOSTEN", kosten)
        iu.AddWhereParameter("RG_EL_HIST_ID", elemtHistId)
        iu.AddWhereParameter("RG_EL_TEMPL_PRUEF_UID", rgTemplPruefUId)
        iu.PerformUpdate()
    End Sub

    ''' <summary>
    ''' Removes one test result by the same two-part key.
    ''' </summary>
    Public Shared Sub DeleteElementHTpruefung(ds As TORTERIODataSource, elemtHistId As Guid, rgTemplPruefUId As Guid)
        Dim sql As String = PrepareSql("DELETE FROM @schema.@table WHERE RG_EL_HIST_ID=@histid and RG_EL_TEMPL_PRUEF_UID=@rgTemplPruefId", Table_ELEMENTE_HT_PRUEFUNGEN)
        ds.ExcecuteNonQuery(sql,
                            {ds.GetNewParameter("@histid", elemtHistId), _
                             ds.GetNewParameter("@rgTemplPruefId", rgTemplPruefUId)})
    End Sub

    ''' <summary>
    ''' Passes straight through to FMBegehung.SelectLookupValues. The default "*" returns all
    ''' columns.
    ''' </summary>
    Public Shared Function SelectLookupValues(ds As TORTERIODataSource, Bereich As String, Subbereich As String, Optional Columns As String = "*") As DataTable
        Return FMBegehung.SelectLookupValues(ds, Bereich, Subbereich, Columns)
    End Function

End Class
