Imports System.Threading
Imports TORTERIO.Utilites
Imports System.IO
Imports System.Xml

''' <summary>
''' Handler signature for the JobAction event, which receives the job and the stage it has just
''' reached.
''' </summary>
Public Delegate Sub DocJobExcecutionHandler(ByVal sender As Object, ByVal e As DocJobExcecutionEventArgs)

''' <summary>
''' These are the stages reported through JobAction: Enqueue when a job enters the queue, Dequeue
''' when the worker takes it, and JobDone after its result has been written and its files removed.
''' </summary>
Public Enum JobExcecutionEnum
    Enqueue
    Dequeue
    JobDone
End Enum

''' <summary>
''' The worker matches job.Action against the literals "Copy", "Move" and "Delete", not against
''' these constants, so renaming a value here does not change which branch runs.
''' </summary>
Public Structure JobActionEnum

    Private m_int As Integer
    Public Const Copy As String = "Copy"
    Public Const CopySource As String = "CopySource"
    Public Const Move As String = "Move"
    Public Const Delete As String = "Delete"

End Structure

''' <summary>
''' These status strings are passed to DocJob.SetStatus; the server itself sets only InQueue, when a
''' job is queued, and Failed, when DoJob throws.
''' </summary>
Public Structure JobStatusEnum

    Private m_int As Integer
    Public Const Begin As String = "Begin"
    Public Const InQueue As String = "InQueue"
    Public Const Ready As String = "Ready"
    Public Const Failed As String = "Failed"


    Public Const ReadyVerifiyOK As String = "ReadyVerifiyOK"
    Public Const ReadyVerifiyFailed As String = "ReadyVerifiyFailed"

End Structure

