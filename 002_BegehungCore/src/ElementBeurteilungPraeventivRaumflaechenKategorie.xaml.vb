'----------------------------------------------------------------
Public Class RoomAreaCategoryAssessmentView
  Implements IContent

  '------------------------------------------------------------
  Public Property Element As RundgangBase Implements IContent.Element
    Get

    End Get
    Set(value As RundgangBase)
      ' Set to Nothing before the test so that Nothing or a non-RundgangElement value leaves the
      ' view without any bound data.
      DataContext = Nothing
      If TypeOf value Is RundgangElement Then
        ' A new view model per assignment, so nothing is shared between elements.
        DataContext = New MainWindowViewModel(CType(value, RundgangElement))
      End If
    End Set
  End Property

End Class
