Public Enum SearchTypeEnum
    ''' <summary>
    ''' Der Suchbegriff ist ein Text mit Platzhaltern
    ''' </summary>
    WildChar
    ''' <summary>
    ''' Der Suchbegriff ist ein dedizierter Interval
    ''' </summary>
    Dedicated
    ''' <summary>
    ''' Der Suchbegriff ist ein Eintrag einer LOV-Liste
    ''' </summary>
    ''' <remarks>Die LOV-Liste kann beim <see cref="ISearchParameter"/> als <i>LookupValues</i> hinterlegt werden.</remarks>
    Lookup
    ''' <summary>
    ''' Der Suchbegriff ist mit <see langword="nichts"/> also <see langword="DB-Null"/> zu vergleichen.
    ''' </summary>
    NonText = 4
    ''' <summary>
    ''' Der Suchbegriff ist ein Boolscher Wert.
    ''' </summary>
    Bool
End Enum
