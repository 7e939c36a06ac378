''' <summary>
''' Interaction logic for ucEPruef.xaml
''' </summary>
Partial Public Class ucEPruef

    Private m_ViewModel As EPruefViewModel

End Class
