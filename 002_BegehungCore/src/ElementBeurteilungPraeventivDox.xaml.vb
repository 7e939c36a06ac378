'----------------------------------------------------------------
Public Class DoxAssessmentView
  Implements IContent

  '------------------------------------------------------------
  Public Property Element As RundgangBase Implements IContent.Element
    Get

    End Get
    Set(value As RundgangBase)
      ' Without this reset, setting an unsupported element would keep displaying and editing the
      ' last element through stale bindings.
      DataContext = Nothing
      If TypeOf value Is RundgangElement Then
        ' Only the RundgangElement case is bound; the cast cannot fail because the type was
        ' checked just above.
        DataContext = New MainWindowViewModel(CType(value, RundgangElement))
      End If
    End Set
  End Property

End Class
