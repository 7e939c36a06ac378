'----------------------------------------------------------------
Public Class ElementAssessmentB1300View
  Implements IContent

  '------------------------------------------------------------
  Public Property Element As RundgangBase Implements IContent.Element
    Get

    End Get
    Set(value As RundgangBase)
      ' Cleared first, so a value that is not a RundgangElement, Nothing included, leaves the view
      ' unbound instead of on the old element.
      DataContext = Nothing
      If TypeOf value Is RundgangElement Then
        DataContext = New MainWindowViewModel(CType(value, RundgangElement))
      End If
    End Set
  End Property

End Class
