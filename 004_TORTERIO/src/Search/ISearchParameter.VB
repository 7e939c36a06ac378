Namespace Search
''' <summary>
''' Interface für die Parameter einer Suche
''' </summary>
Public Interface ISearchParameter

    ''' <summary>
    ''' Gibt den Namen des Suchparameters an
    ''' </summary>
    Property Name() As String

    ''' <summary>
    ''' Gibt die Bezeichnung an, die in der Suchparameteransicht benutzt wird
    ''' </summary>
    Property DisplayName() As String

    ''' <summary>
    ''' Gibt die Beschreibung des Suchparameters an
    ''' </summary>
    Property Description() As String

    ''' <summary>
    ''' Gibt den SQL_Namen des Suchparameters an
    ''' </summary>
    Property SQLName() As String

    ''' <summary>
    ''' Gibt den Datentyp des Suchparameters an
    ''' </summary>
    Property DataType() As Type

    ''' <summary>
    ''' Gibt den Standartwert des Suchparameters an
    ''' </summary>
    Property DefaultValue() As Object

    ''' <summary>
    ''' Gibt die Lookup Werte an
    ''' </summary>
    ReadOnly Property LookupValues() As List(Of KeyValuePair(Of Object, Object))

    ''' <summary>
    ''' Gibt den Wert des Suchparameters an
    ''' </summary>
    Property Value() As Object

    ''' <summary>
    ''' Gibt an ob die Validierung der Suchbegriffe der Groß- und Kleinschreibung entspricht
    ''' </summary>
    Property CaseSensitive() As Boolean

    ''' <summary>
    ''' Gibt an ob der Wert ein Inhalt aus dem Usersystem entspricht
    ''' </summary>
    Property Datax() As Dataxs

    ''' <summary>
    ''' Der Suchparameter ist Pflicht
    ''' </summary>
    Property IsEssential() As Boolean

    ''' <summary>
    ''' Gibt an ob der Vergleich einzelner Wert mit einer Auswahlliste negiert sein kann
    ''' </summary>
    Property IsInvertible() As Boolean

    ''' <summary>
    ''' Gibt an der Vergleich einzelner Werte aus einer Auswahlliste negiert ist
    ''' </summary>
    Property IsInverted() As Boolean

    ''' <summary>
    ''' Gibt an wie der Suchparameter mit anderen Parametern verbunden ist
    ''' </summary>
    Property IsOrConnected() As Boolean

    ''' <summary>
    ''' Gibt an, ob der Parameter <c>Wert</c> leer ist.
    ''' </summary>
    ReadOnly Property IsEmpty() As Boolean

    ''' <summary>
    ''' Gibt den Array-/SQL- Operanden des Suchparameters an
    ''' </summary>
    Property SQLOperand() As Operand

    ''' <summary>
    ''' Gibt den minimalen Wert des Suchparameters an
    ''' </summary>
    Property MinValue() As Object

    ''' <summary>
    ''' Gibt den maximalen Wert des Suchparameters an
    ''' </summary>
    Property MaxValue() As Object

    ''' <summary>
    ''' Gibt die Suchart des Suchparameters an
    ''' </summary>
    Property SearchType() As SearchTypeEnum

    ''' <summary>
    ''' Erstellt ein Klon des Suchparameters
    ''' </summary>
    Function Copy() As ISearchParameter

    ''' <summary>
    ''' Gibt den SQL-Operanten des Suchparameters als String zurück
    ''' </summary>
    Function GetSqlOperand() As String

    Enum Dataxs
        ''' <summary>
        ''' Der Parameter wird als <b>Firma</b> (kleinschreibung) ausgegeben.
        ''' </summary>
        ''' <remarks>Der zugehörige datax-Ausdruck ist <code><:Firma></code></remarks>
        Firma
        ''' <summary>
        ''' Der Parameter wird als <b>Personalnummer</b> ausgegeben.
        ''' </summary>
        ''' <remarks>Der zugehörige datax-Ausdruck ist <code><:PNR></code></remarks>
        PNR
        ''' <summary>
        ''' Der Parameter wird als <b>Benutzername</b> ausgegeben.
        ''' </summary>
        ''' <remarks>Der zugehörige datax-Ausdruck ist <code><:UID></code></remarks>
        UID
        ''' <summary>
        ''' Der Parameter wird als <b>Text</b> (kleinschreibung) ausgegeben.
        ''' </summary>
        ''' <remarks>Der zugehörige datax-Ausdruck ist <code><:Text></code></remarks>
        Text
        ''' <summary>
        ''' Der Parameter wird als <b>Jahr</b> ausgegeben.
        ''' </summary>
        ''' <remarks>Der zugehörige datax-Ausdruck ist <code><:Year></code></remarks>
        Year
        ''' <summary>
        ''' Der Parameter wird als <b>System Zeit</b> ausgegeben.
        ''' </summary>
        ''' <remarks>Der zugehörige datax-Ausdruck ist <code><:Now></code></remarks>
        Now
        ''' <summary>
        ''' Der Parameter wird als <b>Datum</b> ausgegeben.
        ''' </summary>
        ''' <remarks>Der zugehörige datax-Ausdruck ist <code><:Datum></code></remarks>
        Datum
    End Enum

    Enum Operand
        ''' <summary>
        ''' Der Vergleichoperand <c>Like</c>
        ''' </summary>
        [Like]
        ''' <summary>
        ''' Der Vergleichoperand <c>Equals</c>
        ''' </summary>
        [Equals]
        ''' <summary>
        ''' Der Vergleichoperand <c>Unequaled</c>
        ''' </summary>
        Unequaled
        ''' <summary>
        ''' Der Vergleichoperand <c>Greater</c>
        ''' </summary>
        Greater
        ''' <summary>
        ''' Der Vergleichoperand <c>GreaterEquals</c>
        ''' </summary>
        GreaterEquals
        ''' <summary>
        ''' Der Vergleichoperand <c>Smaller</c>
        ''' </summary>
        Smaller
        ''' <summary>
        ''' Der Vergleichoperand <c>SmallerEquals</c>
        ''' </summary>
        SmallerEquals
        ''' <summary>
        ''' Der Vergleichoperand <c>In</c>
        ''' </summary>
        [In]
        ''' <summary>
        ''' Der Vergleichoperand <c>Between</c>
        ''' </summary>
        [Between]
    End Enum

End Interface
End Namespace
