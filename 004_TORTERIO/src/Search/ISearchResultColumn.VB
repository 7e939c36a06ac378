Namespace Search
''' <summary>
''' Interface für Suchergebniscollektion
''' </summary>
Public Interface ISearchResultColumn

    ''' <summary>
    ''' Gibt den Namen der Collektion an
    ''' </summary>
    Property Name() As String

    ''' <summary>
    ''' Gibt die Bezeichnung der Collektion an, die als Gridcollektionsüberschrift angezeigt wird
    ''' </summary>
    Property DisplayName() As String

    ''' <summary>
    ''' Gibt den Datentyp der Collektion an
    ''' </summary>
    Property DataType() As Type

    ''' <summary>
    ''' Gibt das Format der Collektion an
    ''' </summary>
    Property Format() As String

    ''' <summary>
    ''' Gibt den Standartwert der Collektion an
    ''' </summary>
    Property DefaultValue() As Object

    ''' <summary>
    ''' Gibt an an welcher Stelle die Collektion angezeigt wird
    ''' </summary>
    Property DisplayIndex() As Integer

    ''' <summary>
    ''' Gibt an ob die Collektion sichtbar ist oder nicht
    ''' </summary>
    Property IsVisible() As Boolean

End Interface
End Namespace
