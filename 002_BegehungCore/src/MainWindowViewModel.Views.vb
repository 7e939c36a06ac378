''' <summary>
''' What the element pages' xaml binds ({x:Static MainWindowViewModel.CurrentViewModel}, path
''' JobStart) and what they read back (Element).
''' </summary>
Partial Public Class MainWindowViewModel
    Public Shared Property CurrentViewModel As MainWindowViewModel

    Public ReadOnly Property JobStart As MainWindowViewModel
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property Element As RundgangElement
        Get
            Return m_Element
        End Get
    End Property
End Class
