''' <summary>
''' Event handler for session value changes of the active user session.
''' </summary>
''' <param name="sender">The event sender.</param>
''' <param name="e">The event arguments.</param>
Public Delegate Sub SessionValueChangedEventHandler(ByVal sender As Object, ByVal e As SessionValueChangedEventArgs)
