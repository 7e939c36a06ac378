Imports TORTERIO.ADGV
Imports TORTERIO.TORTERIO_Theming

Namespace WinForms

''' <summary>
''' Event handler for when a control will be collapsed/hiden.
''' </summary>
''' <param name="sender">The event sender.</param>
''' <param name="e">The event arguments.</param>
''' <remarks>The <see cref="System.EventArgs.e.Cancel"/> can cancel the action if it is set to <see cref="True"/>.</remarks>
Public Delegate Sub CollapsingEventHandler(ByVal sender As Object, ByVal e As CollapsingEventArgs)

''' <summary>
''' Event handler for when a control will is hiden.
''' </summary>
''' <param name="sender">The event sender.</param>
''' <param name="e">The event arguments.</param>
Public Delegate Sub CollapsedEventHandler(ByVal sender As Object, ByVal e As CollapsedEventArgs)

''' <summary>
''' Event handler for when a control will be expanded/shown.
''' </summary>
''' <param name="sender">The event sender.</param>
''' <param name="e">The event arguments.</param>
''' <remarks>The <see cref="System.EventArgs.e.Cancel"/> can cancel the action if it is set to <see cref="True"/>.</remarks>
Public Delegate Sub ExpandingEventHandler(ByVal sender As Object, ByVal e As ExpandingEventArgs)

''' <summary>
''' Event handler for when a control will is shown.
''' </summary>
''' <param name="sender">The event sender.</param>
''' <param name="e">The event arguments.</param>
Public Delegate Sub ExpandedEventHandler(ByVal sender As Object, ByVal e As ExpandedEventArgs)

End Namespace
