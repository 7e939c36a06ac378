''' <summary>
''' Interface for objects that can create a copy of themselves.
''' </summary>
Public Interface ICopyAble

    Function Copy() As Object

End Interface

''' <summary>
''' Interface for objects that can save and restore their state.
''' </summary>
Public Interface IMementoCapable

    Function CreateMemento() As Properties

    Sub SetMemento(ByVal memento As Properties)

End Interface

''' <summary>
''' Interface for objects that track creating and changing user, time and computer.
''' </summary>
Public Interface IObjectSyncInfo

    Property AEUser() As String
    Property AEDateTime() As String
    Property AEComputer() As String
    Property CreateUser() As String
    Property CreateDateTime() As String
    Property CreateComputer() As String
    Property AEComment() As String

    Sub SetCreateInfo()
    Sub SetAEInfo()
    Sub SetAEComment(ByVal Comment As String)
    Sub SuspendAE()
    Sub ResumeAE()

End Interface

''' <summary>
''' Event handler for property value changes.
''' </summary>
''' <param name="sender">The event sender.</param>
''' <param name="e">The event arguments.</param>
Public Delegate Sub PropertyChangedEventHandler(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
