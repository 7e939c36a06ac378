Imports System.IO
Imports System.Xml
Imports System.Threading

''' <summary>
''' One job of the document server, read from and written to a *.job.xml file:
''' <code>
''' &lt;DocJob&gt;
'''   &lt;Action&gt;Copy&lt;/Action&gt;                  Copy, CopySource, Move or Delete (JobActionEnum)
'''   &lt;Src&gt;D:\Docs\a.pdf&lt;/Src&gt;              source (CopySource, Move)
'''   &lt;Dest&gt;D:\Docs\b.pdf&lt;/Dest&gt;            target (Copy, CopySource, Move) or the file to delete (Delete)
'''   &lt;WorkingFile&gt;4711.pdf&lt;/WorkingFile&gt;  Copy: the file placed beside the job file; else the name of the backup in the log folder
'''   &lt;Verify&gt;true&lt;/Verify&gt;               the result is checked and the job log also goes to the verify folder
'''   &lt;Status&gt;Begin&lt;/Status&gt;&lt;Message /&gt;    written by the server (JobStatusEnum)
''' &lt;/DocJob&gt;
''' </code>
''' </summary>
Public Class DocJob

    Private m_JobFileName As String
    Private m_Action As String = String.Empty
    Private m_Src As String = String.Empty
    Private m_Dest As String = String.Empty
    Private m_JobWorkingFileName As String = String.Empty
    Private m_Verify As Boolean = False
    Private m_Status As String = JobStatusEnum.Begin
    Private m_Message As String = String.Empty

    ''' <summary>
    ''' Reads a job file. The watcher reports a file as soon as it is created, so a file that can not be read yet
    ''' is tried again for two seconds; a file that stays unreadable or is no job gives Nothing.
    ''' </summary>
    Public Shared Function FromXML(ByVal fileName As String) As DocJob
        For i As Integer = 1 To 8
            Try
                Dim doc As New XmlDocument
                doc.Load(fileName)
                Dim root As XmlElement = doc.DocumentElement
                If root.Name <> "DocJob" OrElse root.SelectSingleNode("Action") Is Nothing Then Return Nothing
                Dim job As New DocJob
                job.m_JobFileName = Path.GetFileName(fileName)
                job.m_Action = GetText(root, "Action")
                job.m_Src = GetText(root, "Src")
                job.m_Dest = GetText(root, "Dest")
                job.m_JobWorkingFileName = GetText(root, "WorkingFile")
                job.m_Verify = (GetText(root, "Verify").ToLower = "true")
                job.m_Status = GetText(root, "Status")
                job.m_Message = GetText(root, "Message")
                Return job
            Catch ex As IOException
            Catch ex As XmlException
            End Try
            Thread.Sleep(250)
        Next
        Return Nothing
    End Function

    Private Shared Function GetText(ByVal root As XmlElement, ByVal name As String) As String
        Dim node As XmlNode = root.SelectSingleNode(name)
        If node Is Nothing Then Return String.Empty
        Return node.InnerText
    End Function

    ''' <summary>Writes the job with its status to dir\JobFileName.</summary>
    Public Sub ToXML(ByVal dir As String)
        Dim settings As New XmlWriterSettings
        settings.Indent = True
        Using w As XmlWriter = XmlWriter.Create(Path.Combine(dir, m_JobFileName), settings)
            w.WriteStartElement("DocJob")
            w.WriteElementString("Action", m_Action)
            w.WriteElementString("Src", m_Src)
            w.WriteElementString("Dest", m_Dest)
            w.WriteElementString("WorkingFile", m_JobWorkingFileName)
            w.WriteElementString("Verify", m_Verify.ToString.ToLower)
            w.WriteElementString("Status", m_Status)
            w.WriteElementString("Message", m_Message)
            w.WriteEndElement()
        End Using
    End Sub

    ''' <summary>
    ''' Carries out the job. Copy takes the working file from the watch folder. The server has already made the
    ''' backup in the log folder and put the UNC replacement into Src/Dest.
    ''' </summary>
    Public Sub DoJob(ByVal watchDir As String, ByVal logDir As String, ByVal uncReplace As String)
        Dim source As String = m_Src
        Select Case m_Action
            Case JobActionEnum.Copy
                source = Path.Combine(watchDir, m_JobWorkingFileName)
                File.Copy(source, m_Dest, True)
            Case JobActionEnum.CopySource
                File.Copy(m_Src, m_Dest, True)
            Case JobActionEnum.Move
                File.Move(m_Src, m_Dest)
            Case JobActionEnum.Delete
                File.Delete(m_Dest)
            Case Else
                Throw New InvalidOperationException("Unbekannte Aktion: " & m_Action)
        End Select

        If Not m_Verify Then
            SetStatus(JobStatusEnum.Ready, String.Empty)
            Return
        End If

        Dim ok As Boolean
        Select Case m_Action
            Case JobActionEnum.Copy, JobActionEnum.CopySource
                ok = File.Exists(m_Dest) AndAlso New FileInfo(m_Dest).Length = New FileInfo(source).Length
            Case JobActionEnum.Move
                ok = File.Exists(m_Dest) AndAlso Not File.Exists(m_Src)
            Case JobActionEnum.Delete
                ok = Not File.Exists(m_Dest)
        End Select
        If ok Then
            SetStatus(JobStatusEnum.ReadyVerifiyOK, String.Empty)
        Else
            SetStatus(JobStatusEnum.ReadyVerifiyFailed, m_Dest)
        End If
    End Sub

    Public Sub SetStatus(ByVal status As String, ByVal message As String)
        m_Status = status
        m_Message = message
    End Sub

    Public Sub SetSrc(ByVal src As String)
        m_Src = src
    End Sub

    Public Sub SetDest(ByVal dest As String)
        m_Dest = dest
    End Sub

    Public ReadOnly Property Action() As String
        Get
            Return m_Action
        End Get
    End Property

    Public ReadOnly Property Src() As String
        Get
            Return m_Src
        End Get
    End Property

    Public ReadOnly Property Dest() As String
        Get
            Return m_Dest
        End Get
    End Property

    Public ReadOnly Property JobWorkingFileName() As String
        Get
            Return m_JobWorkingFileName
        End Get
    End Property

    Public ReadOnly Property JobFileName() As String
        Get
            Return m_JobFileName
        End Get
    End Property

    Public ReadOnly Property Verify() As Boolean
        Get
            Return m_Verify
        End Get
    End Property

    Public ReadOnly Property Status() As String
        Get
            Return m_Status
        End Get
    End Property

    Public ReadOnly Property Message() As String
        Get
            Return m_Message
        End Get
    End Property

End Class
