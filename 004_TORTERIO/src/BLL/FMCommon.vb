Imports System.Globalization
Imports TORTERIO.XMLStructure

Namespace BLL

    ''' <summary>
    ''' Helpers shared by the parts. Dates are stored as X14 text, "yyyyMMddHHmmss" (14 digits),
    ''' which sorts and compares like the date itself.
    ''' </summary>
    Public NotInheritable Class FMCommon

        Private Const X14Format As String = "yyyyMMddHHmmss"

        ''' <summary>
        ''' Saved list settings per provider, setting name and user; one row per column key:
        ''' CREATE TABLE T_FM_FILTEREINSTELLUNGEN (PROVIDER nvarchar(200) NOT NULL, EINSTELLUNG
        ''' nvarchar(200) NOT NULL, SPALTE nvarchar(200) NOT NULL, WERT nvarchar(max) NULL, USERID
        ''' nvarchar(50) NOT NULL)
        ''' </summary>
        Private Const Table_FilterEinstellungen As String = "T_FM_FILTEREINSTELLUNGEN"

        Public Shared Function ToX14Date(d As Date) As String
            Return d.ToString(X14Format, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' The day only, with the time set to zero ("genullt"), e.g. 20240305000000.
        ''' </summary>
        Public Shared Function ToX14DateNulled(d As Date) As String
            Return ToX14Date(d.Date)
        End Function

        ''' <summary>
        ''' Throws FormatException unless the text (blanks around it ignored) is 14 digits of a
        ''' valid date.
        ''' </summary>
        Public Shared Function FromX14Date(x14 As String) As Date
            Return Date.ParseExact(x14.Trim(), X14Format, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Walks a tree depth-first, parent before children, yielding the items of type T and
        ''' descending into the children the selector gives for each.
        ''' </summary>
        Public Shared Iterator Function IterH(Of T)(items As IEnumerable, children As Func(Of T, IEnumerable)) As IEnumerable(Of T)
            If items Is Nothing Then Return
            For Each item In items
                If TypeOf item Is T Then
                    Dim node As T = DirectCast(item, T)
                    Yield node
                    For Each child In IterH(children(node), children)
                        Yield child
                    Next
                End If
            Next
        End Function

        ''' <summary>
        ''' One row per value of keyColumn; every other column is taken from the first row of that
        ''' key, and each distinct text of nameColumn becomes a column holding valueColumn. Rows
        ''' whose name is DBNull (e.g. from a LEFT JOIN without a match) add no value.
        ''' </summary>
        Public Shared Function PivotTable(table As DataTable, keyColumn As String, nameColumn As String, valueColumn As String) As DataTable
            Dim result As DataTable = table.Clone()
            result.Columns.Remove(nameColumn)
            result.Columns.Remove(valueColumn)
            Dim rows As New Dictionary(Of Object, DataRow)

            For Each row As DataRow In table.Rows
                Dim target As DataRow = Nothing
                If Not rows.TryGetValue(row(keyColumn), target) Then
                    target = result.NewRow()
                    For Each col As DataColumn In table.Columns
                        If result.Columns.Contains(col.ColumnName) Then target(col.ColumnName) = row(col)
                    Next
                    result.Rows.Add(target)
                    rows.Add(row(keyColumn), target)
                End If
                If Not IsDBNull(row(nameColumn)) Then
                    Dim name As String = row(nameColumn).ToString()
                    If Not result.Columns.Contains(name) Then result.Columns.Add(name, table.Columns(valueColumn).DataType)
                    target(name) = row(valueColumn)
                End If
            Next

            result.AcceptChanges()
            Return result
        End Function

        ''' <summary>
        ''' True when the database holds an object (table, view, procedure...) of this name.
        ''' </summary>
        Public Shared Function ExistsDbObject(ds As TORTERIODataSource, name As String) As Boolean
            Dim id = ds.GetValue("SELECT OBJECT_ID(@name)", ds.GetNewParameter("@name", name))
            Return id IsNot Nothing AndAlso Not IsDBNull(id)
        End Function

        ''' <summary>
        ''' The saved entries of one setting of one user as rows (key, value).
        ''' </summary>
        Public Shared Function GetFilterEinstellungen(ds As TORTERIODataSource, provider As String, einstellung As String, uid As String) As DataTable
            Dim sql = "SELECT SPALTE AS [key], WERT AS [value] FROM " & Table_FilterEinstellungen & " WHERE PROVIDER=@prov AND EINSTELLUNG=@einst AND USERID=@uid"
            Return ds.RunQuery(sql, ds.GetNewParameter("@prov", provider), ds.GetNewParameter("@einst", einstellung), ds.GetNewParameter("@uid", uid))
        End Function

        ''' <summary>
        ''' Stores one entry of a setting, replacing the one saved before for the same key.
        ''' </summary>
        Public Shared Sub InsertFilterEinstellungen(ds As TORTERIODataSource, provider As String, einstellung As String, key As String, value As String, uid As String)
            Dim where = " WHERE PROVIDER=@prov AND EINSTELLUNG=@einst AND SPALTE=@key AND USERID=@uid"
            ds.ExcecuteNonQuery("DELETE FROM " & Table_FilterEinstellungen & where,
                                ds.GetNewParameter("@prov", provider), ds.GetNewParameter("@einst", einstellung), ds.GetNewParameter("@key", key), ds.GetNewParameter("@uid", uid))
            Dim im As New InsertUpateManager(ds, Table_FilterEinstellungen)
            im.AddDataParameter("PROVIDER", provider)
            im.AddDataParameter("EINSTELLUNG", einstellung)
            im.AddDataParameter("SPALTE", key)
            im.AddDataParameter("WERT", value)
            im.AddDataParameter("USERID", uid)
            im.PerformInsert()
        End Sub

    End Class

End Namespace
