Imports System.Data.Common
Imports TORTERIO.XMLStructure

Namespace BLL

    ''' <summary>
    ''' Builds one INSERT or UPDATE on a table from column/value pairs. Every value goes as a
    ''' parameter. Column names are matched without regard to case, so a later AddDataParameter
    ''' for the same column replaces the earlier value.
    ''' </summary>
    Public Class InsertUpateManager

        Private m_ds As TORTERIODataSource
        Private m_Table As String

        Public ReadOnly Property DataParameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private m_WhereParameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(ds As TORTERIODataSource, table As String)
            m_ds = ds
            m_Table = table
        End Sub

        Public Sub AddDataParameter(column As String, value As Object)
            DataParameters(column) = value
        End Sub

        Public Sub AddWhereParameter(column As String, value As Object)
            m_WhereParameters(column) = value
        End Sub

        ''' <summary>
        ''' INSERT INTO table ([c1],[c2]) VALUES (@p0,@p1); returns the rows affected.
        ''' </summary>
        Public Function PerformInsert() As Integer
            Dim params As New List(Of DbParameter)
            Dim cols As New List(Of String)
            For Each kv In DataParameters
                cols.Add("[" & kv.Key & "]")
                params.Add(m_ds.GetNewParameter("@p" & params.Count, kv.Value))
            Next
            Dim sql = "INSERT INTO " & m_Table & " (" & String.Join(",", cols) & ") VALUES (" & String.Join(",", params.Select(Function(p) p.ParameterName)) & ")"
            Return m_ds.ExcecuteNonQuery(sql, params.ToArray())
        End Function

        ''' <summary>
        ''' UPDATE table SET [c1]=@p0 WHERE [w1]=@w0 AND ...; returns the rows affected.
        ''' </summary>
        Public Function PerformUpdate() As Integer
            Dim params As New List(Of DbParameter)
            Dim sets As New List(Of String)
            Dim wheres As New List(Of String)
            For Each kv In DataParameters
                sets.Add("[" & kv.Key & "]=@p" & sets.Count)
                params.Add(m_ds.GetNewParameter("@p" & (sets.Count - 1), kv.Value))
            Next
            For Each kv In m_WhereParameters
                wheres.Add("[" & kv.Key & "]=@w" & wheres.Count)
                params.Add(m_ds.GetNewParameter("@w" & (wheres.Count - 1), kv.Value))
            Next
            Dim sql = "UPDATE " & m_Table & " SET " & String.Join(",", sets)
            If wheres.Count > 0 Then sql &= " WHERE " & String.Join(" AND ", wheres)
            Return m_ds.ExcecuteNonQuery(sql, params.ToArray())
        End Function

        ''' <summary>
        ''' Inserts the row with the key column set to the highest stored key plus one (1 for an
        ''' empty table) and returns that key.
        ''' </summary>
        Public Function PerformInsertIncrementIntPrimary(column As String) As Integer
            Dim id As Integer = SelectMaxId(column) + 1
            AddDataParameter(column, id)
            PerformInsert()
            Return id
        End Function

        ''' <summary>
        ''' Highest value of the column in the whole table, 0 when the table is empty.
        ''' </summary>
        Public Function SelectMaxId(column As String) As Integer
            Dim value = m_ds.GetValue("SELECT MAX([" & column & "]) FROM " & m_Table)
            If value Is Nothing OrElse IsDBNull(value) Then Return 0
            Return CInt(value)
        End Function

    End Class

End Namespace
