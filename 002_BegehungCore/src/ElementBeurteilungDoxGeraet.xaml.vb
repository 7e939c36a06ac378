'----------------------------------------------------------------
Public Class ElementBeurteilungDoxGeraet
  Implements IContent

  '------------------------------------------------------------
  Public Property Element As RundgangBase Implements IContent.Element
    Get

    End Get
    Set(value As RundgangBase)
      ' Resetting before the check keeps a previously shown element from staying bound when an
      ' unsupported value is assigned.
      DataContext = Nothing
      ' TypeOf returns False for Nothing, so only a real RundgangElement gets a view model.
      If TypeOf value Is RundgangElement Then
        DataContext = New MainWindowViewModel(CType(value, RundgangElement))
      End If
    End Set
  End Property

End Class
