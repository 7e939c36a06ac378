' Declares Win32 functions that set or read DPI awareness for the process or the current thread.
Namespace Win32API
Public Class DPIAware

    ''' <summary>
    ''' The values match the Windows PROCESS_DPI_AWARENESS enumeration passed to
    ''' SetProcessDpiAwareness.
    ''' </summary>
    Public Enum PROCESS_DPI_AWARENESS
        PROCESS_DPI_UNAWARE = 0
        PROCESS_SYSTEM_DPI_AWARE = 1
        PROCESS_PER_MONITOR_DPI_AWARE = 2
    End Enum

    Private Declare Function SetThreadDpiAwarenessContext Lib "user32" (ByVal handle As Integer) As Integer
    Public Declare Function GetThreadDpiAwarenessContext Lib "user32" () As Integer

    Public Declare Function SetProcessDpiAwareness Lib "Shcore" (ByVal mode As PROCESS_DPI_AWARENESS) As Integer
    ''' <summary>
    ''' Marks the process as system DPI aware and returns True on success.
    ''' </summary>
    Public Declare Function SetProcessDPIAware Lib "user32" () As Boolean

    Public Shared Function SetThreadDpiAwarenessContextInt(ByVal mode As PROCESS_DPI_AWARENESS) As Integer
    End Function

End Class
End Namespace
