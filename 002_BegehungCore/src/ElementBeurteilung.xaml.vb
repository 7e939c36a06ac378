''' <summary>Assessment page of an element (ContentFrame /Content/ElementBeurteilung.xaml): defects,
''' checks, rooms and remark through ElementBeurteilungViewModel.</summary>
Public Class ElementBeurteilung
    Implements IContent

    Private m_Element As RundgangBase

    Public Property Element As RundgangBase Implements IContent.Element
        Get
            Return m_Element
        End Get
        Set(value As RundgangBase)
            m_Element = value
            DataContext = If(TypeOf value Is RundgangElement, New ElementBeurteilungViewModel(CType(value, RundgangElement)), Nothing)
        End Set
    End Property
End Class
