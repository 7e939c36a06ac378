Imports System.IO
Imports System.Threading
Imports System.Xml
Imports DocServerLib
Imports Xunit

''' <summary>
''' D1–D3: DocServer started on three folders as its service (and the example) does, jobs written as *.job.xml
''' into the watch folder; LogService writes to Mono's local event log (MONO_EVENTLOG_TYPE=local:dir).
''' </summary>
Public Class DocServerTests
    Implements IDisposable

    Private ReadOnly m_Root As String = Path.Combine(Path.GetTempPath(), "docsrv_" & Guid.NewGuid.ToString("N"))
    Private ReadOnly m_Watch As String = Dir("watch")
    Private ReadOnly m_Log As String = Dir("log")
    Private ReadOnly m_Verify As String = Dir("verify")
    Private ReadOnly m_Store As String = Dir("store")
    Private ReadOnly m_Server As New DocServer
    Private ReadOnly m_Events As New List(Of DocJobExcecutionEventArgs)

    Shared Sub New()
        If String.IsNullOrEmpty(Environment.GetEnvironmentVariable("MONO_EVENTLOG_TYPE")) Then
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Path.Combine(Path.GetTempPath(), "docsrv_eventlog"))
        End If
    End Sub

    Public Sub New()
        AddHandler m_Server.JobAction, Sub(s, e)
                                           SyncLock m_Events
                                               m_Events.Add(e)
                                           End SyncLock
                                       End Sub
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Server.Stop()
        Thread.Sleep(100)
        Directory.Delete(m_Root, True)
    End Sub

    Private Function Dir(name As String) As String
        Dim d = Path.Combine(m_Root, name)
        Directory.CreateDirectory(d)
        Return d
    End Function

    Private Function Store(name As String, Optional text As String = "doc") As String
        Dim f = Path.Combine(m_Store, name)
        File.WriteAllText(f, text)
        Return f
    End Function

    Private Sub WriteJob(name As String, action As String, src As String, dest As String, working As String, Optional verify As Boolean = False)
        ' Written beside and moved in whole, as the watcher reads a job file as soon as it appears.
        Dim tmp = Path.GetTempFileName()
        File.WriteAllText(tmp,
            "<DocJob><Action>" & action & "</Action><Src>" & src & "</Src><Dest>" & dest & "</Dest><WorkingFile>" & working &
            "</WorkingFile><Verify>" & verify.ToString.ToLower & "</Verify><Status>Begin</Status></DocJob>")
        File.Move(tmp, Path.Combine(m_Watch, name & ".job.xml"))
    End Sub

    Private Function Done() As Integer
        SyncLock m_Events
            Return m_Events.Where(Function(e) e.Excecution = JobExcecutionEnum.JobDone).Count
        End SyncLock
    End Function

    Private Shared Function Eventually(cond As Func(Of Boolean)) As Boolean
        Dim until = Now.AddSeconds(20)
        While Not cond() AndAlso Now < until
            Thread.Sleep(100)
        End While
        Return cond()
    End Function

    Private Function WaitDone(n As Integer) As Boolean
        Return Eventually(Function() Done() >= n) AndAlso Done() = n
    End Function

    Private Function LoggedStatus(name As String, Optional dir As String = Nothing) As String
        Dim doc As New XmlDocument
        doc.Load(Path.Combine(If(dir, m_Log), name & ".job.xml"))
        Return doc.DocumentElement("Status").InnerText
    End Function

    Private Shared Function EventLogHas(text As String) As Boolean
        Return New EventLog(LogService.EventLogName).Entries.Cast(Of EventLogEntry).Any(Function(e) e.Message.Contains(text))
    End Function

    <Fact>
    Public Sub D1_CopyMoveDeleteWithBackupLogAndVerify()
        File.WriteAllText(Path.Combine(m_Watch, "w1.txt"), "incoming")
        WriteJob("1", JobActionEnum.Copy, "", Path.Combine(m_Store, "copied.txt"), "w1.txt", True)
        m_Server.Start(m_Watch, m_Log, m_Verify)
        ' written right after Start: the watcher picks them up
        Dim src = Store("m.txt", "to move"), del = Store("d.txt", "to delete")
        WriteJob("2", JobActionEnum.Move, src, Path.Combine(m_Store, "moved.txt"), "2.bak")
        WriteJob("3", JobActionEnum.Delete, "", del, "3.bak")
        Assert.True(WaitDone(3))

        Assert.Equal("incoming", File.ReadAllText(Path.Combine(m_Store, "copied.txt")))
        Assert.Equal("incoming", File.ReadAllText(Path.Combine(m_Log, "w1.txt")))          ' backups
        Assert.Equal("to move", File.ReadAllText(Path.Combine(m_Log, "2.bak")))
        Assert.Equal("to delete", File.ReadAllText(Path.Combine(m_Log, "3.bak")))
        Assert.Equal("to move", File.ReadAllText(Path.Combine(m_Store, "moved.txt")))
        Assert.False(File.Exists(src))
        Assert.False(File.Exists(del))
        Assert.Equal(JobStatusEnum.ReadyVerifiyOK, LoggedStatus("1"))                     ' job logs
        Assert.Equal(JobStatusEnum.ReadyVerifiyOK, LoggedStatus("1", m_Verify))           ' verify copy
        Assert.Equal(JobStatusEnum.Ready, LoggedStatus("2"))
        Assert.Equal(JobStatusEnum.Ready, LoggedStatus("3"))
        Assert.False(File.Exists(Path.Combine(m_Verify, "2.job.xml")))
        Assert.Empty(Directory.GetFiles(m_Watch))                                         ' job and working files gone
        Assert.True(EventLogHas("Job eingereiht."))
    End Sub

    <Fact>
    Public Sub D1_FailedJobIsLoggedAsFailed()
        m_Server.Start(m_Watch, m_Log, m_Verify)
        WriteJob("1", JobActionEnum.Move, Path.Combine(m_Store, "missing.txt"), Path.Combine(m_Store, "x.txt"), "1.bak")
        Assert.True(WaitDone(1))
        Assert.Equal(JobStatusEnum.Failed, LoggedStatus("1"))
    End Sub

    <Fact>
    Public Sub D1_BrokenJobFilesAreReportedAndServerGoesOn()
        File.WriteAllText(Path.Combine(m_Watch, "bad1.job.xml"), "<DocJob><Action>Delete")
        m_Server.Start(m_Watch, m_Log, m_Verify)
        File.WriteAllText(Path.Combine(m_Watch, "bad2.job.xml"), "no xml")
        Dim del = Store("d.txt")
        WriteJob("3", JobActionEnum.Delete, "", del, "3.bak")
        Assert.True(WaitDone(1))
        Assert.False(File.Exists(del))
        SyncLock m_Events
            Assert.DoesNotContain(m_Events, Function(e) e.Job Is Nothing)
        End SyncLock
        Assert.True(EventLogHas("bad1.job.xml"))
        Assert.True(Eventually(Function() EventLogHas("no xml")))   ' after FromXML's two seconds of retries
    End Sub

    <Fact>
    Public Sub D1_PauseHoldsJobsResumeCarriesThemOutOnce()
        For Each n In {"1", "2"}
            File.WriteAllText(Path.Combine(m_Watch, n & ".txt"), n)
            WriteJob(n, JobActionEnum.Copy, "", Path.Combine(m_Store, n & ".txt"), n & ".txt")
        Next
        m_Server.Start(m_Watch, m_Log, m_Verify)
        m_Server.Pause()
        Dim del = Store("d.txt")
        WriteJob("3", JobActionEnum.Delete, "", del, "3.bak")
        Thread.Sleep(1500)
        Assert.True(File.Exists(del))
        Assert.True(m_Server.Paused)
        m_Server.Resume()
        Assert.True(WaitDone(3))
        Thread.Sleep(1000)
        Assert.Equal(3, Done())                                  ' no job carried out twice
        Assert.False(File.Exists(del))
        Assert.Equal(JobStatusEnum.Ready, LoggedStatus("2"))
    End Sub

    <Fact>
    Public Sub D1_StartAfterStopInPause()
        m_Server.Start(m_Watch, m_Log, m_Verify)
        m_Server.Pause()
        m_Server.Stop()
        m_Server.Start(m_Watch, m_Log, m_Verify)
        Dim del = Store("d.txt")
        WriteJob("1", JobActionEnum.Delete, "", del, "1.bak")
        Assert.True(WaitDone(1))
        Assert.False(File.Exists(del))
    End Sub

    <Fact>
    Public Sub D1_StartRefusesWatchFolderAsLogFolder()
        Assert.Throws(Of ArgumentException)(Sub() m_Server.Start(m_Watch, m_Watch & "/", m_Verify))
        Assert.Throws(Of InvalidOperationException)(Sub() m_Server.Start(m_Watch, Path.Combine(m_Root, "none"), m_Verify))
    End Sub

    <Fact>
    Public Sub D2_SettingsFromPropertyServiceFile()
        TORTERIO.PropertyService.InitializeService(m_Root, m_Root, "Settings")
        TORTERIO.PropertyService.Set("RKVView.Documents.DocServerPath", m_Watch)
        TORTERIO.PropertyService.Set("RKVView.Documents.DocServerVerifyPath", m_Verify)
        TORTERIO.PropertyService.Set("RKVView.Documents.Timeout", 30)
        TORTERIO.PropertyService.Set("RKVView.Documents.UseDocServer", True)
        TORTERIO.PropertyService.Save()
        TORTERIO.PropertyService.InitializeService(m_Root, m_Root, "Settings")   ' empty again, then read the file
        TORTERIO.PropertyService.Load()
        Assert.Equal(m_Watch, DocServer.SettingDocServerPath)
        Assert.Equal(m_Verify, DocServer.SettingDocServerVerifyPath)
        Assert.Equal(30, DocServer.SettingDocServerTimeOut)
        Assert.True(DocServer.SettingUseDocServer)
    End Sub

    <Fact>
    Public Sub D3_LogServiceWritesToEventLog()
        LogService.InitializeService()
        LogService.InitializeService()
        Dim msg = "Test " & Guid.NewGuid.ToString
        LogService.LogWarn(msg)
        Assert.True(EventLogHas(msg))
    End Sub

    <Fact>
    Public Sub D3_EventEntryWrittenFiresForEachEntry()
        Dim got As New List(Of String), id = Guid.NewGuid.ToString
        Dim h As LogService.EventEntryWrittenEventHandler = Sub(s, e)
                                                                SyncLock got
                                                                    got.Add(e.Entry.Message)
                                                                End SyncLock
                                                            End Sub
        AddHandler LogService.EventEntryWritten, h
        LogService.InitializeService()
        LogService.InitializeService()                           ' as a second Start does
        LogService.LogInfo("1 " & id)
        LogService.LogErr("2 " & id)
        Assert.True(Eventually(Function() got.Where(Function(m) m.Contains(id)).Count >= 2))
        Thread.Sleep(500)
        RemoveHandler LogService.EventEntryWritten, h
        Assert.Equal({"1 " & id, "2 " & id}, got.Where(Function(m) m.Contains(id)))
    End Sub

End Class
