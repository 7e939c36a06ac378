''' <summary>
''' Watch options of RKVViewCommands: whether to watch the viewer's commands, and how often (seconds).
''' </summary>
Public Class fDialog

    Public Sub New(watch As Boolean)
        InitializeComponent()
        cbWatchCommands.Checked = watch
        nudIntervall.Value = Math.Max(nudIntervall.Minimum, Math.Min(nudIntervall.Maximum, My.Settings.WatchTimerInterval \ 1000))
    End Sub

End Class
