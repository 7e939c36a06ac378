' A background thread polls the database through ServerInterfaceDBLayer for event rows and applies
' them to a Windows Workflow Foundation runtime. Start creates the thread and its wait handle.
' Each pass of PollDB runs six query-and-handle steps, then waits on the handle for the polling
' interval, so the Set in Stop ends the loop at that wait. Unhandled events become new workflow
' instances built from a XOML file or a type name, with arguments from BuildArgumentValues. Abort,
' suspend and resume requests act on existing instances found by WFID, terminated events start a
' WorkFlowTerminated.xoml workflow, due schedules raise new events through PMClient, and each
' handled row gets its new state or workflow ID written back.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Workflow.Runtime
Imports System.Collections.Generic
Imports System.Xml
Imports TORTERIO.XMLStructure
Imports System.Workflow.Runtime.Hosting
Imports System.Threading.AutoResetEvent
Imports TORTERIO.BLL
Imports TORTERIO.PM.Types
Imports System.Reflection
Imports TORTERIO.PM.Runtime.ClientInterface

''' <summary>
''' SQL WF Watcher for polling DB
''' </summary>
Public Class SqlWFWatcher
    ' workflow polling
    Dim m_WatchThread As Thread
    ''' <summary>
    ''' Created fresh by Start and signalled by Stop. As an AutoResetEvent, the one wait in PollDB
    ''' that sees the signal also clears it.
    ''' </summary>
    Dim m_WaitHandle As AutoResetEvent
    Dim m_ds As TORTERIODataSource
    Dim m_Runtime As WorkflowRuntime
    ''' <summary>
    ''' Holds the boxed Double from the constructor and is passed straight to WaitOne as the wait
    ''' between passes, in milliseconds.
    ''' </summary>
    Dim m_PollingIntervall As Object
    Dim m_WorkflowDefinitonPath As String
    Public Event WorkflowInitialized(sender As Object, e As WorkflowEventArgs)
    Friend Log As log4net.ILog

    Public ReadOnly Property IsStarted() As Boolean
        Get
            ' True from Start until Stop clears the reference, even if PollDB has already left its
            ' loop after an exception.
            Return (Not m_WatchThread Is Nothing)
        End Get
    End Property

    ''' <summary>
    ''' ctor
    ''' </summary>
    ''' <param name="ds">TORTERIODataSource</param>
    ''' <param name="wfRuntime">WorkflowRuntime</param>
    ''' <param name="WorkflowDefinitionPath">WF definitions path</param>
    ''' <param name="PollingIntervall">Polling intervall in ms</param>
    Public Sub New(ByVal ds As TORTERIODataSource, ByVal wfRuntime As WorkflowRuntime, ByVal WorkflowDefinitionPath As String, ByVal PollingIntervall As Double)
        ' The constructor only stores its arguments, and Start must be called before any polling
        ' happens.
        m_ds = ds
        m_Runtime = wfRuntime
        m_WorkflowDefinitonPath = WorkflowDefinitionPath
        m_PollingIntervall = PollingIntervall
        Log = log4net.LogManager.GetLogger(GetType(SqlWFWatcher))
    End Sub

    ''' <summary>
    ''' start
    ''' </summary>
    Sub Start()
        ' Do not start again if already started
        If (m_WatchThread Is Nothing) Then
            ' A new handle is made on each start, so a signal from an earlier Stop cannot end the
            ' new loop at once.
            m_WaitHandle = New AutoResetEvent(False)
            m_WatchThread = New Thread(AddressOf PollDB)
            m_WatchThread.Name = "PM.ServerPollThread"
            ' As a background thread it does not keep the process alive at shutdown.
            m_WatchThread.IsBackground = True
            m_WatchThread.Start()
        End If
    End Sub

    ''' <summary>
    ''' stop
    ''' </summary>
    Sub [Stop]()
        If (Not m_WatchThread Is Nothing) Then
            ' The signal is only checked at the wait after a pass, so a pass already running
            ' finishes its remaining steps first.
            m_WaitHandle.Set()
            ' If the join times out after 15 seconds, the timeout is only logged and the reference
            ' is cleared anyway.
            If (Not m_WatchThread.Join(15000)) Then
                Log.Error("Problem in stopping PMRuntime ServerInterface PollThread, Join not sucessfully.")
            End If
            m_WatchThread = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Poll DB
    ''' </summary>
    Private Sub PollDB()
        ' Anything that escapes the per-step handlers lands here, is logged and ends the thread
        ' for good.
        Try
            Dim dt As DataTable

            ' The order of each pass is unhandled, abort, suspend, resume, terminated, then
            ' schedules. Each step has its own Try, so a failed query or handler is logged and the
            ' later steps still run.
            While True

                ' get unhandled workflows from db
                dt = Nothing
                Try
                    dt = ServerInterfaceDBLayer.GetEvents(m_ds, WorkflowStates.Unhandled)

                    ' Create unhandled workflows
                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        CreateUnhandledWorkflows(dt)
                    End If
                Catch ex As Exception
                    Log.ErrorFormat("{0} : Error create unhandled Workflows, Exception:" & vbNewLine & "{1}", Now.ToString("yyyyMMdd, HHmmss"), ex.ToString())
                End Try

                ' get aborted workflows from db
                Try
                    dt = ServerInterfaceDBLayer.GetEvents(m_ds, WorkflowStates.RequestAbort)

                    ' abort workflows
                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        AbortWorkflows(dt)
                    End If
                Catch ex As Exception
                    Log.ErrorFormat("{0} : Error aborting Workflow, Exception:" & vbNewLine & "{1}", Now.ToString("yyyyMMdd, HHmmss"), ex.ToString())
                End Try

                ' get suspend requested workflows from db
                Try
                    dt = ServerInterfaceDBLayer.GetEvents(m_ds, WorkflowStates.RequestSuspend)

                    ' suspend workflows
                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        SuspendWorkflows(dt)
                    End If
                Catch ex As Exception
                    Log.ErrorFormat("{0} : Error suspending Workflow, Exception:" & vbNewLine & "{1}", Now.ToString("yyyyMMdd, HHmmss"), ex.ToString())
                End Try

                ' get resume requested workflows from db
                Try
                    dt = ServerInterfaceDBLayer.GetEvents(m_ds, WorkflowStates.RequestResume)

                    ' resume workflows
                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        ResumeWorkflows(dt)
                    End If
                Catch ex As Exception
                    Log.ErrorFormat("{0} : Error resuming Workflow, Exception:" & vbNewLine & "{1}", Now.ToString("yyyyMMdd, HHmmss"), ex.ToString())
                End Try

                ' get terminated workflows from db
                Try
                    dt = ServerInterfaceDBLayer.GetEvents(m_ds, WorkflowStates.Terminated)

                    ' handle workflows
                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        HandleTerminatedWorkflows(dt)
                    End If
                Catch ex As Exception
                    Log.ErrorFormat("{0} : Error handling terminated Workflow, Exception:" & vbNewLine & "{1}", Now.ToString("yyyyMMdd, HHmmss"), ex.ToString())
                End Try


                ' create events from active schedules
                Try
                    dt = ServerInterfaceDBLayer.GetActiveSchedules(m_ds)

                    ' create events
                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        CreateScheduledEvents(dt)
                    End If
                Catch ex As Exception
                    Log.ErrorFormat("{0} : Error creating scheduled Events, Exception:" & vbNewLine & "{1}", Now.ToString("yyyyMMdd, HHmmss"), ex.ToString())
                End Try

                ' dt holds the table assigned last in this pass, normally the schedules table, and
                ' only that one is cleared and disposed here.
                If (Not dt Is Nothing) Then
                    dt.Clear()
                    dt.Dispose()
                    dt = Nothing
                End If

                ' sleep or end loop
                If m_WaitHandle.WaitOne(m_PollingIntervall) Then
                    ' WaitOne returns True only when Stop signals the handle. A timeout returns
                    ' False and the next pass starts.
                    Exit While
                End If
            End While
        Catch ex As Exception
            Log.ErrorFormat("{0} : Error in PollDB Loop, Exception:" & vbNewLine & "{1}", Now.ToString("yyyyMMdd, HHmmss"), ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Create unhandled instances
    ''' </summary>
    ''' <param name="dt">Data row</param>
    Private Sub CreateUnhandledWorkflows(ByVal dt As DataTable)
        ' Each row goes through its own Try, so one bad row is logged and marked LoaderException
        ' without stopping the other rows.
        For Each dr As DataRow In dt.Rows
            Dim wfTypeName = dr("WFTypeName").ToString
            Dim wfXOML = dr("WFXOML").ToString
            Dim wfInstance As WorkflowInstance = Nothing
            Try
                Dim args As Dictionary(Of String, Object) = BuildArgumentValues(dr)
                ' The XOML file is used only when WFTypeName is empty and WFXOML is not. A row
                ' with both set goes down the type-name path. For example, WFTypeName "" and
                ' WFXOML "Order.xoml" loads Order.xoml from the definitions folder.
                If wfTypeName = String.Empty And wfXOML <> String.Empty Then
                    Dim workflowDefPath = IO.Path.Combine(m_WorkflowDefinitonPath, wfXOML)
                    ' The whole path is lower-cased and every ".xoml" is replaced. For example,
                    ' "D:\Defs\Order.XOML" becomes "d:\defs\order.rules".
                    Dim workflowRulesDefPath = workflowDefPath.ToLower.Replace(".xoml", ".rules")

                    If IO.File.Exists(workflowDefPath) Then
                        Using workflowDefinitionFile As New IO.FileStream(workflowDefPath, IO.FileMode.Open, IO.FileAccess.Read)
                            Using workflowDefinitionXmlReader As New XmlTextReader(workflowDefinitionFile)
                                Try
                                    ' The rules file is optional. Without it, CreateWorkflow gets
                                    ' Nothing for the rules reader.
                                    If IO.File.Exists(workflowRulesDefPath) Then
                                        Using workflowRulesDefinitionFile As New IO.FileStream(workflowRulesDefPath, IO.FileMode.Open, IO.FileAccess.Read)
                                            Using workflowRulesDefinitionXmlReader As New XmlTextReader(workflowRulesDefinitionFile)
                                                ' create workflow
                                                wfInstance = m_Runtime.CreateWorkflow(workflowDefinitionXmlReader, workflowRulesDefinitionXmlReader, args)
                                            End Using
                                        End Using
                                    Else
                                        ' create workflow
                                        wfInstance = m_Runtime.CreateWorkflow(workflowDefinitionXmlReader, Nothing, args)
                                    End If
                                Catch ex As Workflow.ComponentModel.Compiler.WorkflowValidationFailedException
                                    ' Each validation error goes on its own line so the second log
                                    ' entry lists all of them.
                                    Dim sb As New Text.StringBuilder
                                    For Each wfError In ex.Errors
                                        sb.AppendLine(wfError.ToString)
                                    Next
                                    Log.Error("Validation Error.", ex)
                                    ' WFTypeName and WFXOML are joined with no separator. On this
                                    ' path the type name is empty, so the message shows only the
                                    ' XOML name.
                                    Log.Error(String.Concat("Workflow Validation Error (", wfTypeName, wfXOML, ")" & vbNewLine & sb.ToString))
                                Catch ex As Exception
                                    Log.Error("Workflow Loader error.", ex)
                                End Try
                            End Using
                        End Using
                    Else
                        Log.Error(String.Concat("Workflow File not Found (", wfXOML, ")"))
                    End If
                Else
                    ' GetType is called without throwing and with case ignored, so an unknown name
                    ' gives Nothing. A type outside the calling assembly and mscorlib needs an
                    ' assembly-qualified name.
                    Dim wfType As Type = Type.GetType(wfTypeName, False, True)
                    If (Not wfType Is Nothing) Then
                        ' An exception from this call, as from building the arguments, is caught
                        ' for this row alone, which then gets the LoaderException state.
                        wfInstance = m_Runtime.CreateWorkflow(wfType, args)
                    Else
                        Log.Error(String.Concat("Type could not be resolved (", wfTypeName, ")."))
                    End If
                End If
            Catch ex As Exception
                Log.Error("Workflow Loader error.", ex)
            End Try
            ' The workflow ID is stored on the event row before the instance starts.
            If Not wfInstance Is Nothing Then
                ' Sets instance ID, start instance, and run instance
                ' instance id get set in start
                Call ServerInterfaceDBLayer.SetEventWorkflowID(m_ds, CStr(dr("EventId")), wfInstance.InstanceId.ToString())
                ' These calls sit outside the per-row Try. An exception here ends the whole method
                ' in the PollDB handler, and the remaining rows of this table are skipped for this
                ' pass.
                wfInstance.Start()
                ' With the manual scheduler, Start only queues the instance and RunWorkflow runs
                ' it on this poll thread until it idles or completes. Without that service, Start
                ' alone hands it to the runtime's scheduler.
                Dim scheduler As ManualWorkflowSchedulerService = m_Runtime.GetService(Of ManualWorkflowSchedulerService)()
                If Not scheduler Is Nothing Then
                    ' The lock keeps this run from overlapping with other code that locks the same
                    ' scheduler object.
                    SyncLock scheduler
                        scheduler.RunWorkflow(wfInstance.InstanceId)
                    End SyncLock
                End If
            Else
                ' Any row that produced no instance is marked LoaderException, whether the
                ' file was missing, validation failed, the type was not found or its arguments
                ' or instance could not be built.
                Call ServerInterfaceDBLayer.SetEventWorkflowState(m_ds, dr.Item("EventId"), WorkflowStates.LoaderException)
            End If
        Next
    End Sub

    ''' <summary>
    ''' CreateWorkflow sets each dictionary key on the workflow property of the same name, so these
    ''' keys must match properties of every workflow created from them.
    ''' </summary>
    Private Function BuildArgumentValues(ByVal dr As DataRow) As Dictionary(Of String, Object)
        Dim args As New Dictionary(Of String, Object)
        args.Item("Bereich") = dr("Bereich").ToString
        args.Item("SubBereich") = dr("SubBereich").ToString
        args.Item("EventSenderId") = dr("EventSenderId").ToString
        args.Item("EventSenderId2") = dr("EventSenderId2").ToString
        args.Item("EventId") = dr("EventId").ToString
        ' The ParamType column is passed as EventParamType, and the raw Params XML is passed as
        ' EventParamNative.
        args.Item("EventParamType") = dr("ParamType").ToString
        args.Item("EventParamNative") = dr("Params").ToString
        ' CInt throws on a DBNull CRUID. The callers catch this per row and mark the row
        ' LoaderException.
        args.Item("CreateUserId") = CInt(dr("CRUID"))
        ' An empty Params value leaves the EventParam key out entirely. Otherwise the XML is read
        ' flat, and each text node becomes a pair named after the nearest open element. For
        ' example, "<P><Id>5</Id><Name>X</Name></P>" gives Id=5 and Name=X.
        If dr("Params").ToString <> String.Empty Then
            Dim eventParams As New Specialized.NameValueCollection
            Dim paramName As String = String.Empty
            Using SReader As New IO.StringReader(dr("Params").ToString)
                Using xreader As New XmlTextReader(SReader)
                    ' With no resolver, the reader does not fetch external resources such as DTDs
                    ' referenced by the XML.
                    xreader.XmlResolver = Nothing

                    Dim nt As XmlNodeType
                    While xreader.Read()
                        nt = xreader.NodeType

                        If (nt = XmlNodeType.Element) Then
                            paramName = xreader.Name
                        ElseIf nt = XmlNodeType.EndElement Then
                            ' Clearing the name at each end tag drops any text that follows a
                            ' closed child element.
                            paramName = String.Empty
                        ElseIf (nt = XmlNodeType.Text) Then
                            If paramName <> String.Empty Then
                                ' NameValueCollection keeps repeated element names under one key
                                ' as several values. Appending "" turns Nothing into an empty
                                ' string.
                                eventParams.Add(paramName, xreader.Value & "")
                            End If
                        End If
                    End While
                End Using
            End Using
            args.Item("EventParam") = eventParams
        End If
        Return args
    End Function

    ''' <summary>
    ''' abort workflow
    ''' </summary>
    ''' <param name="dt">Data row</param>
    Private Sub AbortWorkflows(ByVal dt As DataTable)
        ' Each row is marked Aborted by the call after the Try, even when the instance was not
        ' found or the WFID could not be parsed.
        For Each dr As DataRow In dt.Rows
            Try
                Dim wfInstance As WorkflowInstance = m_Runtime.GetWorkflow(New Guid(dr("WFID").ToString))
                If Not wfInstance Is Nothing Then
                    ' Abort discards the instance's in-memory state back to its last persistence
                    ' point, and Terminate then ends it with the reason "PMAbort".
                    wfInstance.Abort()
                    wfInstance.Terminate("PMAbort")
                Else
                    Log.ErrorFormat("{0} : Error aborting Workflow - retrived instance is nothing", Now.ToString("yyyyMMdd, HHmmss"))
                End If
            Catch ex As Exception
                Log.ErrorFormat("{0} : Error aborting Workflow, Exception:" & vbNewLine & "{1}", Now.ToString("yyyyMMdd, HHmmss"), ex.ToString())
            End Try
            Call ServerInterfaceDBLayer.SetEventWorkflowState(m_ds, dr.Item("EventId"), WorkflowStates.Aborted)
        Next
    End Sub

    ''' <summary>
    ''' suspend workflow
    ''' </summary>
    ''' <param name="dt">Data row</param>
    Private Sub SuspendWorkflows(ByVal dt As DataTable)
        ' This loop has no per-row Try. An exception is caught in PollDB and leaves the later rows
        ' unhandled for this pass. A row is marked Suspended even when no instance was returned.
        For Each dr As DataRow In dt.Rows
            Dim wfInstance As WorkflowInstance = m_Runtime.GetWorkflow(New Guid(dr("WFID").ToString))
            If Not wfInstance Is Nothing Then
                wfInstance.Suspend("User suspended.")
            End If
            Call ServerInterfaceDBLayer.SetEventWorkflowState(m_ds, dr("EventId"), WorkflowStates.Suspended)
        Next
    End Sub

    ''' <summary>
    ''' resume workflow
    ''' </summary>
    ''' <param name="dt">Data row</param>
    Private Sub ResumeWorkflows(ByVal dt As DataTable)
        ' A resumed instance marks its row Started. A row whose lookup returns Nothing is marked
        ' Aborted instead.
        For Each dr As DataRow In dt.Rows
            Dim wfInstance As WorkflowInstance = m_Runtime.GetWorkflow(New Guid(dr("WFID").ToString))
            If Not wfInstance Is Nothing Then
                wfInstance.Resume()
                Call ServerInterfaceDBLayer.SetEventWorkflowState(m_ds, dr("EventId"), WorkflowStates.Started)
            Else
                ' set workflow state to aborted if no wf instance was returned
                Call ServerInterfaceDBLayer.SetEventWorkflowState(m_ds, dr("EventId"), WorkflowStates.Aborted)
            End If
        Next
    End Sub

    ''' <summary>
    ''' handle terminated events --> Events die in einen Workflow Terminated übergeben werden müssen
    ''' </summary>
    ''' <param name="dt">DataTable mit den zu behandelten Events</param>
    Private Sub HandleTerminatedWorkflows(ByVal dt As DataTable)
        ' Every row, whatever its own WFXOML or type name, gets an instance of
        ' WorkFlowTerminated.xoml from the definitions folder, with its fields passed as
        ' arguments.
        For Each dr As DataRow In dt.Rows
            ' Erzeugt für das terminierte Event einen Instanz des Workflows WorkFlowTerminated.xoml und übergibt den Terminierten Event in den Workflow
            Dim wfTypeName = "WorkFlowTerminated.xoml"
            Dim wfInstance As WorkflowInstance = Nothing
            Try
                Dim args As Dictionary(Of String, Object) = BuildArgumentValues(dr)
                Dim workflowDefPath = IO.Path.Combine(m_WorkflowDefinitonPath, wfTypeName)
                ' The rules file derived this way is "workflowterminated.rules" in the lower-cased
                ' definitions path, and it is used only if it exists.
                Dim workflowRulesDefPath = workflowDefPath.ToLower.Replace(".xoml", ".rules")

                If IO.File.Exists(workflowDefPath) Then
                    Using workflowDefinitionFile As New IO.FileStream(workflowDefPath, IO.FileMode.Open, IO.FileAccess.Read)
                        Using workflowDefinitionXmlReader As New XmlTextReader(workflowDefinitionFile)
                            Try
                                If IO.File.Exists(workflowRulesDefPath) Then
                                    Using workflowRulesDefinitionFile As New IO.FileStream(workflowRulesDefPath, IO.FileMode.Open, IO.FileAccess.Read)
                                        Using workflowRulesDefinitionXmlReader As New XmlTextReader(workflowRulesDefinitionFile)
                                            ' create workflow
                                            wfInstance = m_Runtime.CreateWorkflow(workflowDefinitionXmlReader, workflowRulesDefinitionXmlReader, args)
                                        End Using
                                    End Using
                                Else
                                    ' create workflow
                                    wfInstance = m_Runtime.CreateWorkflow(workflowDefinitionXmlReader, Nothing, args)
                                End If
                            Catch ex As Workflow.ComponentModel.Compiler.WorkflowValidationFailedException
                                Dim sb As New Text.StringBuilder
                                For Each wfError In ex.Errors
                                    sb.AppendLine(wfError.ToString)
                                Next
                                Log.Error("Validation Error.", ex)
                                Log.Error(String.Concat("Workflow Validation Error (", wfTypeName, ")" & vbNewLine & sb.ToString))
                            Catch ex As Exception
                                Log.Error("Workflow Loader error.", ex)
                            End Try
                        End Using
                    End Using
                Else
                    Log.Error(String.Concat("Workflow File not Found (", wfTypeName, ")"))
                End If
            Catch ex As Exception
                Log.Error("Workflow Loader error.", ex)
            End Try

            If Not wfInstance Is Nothing Then
                ' Sets instance ID and start instance
                Call ServerInterfaceDBLayer.SetEventWorkflowID(m_ds, CStr(dr("EventId")), wfInstance.InstanceId.ToString())
                ' Unlike CreateUnhandledWorkflows, this method does not call RunWorkflow on a
                ' manual scheduler. The instance only runs when the runtime's scheduler picks it
                ' up.
                wfInstance.Start()
            Else
                Call ServerInterfaceDBLayer.SetEventWorkflowState(m_ds, dr.Item("EventId"), WorkflowStates.LoaderException)
            End If


        Next
    End Sub

    ''' <summary>
    ''' Create Schedule Events
    ''' </summary>
    ''' <param name="dt">DateTable with active events</param>
    Private Sub CreateScheduledEvents(ByVal dt As DataTable)
        ' A schedule is due when NextDate is DBNull and FirstDate is set and not later than now,
        ' or when NextDate is not later than now. A row with both dates DBNull never fires.
        For Each dr As DataRow In dt.Rows
            Dim Now_X14 = TORTERIO.BLL.FMCommon.ToX14Date(Now)
            If (IsDBNull(dr("NextDate")) AndAlso Not IsDBNull(dr("FirstDate")) AndAlso dr("FirstDate") <= Now_X14) OrElse (Not IsDBNull(dr("NextDate")) AndAlso dr("NextDate") <= Now_X14) Then
                ' get saved parameter from serialized xml in the db
                Dim Param = GetParam(dr("Params"), dr("ParamType"))
                ' this is an external key (maybe later used for receive on a correlation id?)
                Dim SenderId As Object = IIf(IsDBNull(dr("EventSenderId")), dr("ID"), dr("EventSenderId"))
                ' create event for this scheduler
                TORTERIO.PM.Runtime.ClientInterface.PMClient.CreateEventAbortExsisting(m_ds, dr("Bereich"), dr("SubBereich"), SenderId, Param, 0)
                ' set the NextDate - when schedule event created!
                ServerInterfaceDBLayer.SetNextDate(m_ds, dr)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Get Param Object from Param and ParamType
    ''' </summary>
    ''' <param name="Param">the Param xml as stored in the db</param>
    ''' <param name="ParamType">the typename of the Type to be used for Deserialization</param>
    ''' <returns>Deserialized object or nothing</returns>
    Private Function GetParam(ByVal Param As Object, ByVal ParamType As Object) As Object
        Dim value As Object = Nothing
        Try
            ' The comparisons with String.Empty are late-bound on Object values. The DBNull checks
            ' run first, so AndAlso never compares DBNull.
            If Not IsDBNull(ParamType) AndAlso ParamType <> String.Empty AndAlso Not IsDBNull(Param) AndAlso Param <> String.Empty Then

                ' If the type name does not resolve, the result is Nothing, and the same holds for
                ' any DBNull or empty input.
                Dim t As Type = System.Type.GetType(CStr(ParamType), False, True)
                If (Not t Is Nothing) Then
                    Dim s As New Xml.Serialization.XmlSerializer(t)
                    Using reader As New IO.StringReader(CStr(Param))
                        ' XmlSerializer needs the stored XML to match the serialized shape of the
                        ' named type. Any failure is swallowed, and Nothing is returned.
                        value = s.Deserialize(reader)
                    End Using
                End If
            End If
        Catch ex As Exception
        End Try
        Return value
    End Function
End Class
