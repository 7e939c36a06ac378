''' <summary>Page of a DOX element (ContentFrame /Content/ElementBeurteilungEPruef.xaml): bound to its MainWindowViewModel.</summary>
Public Class ElementBeurteilungEPruef
    Implements IContent

    Public Property Element As RundgangBase Implements IContent.Element
        Get
            Return If(DataContext Is Nothing, Nothing, CType(DataContext, MainWindowViewModel).Element)
        End Get
        Set(value As RundgangBase)
            DataContext = If(TypeOf value Is RundgangElement, New MainWindowViewModel(CType(value, RundgangElement)), Nothing)
        End Set
    End Property
End Class
