Imports System.Collections.Concurrent
Imports System.Workflow.Activities
Imports TORTERIO.PM.BasicActivities

''' <summary>Records the root activity it ran with, by EventId.</summary>
Public Class RecordingWorkflow
    Inherits BaseSequentialWorkflowActivity
    Public Shared ReadOnly Seen As New ConcurrentDictionary(Of String, BaseSequentialWorkflowActivity)
    Public Sub New()
        Dim record As New CodeActivity("record")
        AddHandler record.ExecuteCode, Sub() Seen(EventId) = Me
        Activities.Add(record)
    End Sub
End Class

''' <summary>Idles for 3 s, then completes.</summary>
Public Class WaitingWorkflow
    Inherits BaseSequentialWorkflowActivity
    Public Sub New()
        Activities.Add(New DelayActivity("wait") With {.TimeoutDuration = TimeSpan.FromSeconds(3)})
    End Sub
End Class

Public Class FailingWorkflow
    Inherits BaseSequentialWorkflowActivity
    Public Sub New()
        Dim fail As New CodeActivity("fail")
        AddHandler fail.ExecuteCode, Sub() Throw New InvalidOperationException("failed on purpose")
        Activities.Add(fail)
    End Sub
End Class
