' Revit command that applies the newest pending select or deselect event once, without the timer.
' It hands its transaction and the application to the shared worker. The worker commits only when
' events exist, and Finally disposes the transaction either way, so an uncommitted transaction is
' rolled back.
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

<TransactionAttribute(TransactionMode.Manual)>
<RegenerationAttribute(RegenerationOption.Manual)>
Public Class RKVViewSelect
      Implements IExternalCommand

      Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim res As Result = Result.Failed
            Dim trans As Transaction = Nothing

            Try
                  trans = New Transaction(commandData.Application.ActiveUIDocument.Document, "RKVVIEWCOMB")
                  trans.Start()
                  RKVViewCommands.Working.UiApp = commandData.Application
                  RKVViewCommands.Working.RunSelectDeSelectButton(trans)
                  res = Result.Succeeded
            Catch ex As Exception
                  MsgBox("Fehler beim Selektieren aus dem RKVView!" & vbNewLine & ex.ToString, vbExclamation)
            Finally
                  If trans IsNot Nothing Then trans.Dispose()
            End Try

            Return res
      End Function
End Class
