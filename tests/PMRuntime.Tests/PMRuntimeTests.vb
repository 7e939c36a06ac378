Imports System.Threading
Imports System.Workflow.Runtime
Imports TORTERIO.BLL
Imports TORTERIO.PM.BasicActivities
Imports TORTERIO.PM.Runtime
Imports TORTERIO.PM.Runtime.ClientInterface
Imports TORTERIO.PM.Runtime.ServerInterface
Imports Xunit
Imports EventType = TORTERIO.PM.Runtime.WFRuntimeHost.WorkflowEventType

''' <summary>
''' PM1/PM2: the example service (WFRuntimeHost + SqlWFWatcher) works the event and schedule rows the tests
''' write, as the PM client or a user would.
''' </summary>
Public Class PMRuntimeTests
    Implements IClassFixture(Of PMServiceFixture)

    Private ReadOnly f As PMServiceFixture

    Public Sub New(fixture As PMServiceFixture)
        f = fixture
    End Sub

    <Fact>
    Public Sub UnhandledEventStartsWorkflowByTypeWithTheEventsData()
        Dim id = NewEvent(GetType(RecordingWorkflow), Nothing, WorkflowStates.Unhandled, "<p><a>1</a><a>2</a><b>x</b></p>")
        Dim wfId = WaitState(id, WorkflowStates.Started)("WFID")
        WaitStateEvent(EventType.Completed, wfId)
        Assert.NotNull(StateEvent(EventType.Created, wfId))
        Assert.NotNull(StateEvent(EventType.Started, wfId))
        Dim wf = RecordingWorkflow.Seen(id.ToString)
        Assert.Equal("1,2", wf.EventParam("a"))
        Assert.Equal("x", wf.EventParam("b"))
        Assert.Equal(7, wf.CreateUserId)
    End Sub

    <Fact>
    Public Sub UnhandledEventStartsWorkflowFromXoml()
        Dim wfId = WaitState(NewEvent(Nothing, "TestDelay.xoml", WorkflowStates.Unhandled), WorkflowStates.Started)("WFID")
        WaitStateEvent(EventType.Completed, wfId)
        Assert.NotNull(StateEvent(EventType.Idled, wfId))
        Assert.Equal("TestDelay", DefinitionName(wfId))
    End Sub

    <Fact>
    Public Sub WorkflowThatCannotBeLoadedMarksLoaderException()
        Dim missingFile = NewEvent(Nothing, "Missing.xoml", WorkflowStates.Unhandled)
        Dim unknownType = NewEvent("No.Such.Workflow", Nothing, WorkflowStates.Unhandled)
        Dim brokenParams = NewEvent(GetType(RecordingWorkflow), Nothing, WorkflowStates.Unhandled, "<p><a>1</p>")
        Dim noWorkflow = NewEvent(GetType(String), Nothing, WorkflowStates.Unhandled)
        Dim after = NewEvent(GetType(RecordingWorkflow), Nothing, WorkflowStates.Unhandled)
        WaitState(missingFile, WorkflowStates.LoaderException)
        WaitState(unknownType, WorkflowStates.LoaderException)
        WaitState(brokenParams, WorkflowStates.LoaderException)
        WaitState(noWorkflow, WorkflowStates.LoaderException)
        WaitState(after, WorkflowStates.Started)
    End Sub

    <Fact>
    Public Sub FailingWorkflowIsReportedTerminated()
        Dim wfId = WaitState(NewEvent(GetType(FailingWorkflow), Nothing, WorkflowStates.Unhandled), WorkflowStates.Started)("WFID")
        WaitStateEvent(EventType.Terminated, wfId)
        Assert.Equal("failed on purpose", DirectCast(StateEvent(EventType.Terminated, wfId).EventArgs, WorkflowTerminatedEventArgs).Exception.Message)
    End Sub

    <Fact>
    Public Sub AbortRequestAbortsTheRunningWorkflow()
        Dim id = NewEvent(GetType(WaitingWorkflow), Nothing, WorkflowStates.Unhandled)
        Dim wfId = WaitState(id, WorkflowStates.Started)("WFID")
        SetState(id, WorkflowStates.RequestAbort)
        WaitState(id, WorkflowStates.Aborted)
        Assert.NotNull(StateEvent(EventType.Aborted, wfId))
        Assert.Equal("PMAbort", DirectCast(StateEvent(EventType.Terminated, wfId).EventArgs, WorkflowTerminatedEventArgs).Exception.Message)
    End Sub

    <Fact>
    Public Sub SuspendAndResumeRequestsActOnTheWorkflow()
        Dim id = NewEvent(GetType(WaitingWorkflow), Nothing, WorkflowStates.Unhandled)
        Dim wfId = WaitState(id, WorkflowStates.Started)("WFID")
        SetState(id, WorkflowStates.RequestSuspend)
        WaitState(id, WorkflowStates.Suspended)
        Assert.NotNull(StateEvent(EventType.Suspended, wfId))
        Thread.Sleep(3500) ' past the workflow's delay: suspended, it does not go on
        Assert.Null(StateEvent(EventType.Completed, wfId))
        SetState(id, WorkflowStates.RequestResume)
        WaitState(id, WorkflowStates.Started)
        WaitStateEvent(EventType.Resumed, wfId)
        WaitStateEvent(EventType.Completed, wfId)
        ' resuming a workflow the runtime does not hold marks the event Aborted
        WaitState(NewEvent(GetType(WaitingWorkflow), Nothing, WorkflowStates.RequestResume, wfId:=Guid.NewGuid.ToString), WorkflowStates.Aborted)
    End Sub

    <Fact>
    Public Sub WorkflowLoadedAfterItsDelayGoesOnWithTheEventsChangedParams()
        Dim id = NewEvent(GetType(WaitingWorkflow), Nothing, WorkflowStates.Unhandled, "<p><a>1</a></p>")
        Dim wfId = WaitState(id, WorkflowStates.Started)("WFID")
        WaitStateEvent(EventType.Unloaded, wfId)
        Assert.NotNull(StateEvent(EventType.Persisted, wfId))
        f.Ds.ExcecuteNonQuery("UPDATE PM_Events SET Params = @params WHERE EventId = @id", f.Ds.GetNewParameter("@params", "<p><a>2</a></p>"), f.Ds.GetNewParameter("@id", id))
        WaitStateEvent(EventType.Completed, wfId)
        Assert.NotNull(StateEvent(EventType.Loaded, wfId))
        Assert.Equal("2", DirectCast(DirectCast(StateEvent(EventType.Completed, wfId).EventArgs, WorkflowCompletedEventArgs).WorkflowDefinition, BaseSequentialWorkflowActivity).EventParam("a"))
    End Sub

    <Fact>
    Public Sub TerminatedEventStartsWorkFlowTerminated()
        Dim terminatedId = Guid.NewGuid.ToString
        Dim brokenParams = NewEvent(GetType(RecordingWorkflow), Nothing, WorkflowStates.Terminated, "<p><a>1</p>", Guid.NewGuid.ToString)
        Dim wfId = WaitState(NewEvent(GetType(RecordingWorkflow), Nothing, WorkflowStates.Terminated, wfId:=terminatedId), WorkflowStates.Started)("WFID")
        Assert.NotEqual(terminatedId, wfId.ToString)
        WaitStateEvent(EventType.Completed, wfId)
        Assert.Equal("WorkFlowTerminated", DefinitionName(wfId))
        WaitState(brokenParams, WorkflowStates.LoaderException)
    End Sub

    <Fact>
    Public Sub DueScheduleCreatesItsEventAndMovesToTheNextDate()
        f.Ds.ExcecuteNonQuery("INSERT INTO PM_EventDefinitions (Bereich, SubBereich, WFTypeName) VALUES ('SCHED', 'Tick', @type)", f.Ds.GetNewParameter("@type", GetType(RecordingWorkflow).AssemblyQualifiedName))
        Dim firstDate = FMCommon.ToX14Date(Now.AddMinutes(-90))
        For Each s In {New With {.Sender = "due", .First = firstDate}, New With {.Sender = "later", .First = FMCommon.ToX14Date(Now.AddDays(1))}}
            f.Ds.ExcecuteNonQuery("INSERT INTO PM_Schedules (Bereich, SubBereich, EventSenderId, ParamType, Params, FirstDate, Intervall, Active) VALUES ('SCHED', 'Tick', @sender, 'System.String', @params, @first, 60, 1)",
                f.Ds.GetNewParameter("@sender", s.Sender), f.Ds.GetNewParameter("@params", "<?xml version=""1.0""?><string>hello</string>"), f.Ds.GetNewParameter("@first", s.First))
        Next
        Dim id As Integer
        Assert.True(WaitFor(Function()
                                Dim v = f.Ds.GetValue("SELECT EventId FROM PM_Events WHERE Bereich = 'SCHED' AND EventSenderId = 'due'")
                                If v Is Nothing OrElse IsDBNull(v) Then Return False
                                id = CInt(v)
                                Return True
                            End Function), "no event from the due schedule")
        WaitState(id, WorkflowStates.Started)
        Assert.True(WaitFor(Function() RecordingWorkflow.Seen.ContainsKey(id.ToString)))
        Assert.Equal("hello", RecordingWorkflow.Seen(id.ToString).EventParam("string"))
        Assert.Equal(FMCommon.ToX14Date(FMCommon.FromX14Date(firstDate).AddMinutes(120)), f.Ds.GetValue("SELECT NextDate FROM PM_Schedules WHERE EventSenderId = 'due'").ToString.Trim)
        Assert.Equal(0, CInt(f.Ds.GetValue("SELECT COUNT(*) FROM PM_Events WHERE Bereich = 'SCHED' AND EventSenderId = 'later'")))
    End Sub

    <Fact>
    Public Sub CreateEventAbortExsistingAbortsTheSendersRunningEvent()
        f.Ds.ExcecuteNonQuery("INSERT INTO PM_EventDefinitions (Bereich, SubBereich, WFTypeName) VALUES ('BGH', 'StateChanged', @type)", f.Ds.GetNewParameter("@type", GetType(WaitingWorkflow).AssemblyQualifiedName))
        PMClient.CreateEventAbortExsisting(f.Ds, "BGH", "StateChanged", "rg1", Nothing, 3)
        Dim first = CInt(f.Ds.GetValue("SELECT EventId FROM PM_Events WHERE Bereich = 'BGH' AND EventSenderId = 'rg1'"))
        WaitState(first, WorkflowStates.Started)
        PMClient.CreateEventAbortExsisting(f.Ds, "BGH", "StateChanged", "rg1", Nothing, 3)
        WaitState(first, WorkflowStates.Aborted)
        Dim second = CInt(f.Ds.GetValue("SELECT EventId FROM PM_Events WHERE Bereich = 'BGH' AND EventSenderId = 'rg1' AND EventId <> @first", f.Ds.GetNewParameter("@first", first)))
        WaitState(second, WorkflowStates.Started)
    End Sub

    <Fact>
    Public Sub HostStoppedAndStartedAgainTellsEachWorkflowEventOnce()
        f.Service.Host.Stop()
        f.Service.Host.Start()
        Dim wfId = WaitState(NewEvent(GetType(RecordingWorkflow), Nothing, WorkflowStates.Unhandled), WorkflowStates.Started)("WFID")
        WaitStateEvent(EventType.Completed, wfId)
        Dim instanceId As New Guid(wfId.ToString)
        Assert.Equal(1, f.StateEvents.Where(Function(e) e.EventType = EventType.Created AndAlso e.EventArgs.WorkflowInstance.InstanceId = instanceId).Count)
    End Sub

    Private Function NewEvent(workflow As Object, xoml As String, state As WorkflowStates, Optional params As String = Nothing, Optional wfId As String = Nothing) As Integer
        Dim sender = Guid.NewGuid.ToString
        Dim typeName As Object = If(TypeOf workflow Is Type, DirectCast(workflow, Type).AssemblyQualifiedName, If(workflow, DBNull.Value))
        f.Ds.ExcecuteNonQuery("INSERT INTO PM_Events (Bereich, SubBereich, EventSenderId, Params, WFTypeName, WFXOML, WFID, State, CRUID) VALUES ('TEST', 'Test', @sender, @params, @type, @xoml, @wfid, @state, 7)",
            f.Ds.GetNewParameter("@sender", sender), f.Ds.GetNewParameter("@params", If(CObj(params), DBNull.Value)), f.Ds.GetNewParameter("@type", typeName),
            f.Ds.GetNewParameter("@xoml", If(CObj(xoml), DBNull.Value)), f.Ds.GetNewParameter("@wfid", If(CObj(wfId), DBNull.Value)), f.Ds.GetNewParameter("@state", CInt(state)))
        Return CInt(f.Ds.GetValue("SELECT EventId FROM PM_Events WHERE EventSenderId = @sender", f.Ds.GetNewParameter("@sender", sender)))
    End Function

    Private Sub SetState(id As Integer, state As WorkflowStates)
        f.Ds.ExcecuteNonQuery("UPDATE PM_Events SET State = @state WHERE EventId = @id", f.Ds.GetNewParameter("@state", CInt(state)), f.Ds.GetNewParameter("@id", id))
    End Sub

    Private Function WaitState(id As Integer, state As WorkflowStates) As DataRow
        Dim row As DataRow = Nothing
        Dim reached = WaitFor(Function()
                                  row = f.Ds.RunQuery("SELECT * FROM PM_Events WHERE EventId = @id", f.Ds.GetNewParameter("@id", id)).Rows(0)
                                  Return CInt(row("State")) = state
                              End Function)
        Assert.True(reached, "event " & id & " is in state " & row("State").ToString & ", not " & state.ToString)
        Return row
    End Function

    Private Function StateEvent(type As EventType, wfId As Object) As WFRuntimeHost.WorkflowStateEventArgs
        Dim instanceId As New Guid(wfId.ToString)
        Return f.StateEvents.FirstOrDefault(Function(e) e.EventType = type AndAlso e.EventArgs.WorkflowInstance.InstanceId = instanceId)
    End Function

    Private Sub WaitStateEvent(type As EventType, wfId As Object)
        Assert.True(WaitFor(Function() StateEvent(type, wfId) IsNot Nothing), "no " & type.ToString & " event")
    End Sub

    Private Function DefinitionName(wfId As Object) As String
        Return DirectCast(StateEvent(EventType.Completed, wfId).EventArgs, WorkflowCompletedEventArgs).WorkflowDefinition.Name
    End Function

    Private Shared Function WaitFor(condition As Func(Of Boolean)) As Boolean
        Dim watch = Stopwatch.StartNew
        Do
            If condition() Then Return True
            Thread.Sleep(100)
        Loop While watch.ElapsedMilliseconds < 10000
        Return False
    End Function
End Class
