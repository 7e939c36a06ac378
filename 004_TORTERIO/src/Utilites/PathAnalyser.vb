' Splits a Windows path into drive, directory names, base file name and extensions using regular
' expressions. Setting PathAFile is the only input: it reruns the parse, and every other property
' reads back the fields that parse fills. Example: "C:\a\b.tar.gz" gives Drive "C:\", Path
' "C:\a\", FileExtLess "b", Extensions ".tar" and ".gz", and File "b.tar.gz".
Imports System.Text.RegularExpressions

Namespace Utilites
Public Class PathAnalyser
    Private pPath As String
    Private pPathAFile As String
    Private pDirs() As String
    Private pFile As String
    Private pExtensions() As String
    Private pLastExtension As String
    Private pDrive As String

    Public ReadOnly Property LastExtension() As String
        Get
            If pExtensions IsNot Nothing AndAlso pExtensions.Length > 0 Then
                ' Elements keep their leading dot, so this returns ".gz" rather than "gz".
                Return pExtensions(pExtensions.Length - 1)
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Extensions() As String()
        Get
            Return pExtensions
        End Get
    End Property

    Public ReadOnly Property ExtensionsStr() As String
        Get
            If pExtensions IsNot Nothing AndAlso pExtensions.Length > 0 Then
                Dim s As String = ""
                For i As Integer = 0 To pExtensions.Length - 1
                    s = s & pExtensions(i).TrimStart("."c) & "."
                Next
                ' Each part loses its dots and is rejoined with one dot, and the trailing dot left
                ' by the loop is cut, giving "tar.gz".
                Return s.Substring(0, s.Length - 1)
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property File() As String
        Get
            Return pFile & "." & ExtensionsStr
        End Get
    End Property

    Public ReadOnly Property FileExtLess() As String
        Get
            Return pFile
        End Get
    End Property

    Public ReadOnly Property Path() As String
        Get
            ' Nothing when no directory was found, even if a drive was, so "C:\f.txt" has no Path.
            If pDirs IsNot Nothing AndAlso pDirs.Length > 0 Then
                Dim s As String = ""
                For i As Integer = 0 To pDirs.Length - 1
                    s = s & pDirs(i) & "\"
                Next
                Return pDrive & s
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property PathAFileExtLess() As String
        Get
            ' When Path is Nothing, string concatenation treats it as empty and only the file name
            ' remains.
            Return Path & FileExtLess.Replace("\", "")
        End Get
    End Property

    Public ReadOnly Property Drive() As String
        Get
            Return pDrive
        End Get
    End Property

    Public Property PathAFile() As String
        Get
            Return pPathAFile
        End Get
        Set(ByVal value As String)
            pPathAFile = value
            AnalayseString()
        End Set
    End Property

    Private Sub AnalayseString()
        Dim rgxDrive As New Regex("(?<Drive>[A-Za-z]:\\)")
        ' A UNC prefix such as "\\srv\" counts as the drive when no letter drive matches.
        Dim rgxNDrive As New Regex("(?<NDrive>\\\\\w*\\)")
        Dim rgxDirs As New Regex("(?<Dirs>[^\\:]+\\)")
        Dim rgxFile As New Regex("(?<File>\\\w*[.])")
        Dim rgxExtensions As New Regex("(?<Ext>[.][A-Za-z0-9]*)")
        ' Parsing stops at the first exception, so later fields stay Nothing.
        ' Every part is taken anew for every path.
        pFile = Nothing
        pDrive = Nothing
        pDirs = Nothing
        pExtensions = Nothing
        Try
            Dim m As Match = rgxDrive.Match(pPathAFile)
            If m.Success Then
                pDrive = m.Value
            Else
                m = rgxNDrive.Match(pPathAFile)
                If m.Success Then pDrive = m.Value
            End If
            ' Directory matching starts after the drive, and each "name\" segment is stored
            ' without its backslash.
            m = rgxDirs.Match(pPathAFile, If(pDrive Is Nothing, 0, pDrive.Length))
            If m.Success Then
                Dim cs As New System.Collections.Specialized.StringCollection
                Do While m.Success
                    cs.Add(m.Value.Replace("\", ""))
                    m = m.NextMatch
                Loop
                ReDim pDirs(cs.Count - 1)
                cs.CopyTo(pDirs, 0)
            End If
            If pFile Is Nothing Then
                pFile = pPathAFile.Substring(pPathAFile.LastIndexOf("\") + 1, pPathAFile.Length - (pPathAFile.LastIndexOf("\") + 1))
                ' A file name without a dot makes IndexOf return -1 and Substring throw, so pFile
                ' keeps the whole name and the extensions stay Nothing.
                pFile = pFile.Substring(0, pFile.IndexOf("."))
            End If
            ' Extensions are searched only after the last backslash, so dots in directory names
            ' are ignored.
            m = rgxExtensions.Match(pPathAFile, pPathAFile.LastIndexOf("\") + 1)
            If m.Success Then
                Dim cs As New System.Collections.Specialized.StringCollection
                Do While m.Success
                    cs.Add(m.Value.Replace("\", ""))
                    m = m.NextMatch
                Loop
                ReDim pExtensions(cs.Count - 1)
                cs.CopyTo(pExtensions, 0)
            End If
        Catch ex As Exception

        End Try
    End Sub

End Class
End Namespace