Public Class DocServer

    Private m_WatchDir As String
    Private m_LogDir As String
    Private m_VerifyDir As String
    Private m_UNCReplace As String
    ''' <summary>
    ''' Jobs waiting for the worker thread. The watcher callback and EnqueueExsistingFiles add to
    ''' it, the worker removes from it, and each Enqueue and Dequeue is done under SyncLock on this
    ''' queue.
    ''' </summary>
    Private m_JobQueue As New Queue


    ''' <summary>
    ''' The watch thread creates and disposes this watcher, and Start polls it until raising events
    ''' is enabled.
    ''' </summary>
    Private m_fsw As FileSystemWatcher

    Private m_WatchThread As Threading.Thread
    Private m_WorkerThread As Threading.Thread
    Public Event JobAction As DocJobExcecutionHandler
    ''' <summary>
    ''' This is the worker's gate, and it starts signalled. Pause resets it so the worker blocks in
    ''' WaitOne. Resume and Stop set it again.
    ''' </summary>
    Private m_WaitHandle As New ManualResetEvent(True)
    ''' <summary>
    ''' fswChanged also reads this flag, so job files created while paused are ignored; Resume then
    ''' picks them up by scanning the folder.
    ''' </summary>
    Private m_Paused As Boolean = False


    ReadOnly Property Paused()
        Get
            Return m_Paused
        End Get
    End Property

    ''' <summary>
    ''' None of these shared settings is read by this class; Start takes its directories as
    ''' arguments instead.
    ''' </summary>
    Public Shared ReadOnly Property SettingDocServerPath() As String
        Get
            Return TORTERIO.PropertyService.Get("RKVView.Documents.DocServerPath", String.Empty)
        End Get
    End Property
    Public Shared ReadOnly Property SettingDocServerVerifyPath() As String
        Get
            Return TORTERIO.PropertyService.Get("RKVView.Documents.DocServerVerifyPath", String.Empty)
        End Get
    End Property

    Public Shared ReadOnly Property SettingDocServerTimeOut() As Integer
        Get
            Return TORTERIO.PropertyService.Get("RKVView.Documents.Timeout", 0)
        End Get
    End Property

    Public Shared ReadOnly Property SettingUseDocServer() As Boolean
        Get
            Return TORTERIO.PropertyService.Get("RKVView.Documents.UseDocServer", False)
        End Get
    End Property

    ''' <summary>
    ''' The UNC prefix replaces a drive letter in job source and destination paths. If it is never
    ''' set, Nothing compares equal to String.Empty in VB, so no replacement happens.
    ''' </summary>
    Public Sub Start(ByVal WatchDir As String, ByVal LogDir As String, ByVal VerifyDir As String, ByVal UNCReplacement As String)
        m_WatchDir = WatchDir
        m_LogDir = LogDir
        m_VerifyDir = VerifyDir

        m_UNCReplace = UNCReplacement
        Start()
    End Sub


    ''' <summary>
    ''' This overload leaves m_UNCReplace at whatever an earlier call set.
    ''' </summary>
    Public Sub Start(ByVal WatchDir As String, ByVal LogDir As String, ByVal VerifyDir As String)
        m_WatchDir = WatchDir
        m_LogDir = LogDir
        m_VerifyDir = VerifyDir

        Start()
    End Sub
    ''' <summary>
    ''' Start validates the three folders, starts the watch thread, waits until it is watching,
    ''' queues the job files already present, and starts the worker last. It throws
    ''' ArgumentException when the watch and log folders are the same, and InvalidOperationException
    ''' when a folder is missing or not writable.
    ''' </summary>
    Public Sub Start()
        LogService.InitializeService()
        LogService.LogInfo(My.Resources.msgDocServerStart)
        If Directory.Exists(m_WatchDir) AndAlso Directory.Exists(m_LogDir) AndAlso Directory.Exists(m_VerifyDir) Then

            ' Both paths are compared as full paths, with trailing separators trimmed and
            ' lowercased, so "C:\Jobs\" and "c:\jobs" count as the same folder. If they were
            ' equal, the Copy backup would copy the working file onto itself.
            If Path.GetFullPath(m_WatchDir).TrimEnd("\"c, "/"c).ToLower = Path.GetFullPath(m_LogDir).TrimEnd("\"c, "/"c).ToLower Then
                LogService.LogErr(My.Resources.msgDocServerInvalidWatchLogDir)
                Throw New ArgumentException(My.Resources.msgDocServerInvalidWatchLogDir)
            End If

            Try
                ' A GUID-named probe file is created, closed and deleted in each folder, so
                ' missing rights fail here at start rather than during a job. Any failure is
                ' rethrown as InvalidOperationException.
                Dim pathCheck As String = FileUtility.Combine(m_WatchDir, Guid.NewGuid.ToString())
                System.IO.File.Create(pathCheck).Close()
                System.IO.File.Delete(pathCheck)

                pathCheck = FileUtility.Combine(m_LogDir, Guid.NewGuid.ToString())
                System.IO.File.Create(pathCheck).Close()
                System.IO.File.Delete(pathCheck)

                pathCheck = FileUtility.Combine(m_VerifyDir, Guid.NewGuid.ToString())
                System.IO.File.Create(pathCheck).Close()
                System.IO.File.Delete(pathCheck)
            Catch ex As Exception
                LogService.LogErr(My.Resources.msgRightsErrInWatchOrLogDir)
                Throw New InvalidOperationException(My.Resources.msgRightsErrInWatchOrLogDir)
            End Try


            m_WatchThread = New Thread(AddressOf WatchThreadLoop)
            m_WatchThread.Start()
            ' The watcher runs before the folder is scanned, so a job file written meanwhile is not missed.
            While m_WatchThread.IsAlive AndAlso (m_fsw Is Nothing OrElse Not m_fsw.EnableRaisingEvents)
                ' The wait also ends if the watch thread has already died, for example because
                ' creating the watcher threw, so Start does not hang here.
                Thread.Sleep(10)
            End While
            EnqueueExsistingFiles()

            ' The worker starts only after existing jobs are queued, so they are processed first,
            ' in folder order.
            m_WorkerThread = New Thread(AddressOf WorkerThreadLoop)
            m_WorkerThread.Start()

        Else
            LogService.LogErr(My.Resources.msgWatchOrLogDirNotFound)
            Throw New InvalidOperationException(My.Resources.msgWatchOrLogDirNotFound)
        End If

    End Sub
    Public Sub [Stop]()
        If Not m_WatchThread Is Nothing Then
            m_WatchThread.Abort("ServerStop")
            ' Ended before a new Start, else its RemoveFSW would remove the new watcher.
            m_WatchThread.Join()

        End If
        If Not m_WorkerThread Is Nothing Then
            m_WorkerThread.Abort("ServerStop")

        End If
        ' After a Stop the server is unpaused with the gate open. Queued jobs are dropped, but
        ' their files stay in the watch folder and the next Start scans them in again.
        m_Paused = False
        m_WaitHandle.Set()
        m_JobQueue.Clear()
    End Sub


    ''' <summary>
    ''' Pause has no effect before Start. Once the gate is reset, the worker stops at its next
    ''' WaitOne, which comes after the current job or during an idle cycle.
    ''' </summary>
    Public Sub Pause()
        If Not m_WatchThread Is Nothing Then
            m_WaitHandle.Reset()
            m_Paused = True
        End If
    End Sub

    ''' <summary>
    ''' The rescan queues job files that arrived while paused, because fswChanged dropped them. Only
    ''' afterwards is the gate reopened.
    ''' </summary>
    Public Sub [Resume]()
        If Not m_WatchThread Is Nothing Then
            EnqueueExsistingFiles()
            m_Paused = False
            m_WaitHandle.Set()
        End If
    End Sub

    ''' <summary>
    ''' The watch thread builds the watcher on the watch folder and then sleeps until Stop aborts
    ''' it. The watcher's events run on thread pool threads, not on this thread.
    ''' </summary>
    Private Sub WatchThreadLoop()
        Try

            m_fsw = New FileSystemWatcher(m_WatchDir)
            ' This buffer is twice the default of 8192 bytes, so a burst of created files is less
            ' likely to overflow it.
            m_fsw.InternalBufferSize = 16384

            ' Changed and Deleted also arrive here, but fswChanged acts only on Created.
            AddHandler m_fsw.Changed, AddressOf fswChanged
            AddHandler m_fsw.Created, AddressOf fswChanged
            AddHandler m_fsw.Deleted, AddressOf fswChanged
            AddHandler m_fsw.Renamed, AddressOf fswRenamed

            m_fsw.EnableRaisingEvents = True

            While True
                Thread.Sleep(250)
            End While

        Catch ex As ThreadAbortException
            ' The abort state "ServerStop" comes from Stop and is logged as a normal stop; any
            ' other abort is logged as a warning.
            If Not ex.ExceptionState Is Nothing AndAlso TypeOf (ex.ExceptionState) Is String AndAlso ex.ExceptionState = "ServerStop" Then
                LogService.LogInfo(My.Resources.msgWatchThreadStop)
            Else
                LogService.LogWarn(My.Resources.msgWatchThreadUnknownAbort & vbCrLf & ex.Message)
            End If

        Catch ex As Exception
            LogService.LogErr(My.Resources.msgWatchThreadError & vbCrLf & ex.Message)
        Finally
            ' In Finally: the abort of Stop is raised again at the end of its Catch, so a line after End Try never ran.
            RemoveFSW()
        End Try
    End Sub

    ''' <summary>
    ''' Events are disabled before the handlers are unhooked and the watcher disposed. Setting the
    ''' field to Nothing lets Start's wait loop see a new watcher on the next run.
    ''' </summary>
    Private Sub RemoveFSW()
        If Not m_fsw Is Nothing Then
            m_fsw.EnableRaisingEvents = False
            RemoveHandler m_fsw.Changed, AddressOf fswChanged
            RemoveHandler m_fsw.Created, AddressOf fswChanged
            RemoveHandler m_fsw.Deleted, AddressOf fswChanged
            RemoveHandler m_fsw.Renamed, AddressOf fswRenamed
            m_fsw.Dispose()
            m_fsw = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Only files created directly in the watch folder whose lowercased name matches "*.job.xml"
    ''' are queued. For example, "A.JOB.XML" in the watch folder matches, while "A.xml" does not.
    ''' </summary>
    Private Sub fswChanged(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs)
        Try
            If Not m_Paused Then

                Select Case e.ChangeType

                    Case WatcherChangeTypes.Created
                        If Path.GetDirectoryName(e.FullPath).ToLower = m_WatchDir.ToLower AndAlso Path.GetFileName(e.FullPath).ToLower Like "*.job.xml" Then
                            Dim job As DocJob
                            ' When FromXML returns Nothing, the file content is logged. The file
                            ' stays in the folder and is not queued.
                            job = DocJob.FromXML(e.FullPath)
                            If Not job Is Nothing Then
                                SyncLock m_JobQueue
                                    ' The status is set inside the lock, so the worker can never
                                    ' dequeue a job that is still missing its InQueue status.
                                    job.SetStatus(JobStatusEnum.InQueue, String.Empty)
                                    m_JobQueue.Enqueue(job)
                                End SyncLock
                                LogService.LogInfo(My.Resources.msgJobEnqued)
                                RaiseDocActionEvent(job, JobExcecutionEnum.Enqueue)
                            Else
                                LogService.LogWarn("Job Datei eventuell fehlerhaft!" & vbCrLf & System.IO.File.ReadAllText(e.FullPath))
                            End If
                        End If
                End Select
            End If
        Catch ex As Exception
            ' Any failure here, such as a file still open by its writer, is only logged. The file
            ' remains and is queued by the next Resume or Start scan.
            LogService.LogWarn("Unerwarteter Fehler beim Eingliedern des Jobs!" & vbCrLf & e.FullPath & vbCrLf & ex.ToString)
        End Try
    End Sub
    Private Sub fswRenamed(ByVal sender As Object, ByVal e As System.IO.RenamedEventArgs)

    End Sub

    ''' <summary>
    ''' The lock is held for the whole scan, so the worker cannot dequeue between the duplicate
    ''' check and the enqueue. Enqueue handlers also run while the lock is held.
    ''' </summary>
    Private Sub EnqueueExsistingFiles()

        Dim allJobFiles() As String = Directory.GetFiles(m_WatchDir, "*.job.xml")
        Dim job As DocJob
        SyncLock m_JobQueue

            For Each Jobpath As String In allJobFiles
                Try
                    ' A job already in the queue (Resume, or seen by the watcher) is not queued twice.
                    If m_JobQueue.ToArray.Any(Function(j) CType(j, DocJob).JobFileName = Path.GetFileName(Jobpath)) Then Continue For
                    job = DocJob.FromXML(Jobpath)
                    ' A Nothing result is turned into an XmlException, so it is logged with its
                    ' path like any other read failure while the remaining files are still
                    ' scanned.
                    If job Is Nothing Then Throw New XmlException(Jobpath)
                    job.SetStatus(JobStatusEnum.InQueue, String.Empty)
                    m_JobQueue.Enqueue(job)
                    RaiseDocActionEvent(job, JobExcecutionEnum.Enqueue)
                Catch ex As Exception
                    LogService.LogWarn(My.Resources.msgJobReadError & vbCrLf & Jobpath & vbCrLf & "Fehler: " & ex.Message)
                End Try
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' The worker loop takes one job at a time and moves it through path rewriting, a backup copy,
    ''' DoJob, writing the result XML and deleting the job files, then waits on the gate.
    ''' </summary>
    Private Sub WorkerThreadLoop()
        Try

            While True
                If m_JobQueue.Count > 0 Then
                    Dim job As DocJob
                    SyncLock m_JobQueue
                        job = m_JobQueue.Dequeue
                    End SyncLock
                    RaiseDocActionEvent(job, JobExcecutionEnum.Dequeue)
                    'Incoming Job.JobWorkingFile sichern über Datenserver
                    If m_UNCReplace <> String.Empty Then
                        ' Like "?:*" matches any path with a drive letter. With the prefix
                        ' "\\srv\share\", the path "D:\Archiv\a.pdf" becomes "\\srv\share" &
                        ' "\Archiv\a.pdf". TrimEnd prevents a doubled backslash, and Substring(2)
                        ' drops "D:".
                        If job.Src Like "?:*" Then
                            job.SetSrc(m_UNCReplace.TrimEnd("\"c) & job.Src.Substring(2))
                        End If
                        If job.Dest Like "?:*" Then
                            job.SetDest(m_UNCReplace.TrimEnd("\"c) & job.Dest.Substring(2))
                        End If
                    End If
                    Try
                        ' Before the job runs, a file is copied into the log folder under
                        ' JobWorkingFileName: the working file for Copy, Src for Move, and Dest
                        ' for Delete. File.Copy does not overwrite, so an existing target only
                        ' causes a logged warning and the job still runs.
                        Select Case job.Action
                            Case "Copy"
                                File.Copy(FileUtility.Combine(m_WatchDir, job.JobWorkingFileName), FileUtility.Combine(m_LogDir, job.JobWorkingFileName))
                            Case "Move"
                                File.Copy(job.Src, FileUtility.Combine(m_LogDir, job.JobWorkingFileName))
                            Case "Delete"
                                File.Copy(job.Dest, FileUtility.Combine(m_LogDir, job.JobWorkingFileName))
                        End Select
                    Catch ex As Exception
                        LogService.LogWarn(My.Resources.msgJobWorkingFileLogError & vbCrLf & ex.Message)
                    End Try
                    Try
                        ' If DoJob throws, the job is marked Failed. Logging and cleanup follow in
                        ' either case.
                        job.DoJob(m_WatchDir, m_LogDir, m_UNCReplace)
                    Catch ex As Exception
                        LogService.LogWarn(My.Resources.msgJobError & vbCrLf & ex.Message)
                        job.SetStatus(JobStatusEnum.Failed, ex.Message)
                    End Try
                    Try
                        ' The result XML is always written to the log folder, and also to the
                        ' verify folder when job.Verify is set.
                        job.ToXML(m_LogDir)
                        If job.Verify Then
                            job.ToXML(m_VerifyDir)
                        End If
                    Catch ex As Exception
                        LogService.LogWarn(My.Resources.msgJobLogError & vbCrLf & ex.Message)
                    End Try

                    Try
                        If job.Action = "Copy" Then
                            File.Delete(FileUtility.Combine(m_WatchDir, job.JobWorkingFileName))
                        End If
                        ' If this delete fails, the job file stays behind and the next Resume or
                        ' Start scan queues it again.
                        File.Delete(FileUtility.Combine(m_WatchDir, job.JobFileName))
                    Catch ex As Exception
                        LogService.LogWarn(My.Resources.msgJobClearError & vbCrLf & ex.Message)
                    End Try
                    RaiseDocActionEvent(job, JobExcecutionEnum.JobDone)
                    ' Because the gate is checked only between jobs, Pause never interrupts a
                    ' running job.
                    m_WaitHandle.WaitOne()

                Else
                    Thread.Sleep(250)

                    m_WaitHandle.WaitOne()
                End If
            End While


        Catch ex As ThreadAbortException
            ' There is no Finally here; after the Catch runs, the abort ends the thread.
            If Not ex.ExceptionState Is Nothing AndAlso TypeOf (ex.ExceptionState) Is String AndAlso ex.ExceptionState = "ServerStop" Then
                LogService.LogInfo(My.Resources.msgWorkerThreadStop)
            Else
                LogService.LogWarn(My.Resources.msgWorkerThreadUnknownAbort & vbCrLf & ex.Message)
            End If
        Catch ex As Exception
            LogService.LogErr(My.Resources.msgWorkerThreadError & vbCrLf & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' JobActionEvent is the delegate field VB generates for JobAction. Handlers run on the raising
    ''' thread, which may be a watcher thread, the worker, or the thread calling Start or Resume.
    ''' </summary>
    Private Sub RaiseDocActionEvent(ByVal Job As DocJob, ByVal JobEx As JobExcecutionEnum)
        If Not JobActionEvent Is Nothing Then
            RaiseEvent JobAction(Me, New DocJobExcecutionEventArgs(Job, JobEx))
        End If
    End Sub

End Class
