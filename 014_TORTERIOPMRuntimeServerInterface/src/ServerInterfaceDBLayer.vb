Imports TORTERIO.XMLStructure

''' <summary>
''' Database side of the SqlWFWatcher: workflow events (PM_Events) and schedules (PM_Schedules), see
''' PMRuntimeSchema.sql.
''' </summary>
Public Class ServerInterfaceDBLayer

    ''' <summary>
    ''' Events in the given state, oldest first.
    ''' </summary>
    Public Shared Function GetEvents(ByVal ds As TORTERIODataSource, ByVal state As WorkflowStates) As DataTable
        Return ds.RunQuery("SELECT * FROM PM_Events WHERE State = @state ORDER BY EventId", ds.GetNewParameter("@state", CInt(state)))
    End Function

    Public Shared Function GetActiveSchedules(ByVal ds As TORTERIODataSource) As DataTable
        Return ds.RunQuery("SELECT * FROM PM_Schedules WHERE Active = 1 ORDER BY ID")
    End Function

    ''' <summary>
    ''' Stores the instance id of the event's workflow; the event is then Started.
    ''' </summary>
    Public Shared Sub SetEventWorkflowID(ByVal ds As TORTERIODataSource, ByVal eventId As String, ByVal wfId As String)
        ds.ExcecuteNonQuery("UPDATE PM_Events SET WFID = @wfid, State = @state WHERE EventId = @id", ds.GetNewParameter("@wfid", wfId), ds.GetNewParameter("@state", CInt(WorkflowStates.Started)), ds.GetNewParameter("@id", CInt(eventId)))
    End Sub

    Public Shared Sub SetEventWorkflowState(ByVal ds As TORTERIODataSource, ByVal id As Object, ByVal state As WorkflowStates)
        ds.ExcecuteNonQuery("UPDATE PM_Events SET State = @state WHERE EventId = @id", ds.GetNewParameter("@state", CInt(state)), ds.GetNewParameter("@id", CInt(id)))
    End Sub

    ''' <summary>
    ''' Moves a schedule that has just fired on by its Intervall (minutes) until the next date lies ahead; a
    ''' schedule without Intervall fires once and is set inactive.
    ''' </summary>
    Public Shared Sub SetNextDate(ByVal ds As TORTERIODataSource, ByVal row As DataRow)
        If IsDBNull(row("Intervall")) OrElse CInt(row("Intervall")) <= 0 Then
            ds.ExcecuteNonQuery("UPDATE PM_Schedules SET Active = 0 WHERE ID = @id", ds.GetNewParameter("@id", CInt(row("ID"))))
            Return
        End If
        Dim nextDate As Date = TORTERIO.BLL.FMCommon.FromX14Date(CStr(IIf(IsDBNull(row("NextDate")), row("FirstDate"), row("NextDate"))))
        Do
            nextDate = nextDate.AddMinutes(CInt(row("Intervall")))
        Loop While nextDate <= Now
        ds.ExcecuteNonQuery("UPDATE PM_Schedules SET NextDate = @next WHERE ID = @id", ds.GetNewParameter("@next", TORTERIO.BLL.FMCommon.ToX14Date(nextDate)), ds.GetNewParameter("@id", CInt(row("ID"))))
    End Sub

End Class
