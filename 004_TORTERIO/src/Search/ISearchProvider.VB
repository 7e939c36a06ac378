Imports System.Drawing
Imports System.Xml.Serialization

Namespace Search

''' <summary>
''' Interface für allgemeine Suchklassen
''' </summary>
Public Interface ISearchProvider

    ''' <summary>
    ''' Gibt die Id der Suche an
    ''' </summary>
    Readonly Property Id() As Guid

    ''' <summary>
    ''' Gibt den Namen der Suchklasse an
    ''' </summary>
    Readonly Property Name() As String

    ''' <summary>
    ''' Gibt die Bezeichnung der Suchklasse an, die in der Suchparameteransicht benutzt wird
    ''' </summary>
    Readonly Property DisplayName() As String

    ''' <summary>
    ''' Gibt die Kategory der Suchklasse an (Wird als übergeordneter Knoten im Suchfenster benutzt)
    ''' </summary>
    Readonly Property Category() As String

    ''' <summary>
    ''' Gibt die Beschreibung der Suchklasse an
    ''' </summary>
    Readonly Property Description() As String

    ''' <summary>
    ''' Gibt die Suchparameter, die eine Suche definieren, an
    ''' </summary>
    ReadOnly Property Parameters() As List(Of ISearchParameter)

    ''' <summary>
    ''' Gibt den Namen des Plugins an, das die Familie zu Verfügung stellt
    ''' </summary>
    ReadOnly Property PluginName() As String

    ''' <summary>
    ''' Gibt das Icon des Plugins an, das die Familie zu Verfügung stellt
    ''' </summary>
    ReadOnly Property PluginIcon() As Bitmap

    ''' <summary>
    ''' Gibt die anzzeigenden Daten der Suchklasse an
    ''' </summary>
    ReadOnly Property DisplayText() As String

    ''' <summary>
    ''' Eigenschaftsname nach dem nach Erzeugungsdatum als Sortierkriterium gesorten werden kann.
    ''' </summary>
    ReadOnly Property SortDateColumn As String

    ''' <summary>
    ''' Partner-Projekt-Proposal Number, VM-Nummer - <i>Result Id Property Column Name</i>
    ''' </summary>
    ReadOnly Property ItemIDColumn As String

    ''' <summary>
    ''' <i>Result Tooltip Property Column Name</i>
    ''' </summary>
    ReadOnly Property ItemTitleColumn As String

    ''' <summary>
    ''' Modulfarbe für die Ergebnistabelle der Suche.<br/>
    ''' Modulfarbe: <b>(Hintergrundfarbe)</b>
    ''' </summary>
    ReadOnly Property ModulColor As System.Windows.Media.Color

#Region "Dynamic Plan Properties"
    ''' <summary>
    ''' Gibt an, ob für diese Suche ein Highlighting im Plan ein- bzw. Ausgeschaltet werden kann.
    ''' </summary>
    ReadOnly Property IsPlanHighlightEnabled As Boolean
    ''' <summary>
    ''' Gibt an, ob für diese Suche ein Highlighting von assoziierten Elemente im Plan ein- bzw. Ausgeschaltet werden kann.
    ''' </summary>
    ReadOnly Property IsPlanHighlightingIncludeDependentElementsEnabled As Boolean

    ''' <summary>
    ''' Gibt an, ob ein Highlighting im Plan aktiv oder ausgeschaltet ist.<br/>
    ''' Wird nur beachtet, wenn <see cref="IsPlanHighlightEnabled"/> den Wert <see langword="True"/> hat.
    ''' </summary>
    Property EnablePlanHighlighting As Boolean
    ''' <summary>
    ''' Gibt an, ob ein Highlighting von assoziierten Elemente im Plan aktiv oder ausgeschaltet ist.<br/>
    ''' Wird nur beachtet, wenn <see cref="IsPlanHighlightingIncludeDependentElementsEnabled"/> den Wert <see langword="True"/> hat.
    ''' </summary>
    Property PlanHighlightingIncludeDependentElements As Boolean
#End Region

#Region "Methoden"

    ''' <summary>
    ''' Führt die Suche durch und gibt das Ergebnis zurück
    ''' </summary>
    ''' <param name="Parameter">Suchparameter, die die Suche definieren</param>
    ''' <returns>Gibt das Ergebnis zurück</returns>
    Function Search(ByVal Parameter As List(Of ISearchParameter)) As ISearchResultList

    ''' <summary>
    ''' Prüft ob der Suchstring dem Searchpattern inklusive von Suchparametern entspricht und gibt zurück um welche Quelle es sich handelt, sowie die einzelnen Parameter zurück.
    ''' </summary>
    ''' <param name="searchString">Suchstring nach dem Muster "Source|Param1=Wert1|Param2>Wert2&Wert3"</param>
    ''' <returns>Eine Kollektion die den Namen der Quelle und dessen Einzelteile zurückgibt oder <c>null</c> wenn der String nicht den Kriterien einer Suche entspricht.</returns>
    Function SearchStringMatchesSearchPattern(ByVal searchString As String) As KeyValuePair(Of String, String())

#End Region
End Interface
End Namespace
