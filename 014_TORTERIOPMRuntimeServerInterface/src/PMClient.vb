Imports System.IO
Imports System.Xml.Serialization
Imports TORTERIO.PM.Runtime.ServerInterface
Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.PM.Runtime.ClientInterface

    ''' <summary>
    ''' Client side of the PM runtime: writes the events that the SqlWFWatcher polls.
    ''' </summary>
    Public Class PMClient

        ''' <summary>
        ''' Asks to abort the open events of this sender (Bereich, SubBereich, senderId; one not yet started
        ''' is ignored), then creates a new Unhandled event running the workflow that PM_EventDefinitions names
        ''' for Bereich/SubBereich (none named: no event). param is stored as XML of its type.
        ''' </summary>
        Public Shared Sub CreateEventAbortExsisting(ByVal ds As TORTERIODataSource, ByVal bereich As String, ByVal subBereich As String, ByVal senderId As Object, ByVal param As Object, ByVal userId As Integer)
            Dim paramType As Object = DBNull.Value
            Dim params As Object = DBNull.Value
            If param IsNot Nothing Then
                Using writer As New StringWriter
                    Call New XmlSerializer(param.GetType).Serialize(writer, param)
                    params = writer.ToString
                End Using
                paramType = param.GetType.AssemblyQualifiedName
            End If
            ds.ExcecuteNonQuery("UPDATE PM_Events SET State = CASE WHEN State = @unhandled THEN @ignore ELSE @abort END WHERE Bereich = @bereich AND SubBereich = @subbereich AND EventSenderId = @sender AND State IN (@unhandled, @started, @persisted, @suspended)",
                ds.GetNewParameter("@unhandled", CInt(WorkflowStates.Unhandled)), ds.GetNewParameter("@ignore", CInt(WorkflowStates.Ignore)),
                ds.GetNewParameter("@abort", CInt(WorkflowStates.RequestAbort)), ds.GetNewParameter("@started", CInt(WorkflowStates.Started)),
                ds.GetNewParameter("@persisted", CInt(WorkflowStates.Persisted)), ds.GetNewParameter("@suspended", CInt(WorkflowStates.Suspended)),
                ds.GetNewParameter("@bereich", bereich), ds.GetNewParameter("@subbereich", subBereich), ds.GetNewParameter("@sender", senderId.ToString))
            ds.ExcecuteNonQuery("INSERT INTO PM_Events (Bereich, SubBereich, EventSenderId, ParamType, Params, WFTypeName, WFXOML, State, CRUID) " &
                "SELECT Bereich, SubBereich, @sender, @paramtype, @params, WFTypeName, WFXOML, @state, @uid FROM PM_EventDefinitions WHERE Bereich = @bereich AND SubBereich = @subbereich",
                ds.GetNewParameter("@sender", senderId.ToString), ds.GetNewParameter("@paramtype", paramType), ds.GetNewParameter("@params", params),
                ds.GetNewParameter("@state", CInt(WorkflowStates.Unhandled)), ds.GetNewParameter("@uid", userId),
                ds.GetNewParameter("@bereich", bereich), ds.GetNewParameter("@subbereich", subBereich))
        End Sub

    End Class

End Namespace
