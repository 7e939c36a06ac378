Imports System.Data.Common
Imports TORTERIO.XMLStructure

''' <summary>
''' Database access of the plug-in layer: the property values in T_FM_PROPERTYDATA (Database\TORTERIOPlugIn.sql).
''' </summary>
Public Class DBLayer

    ''' <summary>
    ''' 14-character time stamp, e.g. 20240131235900.
    ''' </summary>
    Public Shared Function ToX14Date(d As Date) As String
        Return TORTERIO.BLL.FMCommon.ToX14Date(d)
    End Function

    ''' <summary>
    ''' Removes the rows a user saved for a plan.
    ''' </summary>
    Public Shared Sub DeletePropertyData(ds As TORTERIODataSource, user As String, plan As String)
        ds.ExcecuteNonQuery("DELETE FROM T_FM_PROPERTYDATA WHERE Benutzer = @user AND ISNULL(PlanPath, '') = @plan",
                    ds.GetNewParameter("@user", user), ds.GetNewParameter("@plan", If(plan, "")))
    End Sub

    ''' <summary>
    ''' Copies the rows into the table of the same column names. Returns False (logged) on failure.
    ''' </summary>
    Public Shared Function BulkInsert(ds As TORTERIODataSource, tableName As String, table As DataTable) As Boolean
        Try
            table.AcceptChanges()
            ds.OpenConnection()
            Dim bulkcopy = New System.Data.SqlClient.SqlBulkCopy(DirectCast(ds.Connection, System.Data.SqlClient.SqlConnection))
            bulkcopy.DestinationTableName = tableName
            For Each column As DataColumn In table.Columns
                bulkcopy.ColumnMappings.Add(column.ColumnName, column.ColumnName)
            Next
            bulkcopy.WriteToServer(table)
            Return True
        Catch ex As Exception
            TORTERIO.LogHandler.LogError(GetType(DBLayer), "Fehler beim Bulkinsert!" & vbNewLine & ex.ToString, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The rows of a user and plan, all of them or only those of the given element keys (RKV ids).
    ''' </summary>
    Public Shared Function SelectPropertyData(ds As TORTERIODataSource, user As String, plan As String, rkvIds As List(Of String)) As DataTable
        Dim params As New List(Of DbParameter) From {ds.GetNewParameter("@user", user), ds.GetNewParameter("@plan", If(plan, ""))}
        Dim sql As String = "SELECT PlanPath, Benutzer, ElementKey, Value, TimeStamp FROM T_FM_PROPERTYDATA WHERE Benutzer = @user AND ISNULL(PlanPath, '') = @plan"
        If rkvIds IsNot Nothing Then
            Dim names As New List(Of String)
            For i As Integer = 0 To rkvIds.Count - 1
                names.Add("@k" & i)
                params.Add(ds.GetNewParameter("@k" & i, rkvIds(i)))
            Next
            If names.Count = 0 Then names.Add("NULL")
            sql &= " AND ElementKey IN (" & String.Join(", ", names) & ")"
        End If
        Return ds.RunQuery(sql, params.ToArray())
    End Function

End Class
