Namespace Search
''' <summary>
''' Interface für eine Suchergebniszeile
''' </summary>
Public Interface ISearchResultEntry

    ''' <summary>
    ''' Gibt die Id des Suchergebnisses an
    ''' </summary>
    Readonly Property Id() As Guid

    ''' <summary>
    ''' Gibt die Daten der Zeile an
    ''' </summary>
    Readonly Property Data() As Object

    ''' <summary>
    ''' Wert für die Spalte eines Suchergebnisses (in Abhängigkeit vom Datentyp)
    ''' </summary>
    ''' <param name="ColumnName">Collektion des Wertes</param>
    ''' <returns>Wert des genannten Suchergebnisses</returns>
    Function GetValue(ByVal ColumnName As String) As Object

    ''' <summary>
    ''' Wert für die Spalte eines Suchergebnisses (in Abhängigkeit vom Datentyp)
    ''' <para>Let properties! Use this method if you already have the strongly binded column property from ISearchResultList.Columns</para>
    ''' </summary>
    ''' <param name="Column">Column</param>
    ''' <returns>Wert des genannten Suchergebnisses</returns>
    Function GetValue(ByVal Column As ISearchResultColumn) As Object

    ''' <summary>
    ''' Gets all associated elements of the search result entry.
    ''' </summary>
    ''' <value>The associated elements.</value>
    ReadOnly Property AssociatedElements As IEnumerable(Of IAttachedBase)
End Interface
End Namespace
