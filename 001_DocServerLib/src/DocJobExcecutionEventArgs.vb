''' <summary>Event data of DocServer.JobAction: the job and what happened to it.</summary>
Public Class DocJobExcecutionEventArgs
    Inherits EventArgs

    Private m_Job As DocJob
    Private m_Excecution As JobExcecutionEnum

    Public Sub New(ByVal job As DocJob, ByVal excecution As JobExcecutionEnum)
        m_Job = job
        m_Excecution = excecution
    End Sub

    Public ReadOnly Property Job() As DocJob
        Get
            Return m_Job
        End Get
    End Property

    Public ReadOnly Property Excecution() As JobExcecutionEnum
        Get
            Return m_Excecution
        End Get
    End Property

End Class
