' Revit external command that opens the watch settings dialog through one shared worker object.
' The worker is created on first access and keeps the SynchronizationContext current at that
' moment, so later timer callbacks are posted back to that context.
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

<TransactionAttribute(TransactionMode.Manual)>
<RegenerationAttribute(RegenerationOption.Manual)>
Public Class RKVViewCommands
      Implements IExternalCommand

      Protected Shared m_Working As RKVViewCommandsWorking
      Public Shared ReadOnly Property Working As RKVViewCommandsWorking
            Get
                  If m_Working Is Nothing Then
                        m_Working = New RKVViewCommandsWorking(System.Threading.SynchronizationContext.Current)
                  End If
                  Return m_Working
            End Get
      End Property

      ''' <summary>
      ''' Sets the application before ShowDialog, because the worker's timer and selection code read
      ''' it.
      ''' </summary>
      Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
            Try
                  Working.UiApp = commandData.Application
                  Working.ShowDialog()
                  Return Result.Succeeded
            Catch ex As Exception
                  MsgBox("Fehler!" & vbNewLine & vbNewLine & ex.ToString, vbExclamation)
                  Return Result.Failed
            End Try
      End Function
End Class
