Imports DocServerLib

''' <summary>
''' Starts the document server the way its service does: DocServerExample watchDir logDir verifyDir [seconds].
''' Prints every JobAction and stops after the given seconds, or on Enter.
''' </summary>
Module Program

    Sub Main(ByVal args() As String)
        If args.Length < 3 Then
            Console.WriteLine("DocServerExample watchDir logDir verifyDir [seconds]")
            Return
        End If
        Dim server As New DocServer
        AddHandler server.JobAction, AddressOf JobAction
        server.Start(args(0), args(1), args(2))
        Console.WriteLine("Dokumenten Server läuft: " & args(0))
        If args.Length > 3 Then
            Threading.Thread.Sleep(CInt(args(3)) * 1000)
        Else
            Console.ReadLine()
        End If
        server.Stop()
        Console.WriteLine("Dokumenten Server gestoppt.")
    End Sub

    Private Sub JobAction(ByVal sender As Object, ByVal e As DocJobExcecutionEventArgs)
        Dim job As DocJob = e.Job
        Console.WriteLine(e.Excecution.ToString & ": " & job.JobFileName & " " & job.Action & " " & job.Status & " " & job.Message)
    End Sub

End Module
