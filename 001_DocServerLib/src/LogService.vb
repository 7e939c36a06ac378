Imports System.Diagnostics

''' <summary>
''' All members are shared, and every log call is silently skipped until InitializeService has run
''' once.
''' </summary>
Public Class LogService

    Public Const EventLogName As String = "Dokumenten Server"
    Public Const EventLogDisplayName As String = "Dokumenten Server"
    Public Const EventSourceName As String = "Doc Server"


    Private Shared m_Ev As EventLog = Nothing
    Private Shared m_Initialized As Boolean = False
    Public Shared Event EventEntryWritten(ByVal sender As Object, ByVal e As EntryWrittenEventArgs)

    Public Shared Sub InitializeService()
        If Not EventLog.SourceExists(EventLogName) Then
            EventLog.CreateEventSource(EventSourceName, EventLogName)
        End If
        ' DocServer.Start calls this method on every start, so the previous EventLog is disposed
        ' first, leaving only one instance that is watching for entries.
        If m_Ev IsNot Nothing Then m_Ev.Dispose()
        m_Ev = New EventLog(EventLogName)
        m_Ev.Source = EventSourceName
        m_Ev.Log = EventLogName
        ' With raising enabled, every new entry in this log, from any source, is forwarded to
        ' EventEntryWritten subscribers.
        AddHandler m_Ev.EntryWritten, AddressOf EntryWritten
        m_Ev.EnableRaisingEvents = True
        GC.SuppressFinalize(m_Ev)                   ' under Mono its finalizer at exit stops the watcher finalized before it and fails
        m_Initialized = True
    End Sub

    ''' <summary>
    ''' This is an instance property over the shared flag, so reading it requires a LogService
    ''' instance.
    ''' </summary>
    ReadOnly Property Initialzed() As Boolean
        Get
            Return m_Initialized
        End Get
    End Property

    ''' <summary>
    ''' Messages passed before InitializeService are dropped, not buffered.
    ''' </summary>
    Public Shared Sub Log(ByVal msg As String, ByVal type As System.Diagnostics.EventLogEntryType)
        If m_Initialized Then
            m_Ev.WriteEntry(msg, type)
        End If
    End Sub
    Public Shared Sub LogInfo(ByVal msg As String)
        If m_Initialized Then
            m_Ev.WriteEntry(msg, EventLogEntryType.Information)
        End If
    End Sub
    Public Shared Sub LogWarn(ByVal msg As String)
        If m_Initialized Then
            m_Ev.WriteEntry(msg, EventLogEntryType.Warning)
        End If
    End Sub
    Public Shared Sub LogErr(ByVal msg As String)
        If m_Initialized Then
            m_Ev.WriteEntry(msg, EventLogEntryType.Error)
        End If
    End Sub

    Public Shared Sub EntryWritten(ByVal sender As Object, ByVal e As EntryWrittenEventArgs)
        If Not EventEntryWrittenEvent Is Nothing Then
            RaiseEvent EventEntryWritten(sender, e)
        End If
    End Sub

End Class
