'----------------------------------------------------------------
Public Class RoomAreaAssessmentView
  Implements IContent

  '------------------------------------------------------------
  Public Property Element As RundgangBase Implements IContent.Element
    Get

    End Get
    Set(value As RundgangBase)
      ' Emptying DataContext first means any value that fails the type test shows nothing rather
      ' than the previous element.
      DataContext = Nothing
      If TypeOf value Is RundgangElement Then
        ' Each assignment wraps the element in its own MainWindowViewModel instance.
        DataContext = New MainWindowViewModel(CType(value, RundgangElement))
      End If
    End Set
  End Property

End Class
