' A static front end over log4net for the shared logging of TORTERIO applications. Each method
' writes to the log4net logger for the given source type and then raises the shared Log event so
' subscribers can mirror the entry. Show variants also show a MsgBox last, unless
' DisableMessageBoxes is set. A second group keeps a named Stopwatch per source, with the elapsed
' time at its last entry. LogPerfInfo turns these into info lines with total and delta
' milliseconds. CreatePerfCounter sets up the counter dictionaries lazily, so DestroyPerfCounter
' expects at least one counter to have been created before.
Imports log4net
Imports log4net.Core
Imports log4net.Repository
Imports System.Diagnostics

''' <summary>
''' Handles log implementation for TORTERIO applications
''' </summary>
Public Class LogHandler
    ''' <summary>
    ''' Tells subscribers whether the entry was also shown to the user (Show) or only written (Log).
    ''' </summary>
    Public Enum LogAction
        Log = 0
        Show = 1
    End Enum

    Public Enum LogLevel
        Debug = 0
        Info = 1
        Warning = 2
        [Error] = 3
    End Enum

    Public Delegate Sub LogEventHandler(ByVal loglevel As LogLevel, ByVal action As LogAction, ByVal src As Type, ByVal msg As String, ByVal title As String, ByVal ex As Exception)
    ''' <summary>
    ''' Ermöglicht das Zentrale Logging
    ''' </summary>
    ''' <param name="loglevel">Loglevel</param>
    ''' <param name="action">Log oder MsgBox gewünscht</param>
    ''' <param name="src">Quell Assembly</param>
    ''' <param name="msg">Message</param>
    ''' <param name="title">Fenstertitel für MsgBox</param>
    ''' <param name="ex">Falls eine Exception gelogt werden soll</param>
    Public Shared Event Log As LogEventHandler
    ''' <summary>
    ''' Suppresses only the dialog; the log4net entry and the Log event still happen.
    ''' </summary>
    Public Shared DisableMessageBoxes As Boolean = False

    Public Shared Sub ShowError(ByVal src As Type, ByVal Msg As String, ByVal ex As Exception)
        ShowError(src, Msg, "Fehler...", ex)
    End Sub

    Public Shared Sub ShowError(ByVal src As Type, ByVal Msg As String, ByVal Title As String, ByVal ex As Exception)
        LogManager.GetLogger(src).Error(Msg, ex)
        RaiseEvent Log(LogLevel.Error, LogAction.Show, src, Msg, Title, ex)
        If Not DisableMessageBoxes Then MsgBox(Msg, MsgBoxStyle.Critical, Title)
    End Sub

    Public Shared Sub LogError(ByVal src As Type, ByVal Msg As String, ByVal ex As Exception)
        Dim logger As ILog = LogManager.GetLogger(src)
        ' Picks the overload without an exception when there is none, so no empty exception is
        ' passed to log4net.
        If ex IsNot Nothing Then
            logger.Error(Msg, ex)
        Else
            logger.Error(Msg)
        End If
        RaiseEvent Log(LogLevel.Error, LogAction.Log, src, Msg, String.Empty, ex)
    End Sub

    Public Shared Sub LogError(ByVal src As Type, ByVal Msg As String)
        LogError(src, Msg, Nothing)
    End Sub

    Public Shared Sub LogWarn(ByVal src As Type, ByVal Msg As String)
        LogManager.GetLogger(src).Warn(Msg)
        RaiseEvent Log(LogLevel.Warning, LogAction.Log, src, Msg, String.Empty, Nothing)
    End Sub

    Public Shared Sub ShowWarn(ByVal src As Type, ByVal Msg As String, ByVal ex As Exception)
        ShowWarn(src, Msg, "Warnung...", ex)
    End Sub

    Public Shared Sub ShowWarn(ByVal src As Type, ByVal Msg As String, ByVal Title As String, ByVal ex As Exception)
        LogManager.GetLogger(src).Warn(Msg, ex)
        RaiseEvent Log(LogLevel.Warning, LogAction.Show, src, Msg, Title, ex)
        If Not DisableMessageBoxes Then MsgBox(Msg, MsgBoxStyle.Exclamation, Title)
    End Sub

    Public Shared Sub LogInfo(ByVal src As Type, ByVal Msg As String)
        LogInfo(src, Msg, False)
    End Sub

    ''' <summary>
    ''' With forceLog, the repository threshold is lowered to Info for this one call, so the message
    ''' passes even when the application logs only warnings. Example: threshold Warn is set to Info,
    ''' the message is written, and Warn is put back. A threshold of Info or Debug is left as it is.
    ''' </summary>
    Public Shared Sub LogInfo(ByVal src As Type, ByVal Msg As String, ByVal forceLog As Boolean)
        Dim oldThreshold As Level = Nothing
        Dim globalReporitory As ILoggerRepository = Nothing

        If (forceLog) Then
            globalReporitory = LogManager.GetRepository()

            oldThreshold = globalReporitory.Threshold

            If (oldThreshold <> Level.Info AndAlso oldThreshold <> Level.Debug) Then
                globalReporitory.Threshold = Level.Info
            End If
        End If

        LogManager.GetLogger(src).Info(Msg)

        ' The repository is set only on the forced path, so only that path restores the old
        ' threshold.
        If (globalReporitory IsNot Nothing) Then
            globalReporitory.Threshold = oldThreshold
        End If

        ' The event is raised whether or not log4net let the message through.
        RaiseEvent Log(LogLevel.Info, LogAction.Log, src, Msg, String.Empty, Nothing)
    End Sub

    Public Shared Sub ShowInfo(ByVal src As Type, ByVal Msg As String)
        ShowInfo(src, Msg, "Information...")
    End Sub

    Public Shared Sub ShowInfo(ByVal src As Type, ByVal Msg As String, ByVal Title As String)
        LogManager.GetLogger(src).Info(Msg)
        RaiseEvent Log(LogLevel.Info, LogAction.Show, src, Msg, Title, Nothing)
        If Not DisableMessageBoxes Then MsgBox(Msg, MsgBoxStyle.Information, Title)
    End Sub

    Public Shared Sub LogDebug(ByVal src As Type, ByVal Msg As String)
        LogDebug(src, Msg, Nothing)
    End Sub

    Public Shared Sub LogDebug(ByVal src As Type, ByVal Msg As String, ByVal ex As Exception)
        Dim logger As ILog = LogManager.GetLogger(src)
        If ex IsNot Nothing Then
            logger.Debug(Msg, ex)
        Else
            logger.Debug(Msg)
        End If
        RaiseEvent Log(LogLevel.Debug, LogAction.Log, src, Msg, String.Empty, ex)
    End Sub

    ''' <summary>
    ''' Keyed by sourceName; CreatePerfCounter creates and fills both dictionaries together, so they
    ''' hold the same keys.
    ''' </summary>
    Private Shared m_LogPerfCounters As Dictionary(Of String, Stopwatch)
    ''' <summary>
    ''' Elapsed milliseconds of the counter at its last LogPerfInfo call, starting at 0.
    ''' </summary>
    Private Shared m_LogPerfCountersLastLog As Dictionary(Of String, Integer)
    ''' <summary>
    ''' Three tabs set the total and the delta apart as columns in the log line.
    ''' </summary>
    Private Const LogPerfTab As String = vbTab & vbTab & vbTab
    Public Shared Sub LogPerfInfo(ByVal src As Type, ByVal sourceName As String, ByVal msg As String)
        ' Starts a new stopwatch on the first call for a name, so that first line shows a total
        ' near 0.
        CreatePerfCounter(sourceName)

        Dim sw As Stopwatch = m_LogPerfCounters(sourceName)
        Dim lastLog As Integer = m_LogPerfCountersLastLog(sourceName)

        ' Example: last entry at 1200 ms, stopwatch now at 1550 ms, so the delta is 350 and 1550
        ' becomes the new last value.
        Dim diffToLast As String = (sw.ElapsedMilliseconds - lastLog).ToString()
        lastLog = sw.ElapsedMilliseconds.ToString()
        m_LogPerfCountersLastLog(sourceName) = lastLog

        ' Gives a line such as "name msg", tabs, 1550, tabs, 350. The call goes through LogInfo
        ' without forceLog, so the repository threshold can filter it.
        LogInfo(src, String.Format("{0} {1}{2}{3}{4}{5}", sourceName, msg, LogPerfTab,
                                   lastLog, LogPerfTab, diffToLast))
    End Sub

    ''' <summary>
    ''' Logs Begin and End lines around the action on the same counter, so the End delta is the
    ''' section's run time. If the action throws, the End line and the destroy step are skipped.
    ''' With destryOnEnd, the next use of the name starts from zero.
    ''' </summary>
    Public Shared Sub LogPerfInfoSection(section As Action, ByVal src As Type, ByVal sourceName As String, ByVal msg As String, ByVal destryOnEnd As Boolean)
        LogPerfInfo(src, sourceName, String.Format("Begin {0}", msg))
        section.Invoke()
        LogPerfInfo(src, sourceName, String.Format("End {0}", msg))

        If (destryOnEnd) Then DestroyPerfCounter(sourceName)
    End Sub


    ''' <summary>
    ''' Calling it again for an existing name keeps that stopwatch running and its last value
    ''' unchanged.
    ''' </summary>
    Public Shared Sub CreatePerfCounter(ByVal sourceName As String)
        If (m_LogPerfCounters Is Nothing) Then
            m_LogPerfCounters = New Dictionary(Of String, Stopwatch)
            m_LogPerfCountersLastLog = New Dictionary(Of String, Integer)
        End If

        If (Not m_LogPerfCounters.ContainsKey(sourceName)) Then
            Dim counter = New Stopwatch()
            m_LogPerfCounters.Add(sourceName, counter)
            counter.Start()

            m_LogPerfCountersLastLog.Add(sourceName, 0)
        End If
    End Sub
    ''' <summary>
    ''' An unknown name does nothing, but both dictionaries must already exist.
    ''' </summary>
    Public Shared Sub DestroyPerfCounter(ByVal sourceName As String)
        If (m_LogPerfCounters.ContainsKey(sourceName)) Then
            Dim sw As Stopwatch = m_LogPerfCounters(sourceName)
            sw.Stop()
            m_LogPerfCounters.Remove(sourceName)
        End If

        If (m_LogPerfCountersLastLog.ContainsKey(sourceName)) Then
            m_LogPerfCountersLastLog.Remove(sourceName)
        End If
    End Sub

End Class
