'----------------------------------------------------------------
Public Class SafetyEvaluationView
  Implements IContent

  '------------------------------------------------------------
  Public Property Element As RundgangBase Implements IContent.Element
    Get

    End Get
    Set(value As RundgangBase)
      ' Clearing first keeps the old element from staying bound when Nothing or another
      ' RundgangBase kind is assigned.
      DataContext = Nothing
      If TypeOf value Is RundgangElement Then
        ' Only a RundgangElement is bound, each time through a newly created view model.
        DataContext = New MainWindowViewModel(CType(value, RundgangElement))
      End If
    End Set
  End Property

End Class
