' Stand-in for the Autodesk Revit API (RevitAPIUI.dll), namespaces Autodesk.Revit.UI and Autodesk.Revit.UI.Selection:
' the application with its active document and selection, external commands and posted commands. The host runs a
' posted command once control returns to it (PostedCommands).
Imports Autodesk.Revit.DB

Namespace Autodesk.Revit.UI

    Public Enum Result
        Failed = -1
        Succeeded = 0
        Cancelled = 1
    End Enum

    Public Interface IExternalCommand
        Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result
    End Interface

    Public Class ExternalCommandData
        Public ReadOnly Property Application As UIApplication
        ''' <summary>Host side.</summary>
        Public Sub New(application As UIApplication)
            Me.Application = application
        End Sub
    End Class

    Public Class RevitCommandId
        Public ReadOnly Property Name As String
        Private Sub New(name As String)
            Me.Name = name
        End Sub

        ''' <summary>Nothing for an empty name.</summary>
        Public Shared Function LookupCommandId(name As String) As RevitCommandId
            Return If(String.IsNullOrEmpty(name), Nothing, New RevitCommandId(name))
        End Function
    End Class

    Public Class UIDocument
        Public ReadOnly Property Document As Document
        Public ReadOnly Property Selection As New Selection.Selection
        ''' <summary>Host side.</summary>
        Public Sub New(document As Document)
            Me.Document = document
        End Sub

        ''' <summary>The stand-in draws nothing, so there is nothing to redraw.</summary>
        Public Sub RefreshActiveView()
        End Sub
    End Class

    Public Class UIApplication
        Public ReadOnly Property Application As ApplicationServices.Application
        ''' <summary>Host side: the document shown, and the add-in whose command runs.</summary>
        Public Property ActiveUIDocument As UIDocument
        Public Property ActiveAddInId As AddInId
        ''' <summary>Host side: the posted command waiting for the host to run it.</summary>
        Public ReadOnly Property PostedCommands As New Queue(Of RevitCommandId)

        ''' <summary>Host side.</summary>
        Public Sub New(application As ApplicationServices.Application)
            Me.Application = application
        End Sub

        ''' <summary>Revit runs one posted command at a time: False while one waits.</summary>
        Public Function CanPostCommand(commandId As RevitCommandId) As Boolean
            SyncLock PostedCommands
                Return commandId IsNot Nothing AndAlso PostedCommands.Count = 0
            End SyncLock
        End Function

        Public Sub PostCommand(commandId As RevitCommandId)
            SyncLock PostedCommands
                If Not CanPostCommand(commandId) Then Throw New InvalidOperationException("The command cannot be posted.")
                PostedCommands.Enqueue(commandId)
            End SyncLock
        End Sub
    End Class

    Namespace Selection
        Public Class Selection
            Private m_Ids As New List(Of ElementId)

            Public Function GetElementIds() As ICollection(Of ElementId)
                Return New List(Of ElementId)(m_Ids)
            End Function

            Public Sub SetElementIds(elementIds As ICollection(Of ElementId))
                m_Ids = New List(Of ElementId)(elementIds)
            End Sub
        End Class
    End Namespace
End Namespace
