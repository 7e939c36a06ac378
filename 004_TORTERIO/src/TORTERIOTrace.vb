Imports System.Diagnostics

''' <summary>
''' Very simple trace Listener
''' </summary>
Public Class TORTERIOTraceListener
    Inherits System.Diagnostics.TraceListener

    ''' <summary>
    ''' Both overrides discard the message, so attaching this listener writes nothing.
    ''' </summary>
    Public Overrides Sub Write(message As String)
    End Sub

    Public Overrides Sub WriteLine(message As String)
    End Sub
End Class
Public Class TORTERIOTrace

    Private Shared pListener As TextWriterTraceListener

    ''' <summary>
    ''' The previous listener is closed first so its file is released before a new path is
    ''' opened.
    ''' </summary>
    Public Shared Sub InitListener(Path As String)
        If pListener IsNot Nothing Then
            pListener.Close()
        End If

        pListener = New TextWriterTraceListener(Path)
    End Sub
    ''' <summary>
    ''' Messages sent before InitListener are dropped without notice.
    ''' </summary>
    Public Shared Sub WriteLine(message As String)
        If (pListener IsNot Nothing) Then
            pListener.WriteLine(message)
            ' Flushed per line, so the file holds every line while the program runs.
            pListener.Flush()
        End If
    End Sub

End Class
