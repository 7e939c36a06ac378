Imports System.Data

Namespace Search
''' <summary>
''' Interface für eine List an Suchergebnissen
''' </summary>
Public Interface ISearchResultList

    ''' <summary>
    ''' Gibt den Ausführungszeitpunkt der Suche an
    ''' </summary>
    ReadOnly Property TimeStamp() As DateTime

    ''' <summary>
    ''' Gib die Anzahl der Ergebnisse an
    ''' </summary>
    ReadOnly Property Count() As Integer

    ''' <summary>
    ''' Gibt die Spalte für ein Suchergebnis an
    ''' </summary>
    ReadOnly Property Columns() As List(Of ISearchResultColumn)

    ''' <summary>
    ''' Gibt die einzelnen Ergebnisse als List an
    ''' </summary>
    ReadOnly Property Result() As IEnumerable(Of ISearchResultEntry)

    ''' <summary>
    ''' Gets the list of search results where each ResultEntry is converted into a single <c>DataRow</c>.
    ''' <para>For a more advanced view object which supports more parameters, see: <seealso cref="TORTERIO.Search.LinqBindableListView{T}"/></para>
    ''' </summary>
    Function GetBindableView() As DataView

#Region "Methode"

    ''' <summary>
    ''' Fügt eine Einzelne Suchergebniszeile hinzu
    ''' </summary>
    ''' <param name="entry">Einzelnes Suchergebnis</param>
    Sub AddResultEntry(ByVal entry As ISearchResultEntry)

    ''' <summary>
    ''' Fügt eine einzelne Suchergebniszeile an einem bestimmten Index ein
    ''' </summary>
    ''' <param name="entry">Einzelnes Suchergebnis</param>
    ''' <param name="Index">Position an die das Suchergebnis eingefügt wird</param>
    Sub InsertResultEntry(ByVal entry As ISearchResultEntry, ByVal Index As Integer)

#End Region

End Interface
End Namespace
