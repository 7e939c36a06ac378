''' <summary>
''' Explicit values keep the numbers fixed if members are reordered.
''' </summary>
Public Enum Sources
    Alle = 0
    RKVView = 1
    RKV = 2
    ACAD = 3
    REVIT = 4
    RevitView = 5
End Enum

Public Enum Commands
    ''' <summary>
    ''' No command restriction (009 asks for the events of every command with it).
    ''' </summary>
    None = -1
    All = 0
    ''' <summary>
    ''' Brackets are needed because Select is a VB keyword.
    ''' </summary>
    [Select] = 1
    DeSelect = 2
End Enum
