Namespace WinForms
  ''' <summary>Raised before a control collapses; Cancel stops it.</summary>
  Public Class CollapsingEventArgs
    Inherits System.ComponentModel.CancelEventArgs
  End Class

  Public Class CollapsedEventArgs
    Inherits EventArgs
  End Class

  ''' <summary>Raised before a control expands; Cancel stops it.</summary>
  Public Class ExpandingEventArgs
    Inherits System.ComponentModel.CancelEventArgs
  End Class

  Public Class ExpandedEventArgs
    Inherits EventArgs
  End Class
End Namespace
