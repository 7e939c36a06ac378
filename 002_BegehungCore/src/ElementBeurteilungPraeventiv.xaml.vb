'----------------------------------------------------------------
Public Class PreventiveAssessmentView
  Implements IContent

  '------------------------------------------------------------
  Public Property Element As RundgangBase Implements IContent.Element
    Get

    End Get
    Set(value As RundgangBase)
      ' Cleared up front, so assigning Nothing or another RundgangBase kind empties every binding
      ' of this view.
      DataContext = Nothing
      If TypeOf value Is RundgangElement Then
        ' A new view model is built on each assignment, so no state carries over from the previous
        ' element.
        DataContext = New MainWindowViewModel(CType(value, RundgangElement))
      End If
    End Set
  End Property

End Class
