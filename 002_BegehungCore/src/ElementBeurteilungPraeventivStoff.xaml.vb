'----------------------------------------------------------------
Public Class SubstanceAssessmentView
  Implements IContent

  '------------------------------------------------------------
  Public Property Element As RundgangBase Implements IContent.Element
    Get

    End Get
    Set(value As RundgangBase)
      ' Reset first so switching to a RundgangBase that is not a RundgangElement drops bindings to
      ' the prior element.
      DataContext = Nothing
      If TypeOf value Is RundgangElement Then
        ' The checked cast hands the element to a fresh MainWindowViewModel each time.
        DataContext = New MainWindowViewModel(CType(value, RundgangElement))
      End If
    End Set
  End Property

End Class
