' Shared file-system helpers for joining path parts, reading a fixed range of shell detail columns
' for one file, and probing whether a folder can be read or written. The probes swallow every
' exception and report failure as False.
Namespace Utilites
Public Class FileUtility

    Public Shared Function Combine(ParamArray Path() As String)
        Dim Retval As String = String.Empty
        ' Folds left with Path.Combine from an empty start, so Combine("C:\", "a", "b.txt") gives
        ' "C:\a\b.txt"; a rooted later part replaces what came before.
        For Each Part In Path
            Retval = IO.Path.Combine(Retval, Part)
        Next
        Return Retval
    End Function

    Public Shared Function GetFileInfo(ByVal FileName As String)
        'Create a Shell object
        Dim objShell = New Shell32.Shell()
        GetFileInfo = ""
        'Create a Shell folder object
        Dim folder As Shell32.Folder = objShell.NameSpace(IO.Path.GetDirectoryName(FileName))
        If folder Is Nothing Then
            System.Runtime.InteropServices.Marshal.ReleaseComObject(objShell)
            Return ""
        End If
        For Each folderItem As Shell32.FolderItem In folder.Items()
            ' Names are compared case-insensitively. The result is "" when the folder cannot be
            ' opened or no item matches; otherwise it is ";" followed by detail columns 9 to 14,
            ' each ending in ";".
            If UCase(IO.Path.GetFileName(FileName)) = UCase(folderItem.Name) Then
                GetFileInfo = ";"
                For i As Integer = 9 To 14
                    GetFileInfo = GetFileInfo & folder.GetDetailsOf(folderItem, i) & ";"
                Next
                Exit For
            End If
        Next
        System.Runtime.InteropServices.Marshal.ReleaseComObject(folder)
        System.Runtime.InteropServices.Marshal.ReleaseComObject(objShell)

        folder = Nothing
        objShell = Nothing
    End Function


    <System.Diagnostics.DebuggerNonUserCode()>
    Public Shared Function FolderReadAccess(Folder As String) As Boolean
        Try
            Dim FileNames() As String = IO.Directory.GetFiles(Folder)
            ' An empty folder gives False, because readability is proven only by opening its first
            ' file.
            If FileNames IsNot Nothing AndAlso FileNames.Length > 0 Then
                Using MyFileStream As New IO.FileStream(FileNames(0), IO.FileMode.Open, IO.FileAccess.Read)
                    Dim size As Long = MyFileStream.Length
                End Using
                Return True
            End If
        Catch ex As Exception

        End Try
        Return False
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Shared Function FolderReadWriteAccess(Folder As String) As Boolean
        Dim Temp As String = System.Guid.NewGuid.ToString.Substring(0, 10) & ".tmp"
        Dim FullPath As String = IO.Path.Combine(Folder, Temp)
        Dim Ret As Boolean = False
        Try
            Using sw As System.IO.StreamWriter = System.IO.File.CreateText(FullPath)
                sw.WriteLine("test")
            End Using
            Ret = True
        Catch ex As Exception

        End Try
        ' The delete runs even when writing failed, and its errors are ignored.
        Try
            System.IO.File.Delete(FullPath)
        Catch ex As Exception

        End Try
        Return Ret
    End Function

End Class
End Namespace
