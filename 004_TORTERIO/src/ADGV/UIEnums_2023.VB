Namespace ADGV
    Public Enum ADGVSortType As Byte
        None = 0
        [ASC] = 1
        [DESC] = 2
    End Enum

    Public Enum ADGVColumnHeaderCellBehavior As Byte
        DisabledHidden = 0
        Disabled = 1
        SortingStandartGlyph = 2
        Sorting = 3
        SortingFiltering = 4
        [Default] = 4
    End Enum

    Public Enum TripleTreeNodeType As Byte
        [Default]
        AllsNode
        EmptysNode
        MSecDateTimeNode
        SecDateTimeNode
        MinDateTimeNode
        HourDateTimeNode
        DayDateTimeNode
        MonthDateTimeNode
        YearDateTimeNode
    End Enum

    Public Enum ADGVFilterMenuDataType As Byte
        [Text] = 0
        Int
        Float
        DateTime
        [Boolean]
    End Enum

    Public Enum ADGVFilterMenuDateTimeGrouping As Byte
        None = 0
        Year = 1
        Month = 2
        Day = 3
        Hour = 4
        Minute = 5
        [Second] = 6
        [Default] = 6
    End Enum

#Region "CONTEXTMENU"
    ''' <summary>
    ''' Responsibility for showing the contextualmenu of tripletree
    ''' </summary>
    Public Enum ADGVFilterType As Byte
        ''' <summary>
        ''' The contextmenu is not triggered
        ''' </summary>
        None = 0

        ''' <summary>
        ''' Trigger Custom Filter
        ''' </summary>
        [Custom]

        ''' <summary>
        ''' Trigger Filterlist
        ''' </summary>
        CheckList
    End Enum

#End Region

    Public Delegate Sub ADGVFilterEventHandler(ByVal sender As Object, ByVal e As ADGVFilterEventArgs)

    Public Delegate Sub SearchToolBarSearchEventHandler(ByVal sender As Object, ByVal e As SearchToolBarSearchEventArgs)

End Namespace
