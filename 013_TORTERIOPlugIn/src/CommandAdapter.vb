Imports System.Data.Common
Imports TORTERIO.XMLStructure

''' <summary>
''' One command posted by a viewer for an element, a row of T_COMMANDEVENTS.
''' </summary>
Public Class CommandEventItem
    Public Property ID As Integer
    Public Property Source As Sources
    Public Property Command As Commands
    Public Property ElementKey As String
    Public Property TimeStamp As DateTime
End Class

''' <summary>
''' Reads the command events that viewers post for each other (T_COMMANDEVENTS, Database\TORTERIOPlugIn.sql).
''' </summary>
Public Class CommandAdapter
    Private m_DataSource As TORTERIODataSource

    Public Sub New(ds As TORTERIODataSource)
        m_DataSource = ds
    End Sub

    ''' <summary>
    ''' The events for a source, oldest first; only those after since when it has a value, and only
    ''' one command when cmd is Select or DeSelect.
    ''' </summary>
    Public Function GetCommandEvents(source As Sources, since As DateTime?, cmd As Commands) As List(Of CommandEventItem)
        Dim ds = m_DataSource
        Dim sql As String = "SELECT ID, SOURCE, COMMAND, ELEMENTKEY, TIMESTAMP FROM T_COMMANDEVENTS WHERE SOURCE = @source"
        Dim params As New List(Of DbParameter) From {ds.GetNewParameter("@source", CInt(source))}
        If since.HasValue Then
            sql &= " AND TIMESTAMP > @since"
            params.Add(ds.GetNewParameter("@since", since.Value))
        End If
        If cmd > Commands.All Then
            sql &= " AND COMMAND = @cmd"
            params.Add(ds.GetNewParameter("@cmd", CInt(cmd)))
        End If
        Dim result As New List(Of CommandEventItem)
        For Each r As DataRow In ds.RunQuery(sql & " ORDER BY TIMESTAMP, ID", params.ToArray()).Rows
            result.Add(New CommandEventItem With {.ID = r("ID"), .Source = CInt(r("SOURCE")), .Command = CInt(r("COMMAND")),
                                                  .ElementKey = r("ELEMENTKEY").ToString(), .TimeStamp = r("TIMESTAMP")})
        Next
        Return result
    End Function

End Class
