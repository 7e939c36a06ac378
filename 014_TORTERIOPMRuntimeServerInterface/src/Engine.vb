''' <summary>
''' Two integer-backed enums give each workflow state and each critical-section level a fixed
''' numeric code.
''' </summary>
Public Enum WorkflowStates As Integer
    Unhandled = 10                  ' Unbehandelt
    Started = 20                    ' gestartet
    Persisted = 30                  ' gespeichert
    Completed = 40                  ' beendet
    Aborted = 50                     ' abgebrochen
    Suspended = 60                    ' Angehalten
    Terminated = 70                  ' Abgebrochen
    ''' <summary>
    ''' Request codes sit in the 200 range, apart from the 10 to 70 state codes.
    ''' </summary>
    RequestAbort = 200              ' Abbruch angefordert
    RequestSuspend = 210            ' Anhalten angefordert
    RequestResume = 220             ' Fortsetzen angefordert
    LoaderException = 300
    Ignore = 900
End Enum

Public Enum CriticalSections As Integer
    ''' <summary>
    ''' Zero means no critical section; the numbered sections use multiples of ten.
    ''' </summary>
    NonCriticalSection = 0
    CriticalSection1 = 10
    CriticalSection2 = 20
    CriticalSection3 = 30
End Enum
