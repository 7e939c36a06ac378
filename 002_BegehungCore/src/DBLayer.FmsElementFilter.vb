' Reads and writes the BGH.RG_ELEMENTE_FILTER table, which links an RG (a Guid) to elements of
' fmsProject, and looks up fmsProject and element-history rows. Every method is shared and runs
' its SQL through the TORTERIODataSource passed in. The Guid that InsertRGElementFilter returns is
' the key DeleteRGElementFilter takes. Two methods walk hierarchies in different ways:
' SelectFmsElementsByParent uses a recursive SQL query, and SelectRGElementByParent recurses in VB
' and fills a list the caller supplies.
Option Strict Off
Imports TORTERIO.BLL
Imports TORTERIO.XMLStructure
Imports System.Data.Common
Imports TORTERIO.Localization

Partial Public Class DBLayer

#Region "one to naaaany mapping RG <-> Elemente"


    ''' <summary>
    ''' select all fms filer by RG_ID
    ''' </summary>
    Public Shared Function SelectRGElementFilter(ByVal ds As TORTERIODataSource, ByVal rgId As System.Guid) As DataTable
        Dim sql As String = "Select f.*, fms.Name, " & vbCrLf
        ' Only GEWERK_ID 49 gets a label and only ClassId 2, 3 and 4 get an ArtName; any other
        ' value yields NULL. The left join keeps filter rows that have no matching fmsProject row,
        ' with NULL Name and ArtName.
        sql &= "case f.GEWERK_ID when 49 then 'Räume' end as Gewerk," & vbCrLf
        sql &= "case fms.ClassId when 2 then 'Liegenschaft' when 3 then 'objekt' when 4 then 'Geschoss' end as ArtName" & vbCrLf
        sql &= "from [BGH].[RG_ELEMENTE_FILTER] as F" & vbCrLf
        sql &= "left join fmsProject as fms on f.[RKV_ID]=fms.RKV_KEY" & vbCrLf
        sql &= "WHERE f.rg_id=@rgid order by f.RKV_ID" & vbCrLf
        Return ds.RunQuery(sql, New DbParameter() {ds.GetNewParameter("@rgid", rgId)})
    End Function


    ''' <summary>
    ''' insert list filter by RG_ID
    ''' </summary>
    Public Shared Function InsertRGElementFilter(ByVal ds As TORTERIODataSource, ByVal rgId As System.Guid, _
                                           ByVal elementId As Integer, ByVal elementClassId As Integer, _
                                           ByVal elementKey As String, ByVal elementType As Integer) As Object

        ' The Guid is created here so it can be returned without reading the row back.
        Dim id As System.Guid = System.Guid.NewGuid

        Dim im As New InsertUpateManager(ds, "BGH.RG_ELEMENTE_FILTER")
        im.AddDataParameter("ID", id)
        im.AddDataParameter("RG_ID", rgId)
        im.AddDataParameter("FMS_ID", elementId)
        im.AddDataParameter("FMS_CLASS", elementClassId)
        im.AddDataParameter("RKV_ID", elementKey)
        im.AddDataParameter("GEWERK_ID", elementType)

        im.PerformInsert()
        ' Returned boxed as Object; pass it to DeleteRGElementFilter to remove this row.
        Return id
    End Function


    ''' <summary>
    ''' delete filter by id
    ''' </summary>
    Public Shared Sub DeleteRGElementFilter(ByVal ds As TORTERIODataSource, ByVal id As System.Guid)
        ' The Guid text is built into the SQL instead of being bound as a parameter; if no row has
        ' this id, nothing is deleted.
        ds.ExcecuteNonQuery("DELETE FROM BGH.RG_ELEMENTE_FILTER WHERE id='" & id.ToString & "'")
    End Sub


    ''' <summary>
    ''' select fms elements by parent
    ''' </summary>
    Public Shared Function SelectFmsElementsByParent(ByVal ds As TORTERIODataSource, ByVal id As Integer) As DataTable
        ' The leading semicolon ends any earlier statement, which T-SQL needs before WITH. The
        ' anchor row is the start element at depth 0, and each recursion step adds 1, so children
        ' get 1 and grandchildren get 2. The start element is part of the result.
        Dim sql As String = ";WITH ret AS" & vbCrLf
        sql &= "(" & vbCrLf
        sql &= "SELECT	0 as depth,*" & vbCrLf
        sql &= "FROM fmsProject" & vbCrLf
        sql &= "WHERE id = @id" & vbCrLf
        sql &= "UNION ALL" & vbCrLf
        sql &= "SELECT  r.depth + 1 as Depth,t.*" & vbCrLf
        sql &= "FROM	fmsproject t INNER JOIN" & vbCrLf
        sql &= "ret r ON t.ParentId = r.ID" & vbCrLf
        sql &= ")" & vbCrLf
        sql &= "select * from ret" & vbCrLf
        Return ds.RunQuery(sql, New DbParameter() {ds.GetNewParameter("@id", id)})
    End Function

    ''' <summary>
    ''' select fms element by rkv_key
    ''' </summary>
    Public Shared Function SelectFmsElementByRKV_KEY(ByVal ds As TORTERIODataSource, ByVal RKV_KEY As String) As DataTable
        Dim sql As String = "SELECT * FROM fmsProject WHERE RKV_KEY=@key"
        ' A Nothing key is sent as an empty string, so the parameter is never null.
        Return ds.RunQuery(sql, New DbParameter() {ds.GetNewParameter("@key", If(RKV_KEY, String.Empty))})
    End Function

    ''' <summary>
    ''' Ruft rekursiv alle Element by parent
    ''' </summary>
    ''' <param name="ds">datasource</param>
    ''' <param name="parentId">rg_el_hist_pid</param>
    ''' <param name="elTypId">element type DBLayer.RGElementType</param>
    ''' <param name="ids">list with ids</param>
    Public Shared Sub SelectRGElementByParent(ByVal ds As TORTERIODataSource, ByVal parentId As Guid, _
                                              ByVal elTypId As RGElementType, ByVal ids As List(Of Guid))
        ' The element type is concatenated as its integer value. The @schema and @table
        ' placeholders are handed to PrepareSql together with the table constant.
        Dim sql As String = "SELECT RG_EL_HIST_ID FROM @schema.@table WHERE RG_EL_HIST_PID=@pid and EL_TYP_ID=" & CInt(elTypId)
        Dim dt As DataTable = ds.RunQuery(PrepareSql(sql, Table_ELEMENTE_HISTORIE), New DbParameter() {ds.GetNewParameter("@pid", parentId)})

        If Not dt Is Nothing Then
            If dt.Rows.Count > 0 Then
                For Each row As DataRow In dt.Rows
                    ' Depth-first: each child is added before its own descendants, and the
                    ' starting parent is never added. Only children of the same element type are
                    ' followed, and duplicates are not checked.
                    ids.Add(row(0))
                    SelectRGElementByParent(ds, row(0), elTypId, ids)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only active rows (DEF_INACTIVE = 0) for the given hid are returned.
    ''' </summary>
    Public Shared Function SelectMaintains(ByVal ds As TORTERIODataSource, ByVal hid As String) As DataTable
        Dim sql As String = "select * from torterio_dox.MT_LIST_ROOT_DETAIL where PIDX_HID = @hid AND DEF_INACTIVE = 0"
        Return ds.RunQuery(sql, New DbParameter() {ds.GetNewParameter("@hid", hid)})
    End Function

#End Region

End Class
