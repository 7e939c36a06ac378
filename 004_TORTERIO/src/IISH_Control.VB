Imports TORTERIO.TORTERIO_Theming

''' <summary>
''' Interface für allgemeine Kontrolle
''' </summary>
Friend Interface IISH_Control

#Region "PROPERTIES"
    ''' <summary>
    ''' Gibt das Theme der Kontrolle an
    ''' </summary>
    Property Theme() As TORTERIO_Theme
#End Region

#Region "METHODS"
    ''' <summary>
    ''' Setzt das Design der Kontrolle auf default
    ''' </summary>
    Sub SetDefaultSettings()
#End Region

End Interface
