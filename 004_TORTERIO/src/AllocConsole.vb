' Opens a Win32 console for the process and sends .NET Console output to it. ShowConsole allocates
' the console, wraps the standard output handle in a write-only FileStream, and installs an
' auto-flushing writer using code page 437 as Console.Out.
Imports System
Imports Microsoft.Win32.SafeHandles
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text


Public Class AllocConsole
    Const STD_OUTPUT_HANDLE As Integer = -11
    Const MY_CODE_PAGE As Integer = 437
    <DllImportAttribute("kernel32.dll", EntryPoint:="GetStdHandle", CharSet:=CharSet.Auto, SetLastError:=True,
        CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function GetStdHandle(nStdHandle As Integer) As IntPtr
    End Function

    <DllImportAttribute("kernel32.dll", EntryPoint:="AllocConsole", CharSet:=CharSet.Auto, SetLastError:=True,
        CallingConvention:=CallingConvention.StdCall)>
    Private Shared Function AllocConsole() As Integer
    End Function

    Public Shared Sub ShowConsole()
        AllocConsole()
        Dim stdHandle As IntPtr = GetStdHandle(STD_OUTPUT_HANDLE)
        ' Passing True makes the SafeFileHandle own the handle, so releasing it closes the console
        ' output handle.
        Dim consoleHandle As SafeFileHandle = New SafeFileHandle(stdHandle, True)
        Dim outputStream As FileStream = New FileStream(consoleHandle, FileAccess.Write)
        Dim consoleEncoding As Encoding = System.Text.Encoding.GetEncoding(MY_CODE_PAGE)
        Dim standardOutput As StreamWriter = New StreamWriter(outputStream, consoleEncoding)
        ' Without AutoFlush, text written through Console would stay in the writer's buffer until
        ' it filled.
        standardOutput.AutoFlush = True
        Console.SetOut(standardOutput)
    End Sub

End Class
