' Shared helpers for identifier validation, pulling the n-th number out of free text, cloning or
' sizing objects through binary serialization, rebinding a DataGridView while keeping its view
' state, and checking loaded assemblies and installed framework versions. No method keeps state
' between calls. ObjectCopy and SizeOfObject use the same BinaryFormatter setup, with the Clone
' streaming context and simple assembly names.
Imports System.Text.RegularExpressions
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports System.Windows.Forms

Namespace Utilites
Public Class M_Utilities

    ''' <summary>
    ''' True only when the whole string fits the pattern: one leading letter, then 1 to 50
    ''' letters, digits or underscores. So the length must be 2 to 51, and Nothing or "" gives
    ''' False.
    ''' </summary>
    Public Shared Function CheckString(Str As String) As Boolean
        Dim pattern As String = "([a-zA-Z])([a-zA-Z0-9_]{1,50})"
        If Str Is Nothing OrElse Str.Length = 0 Then Return False
        Try
            Dim rg As New Regex(pattern, RegexOptions.Singleline)
            Dim m As Match = rg.Match(Str)
            ' Match finds the first occurrence anywhere in the string, so comparing it with the
            ' whole input rejects partial fits: "1abc" matches "abc" and yields False.
            Return Str = m.Value
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the Pos-th (0-based) run of digits, dots and commas, read with Val, or 0 when there
    ''' are fewer runs. Each pass finds the earliest digit at or after Anfang, and the scan counts
    ''' one character past the run, which Val ignores. Example: for "a12b3.5c" with Pos 1, pass 0
    ''' finds "12" and sets Anfang to 5, then pass 1 reads Val("3.5c") = 3.5. Val stops at a comma,
    ''' so "1,5" gives 1.
    ''' </summary>
    Public Shared Function MyVal(ValStr As String, Optional Pos As Integer = 0) As Double
        Dim Pos1 As Long = 0, Pos1Min As Long = 9999999, Wiederholung As Integer = 0, Anfang As Integer = 1
        Dim Ret As Double = 0
        Dim Last As Boolean
        For Wiederholung = 0 To Pos
            Pos1Min = 9999999
            For i As Long = 0 To 9
                Pos1 = InStr(Anfang, ValStr, Str(i).Trim)
                If Pos1 <> 0 Then
                    If Pos1 < Pos1Min Then Pos1Min = Pos1
                End If
            Next i
            If Pos1Min <> 9999999 Then
                Pos1Min = Pos1Min - 1
                If Pos1Min = -1 Then Continue For
                Dim m As Integer = 0
                Last = True
                Do While Last And Pos1Min + m < ValStr.Length
                    If "0123456789.,".Contains(ValStr.Substring(Pos1Min + m, 1)) = False Then Last = False
                    m = m + 1
                Loop
                ' The next pass searches behind this number (InStr is 1-based).
                Anfang = Pos1Min + m + 1
                If Wiederholung = Pos Then
                    Ret = Val(ValStr.Substring(Pos1Min, m))
                    Exit For
                End If
            Else
                Exit For
            End If
        Next
        Return Ret
    End Function


    ''' <summary>
    ''' Makes a deep copy by serializing to memory and deserializing. Any failure, such as a type
    ''' not marked Serializable, returns the argument itself rather than a copy.
    ''' </summary>
    Public Shared Function ObjectCopy(obj As Object) As Object

        Try
            Using mem As New MemoryStream(30000)
                Dim bf As New BinaryFormatter(Nothing, New Runtime.Serialization.StreamingContext(Runtime.Serialization.StreamingContextStates.Clone))
                bf.AssemblyFormat = Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple 'Nur Dll Namen
                bf.Serialize(mem, obj)
                mem.Seek(0, SeekOrigin.Begin)
                obj = bf.Deserialize(mem)
                mem.Close()
            End Using
            Return obj
        Catch ex As Exception
            Return obj
        End Try
    End Function

    ''' <summary>
    ''' Reports the byte length of the binary-serialized form, type metadata included, not the
    ''' in-memory size; Nothing or a serialization failure gives 0.
    ''' </summary>
    Public Shared Function SizeOfObject(obj As Object) As Integer

        If obj Is Nothing Then Return 0

        Dim size As Integer

        Try
            Using mem As New MemoryStream(30000)
                Dim bf As New BinaryFormatter(Nothing, New Runtime.Serialization.StreamingContext(Runtime.Serialization.StreamingContextStates.Clone))
                bf.AssemblyFormat = Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple 'Nur Dll Namen
                bf.Serialize(mem, obj)
                size = mem.Position
            End Using
            Return size
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Rebinds the grid to ds and restores the sort column and direction, the first visible row and
    ''' the selected row from before the rebind. A selected cell overrides a selected row. Only
    ''' indexes above 0 are restored, so row 0 and the -100 marker are skipped.
    ''' </summary>
    Public Shared Sub FillDataGridView(dg As DataGridView, ds As Object)
        Try
            dg.SuspendLayout()
            Dim firstD As Integer = dg.FirstDisplayedScrollingRowIndex
            Dim selRowI As Integer = -100
            If dg.SelectedRows.Count > 0 Then selRowI = dg.SelectedRows(0).Index
            If dg.SelectedCells.Count > 0 Then selRowI = dg.SelectedCells(0).RowIndex
            Dim sortColumn As String = String.Empty
            Dim sortOrd As System.Windows.Forms.SortOrder
            If dg.SortedColumn IsNot Nothing Then
                sortColumn = dg.SortedColumn.Name
                sortOrd = dg.SortOrder
            End If
            dg.DataSource = ds
            ' The sort is reapplied by column name, so the new source needs a column of that name.
            ' Otherwise the call throws, the Catch ends the restore, and ResumeLayout below still
            ' runs.
            If sortColumn <> String.Empty Then dg.Sort(dg.Columns(sortColumn), IIf(sortOrd = SortOrder.Ascending, System.ComponentModel.ListSortDirection.Ascending, System.ComponentModel.ListSortDirection.Descending))
            If dg.Rows.Count > firstD AndAlso firstD > 0 Then dg.FirstDisplayedScrollingRowIndex = firstD
            If dg.Rows.Count > selRowI AndAlso selRowI > 0 Then dg.Rows(selRowI).Selected = True
        Catch ex As Exception

        End Try
        dg.ResumeLayout()
    End Sub

    Public Shared Function IsAssemblyLoaded(Name As String, IgnoreCase As Boolean) As Boolean
        For Each [Assembly] As System.Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies
            Dim Found As String = [Assembly].GetName.Name
            ' Compares simple assembly names, without version or culture; IgnoreCase adds a
            ' lowercase comparison.
            If Found = Name OrElse (IgnoreCase AndAlso Found.ToLower = Name.ToLower) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Scans %WINDIR%\Microsoft.NET\Framework for v* folders in sorted order and takes each kept
    ''' folder's product version from the first marker file present. The result depends on the first
    ''' version whose major and minor match requires. Example: requires "3.5" has Build -1, so any
    ''' matching 3.5 entry passes. Directory and version-string errors reach the caller.
    ''' </summary>
    Public Shared Function CheckFrameworkVersion(requires As String) As Boolean
        Dim dotNETPath As String = IO.Path.Combine(Environment.ExpandEnvironmentVariables("%WINDIR%"), "Microsoft.NET\Framework")
        Dim versions As New List(Of FileVersionInfo)
        Dim versionPaths As String() = IO.Directory.GetDirectories(dotNETPath, "v*")
        Array.Sort(versionPaths)

        For Each versionPath As String In versionPaths
            If versionPath.Substring(0, 2) > "2." Then
                If IO.File.Exists(IO.Path.Combine(versionPath, "mscorwks.dll")) Then
                    versions.Add(FileVersionInfo.GetVersionInfo(IO.Path.Combine(versionPath, "mscorwks.dll")))
                ElseIf IO.File.Exists(IO.Path.Combine(versionPath, "Windows Communication Foundation\Infocard.exe")) Then
                    versions.Add(FileVersionInfo.GetVersionInfo(IO.Path.Combine(versionPath, "Windows Communication Foundation\Infocard.exe")))
                ElseIf IO.File.Exists(IO.Path.Combine(versionPath, "Microsoft.Build.Tasks.v3.5.dll")) Then
                    versions.Add(FileVersionInfo.GetVersionInfo(IO.Path.Combine(versionPath, "Microsoft.Build.Tasks.v3.5.dll")))
                ElseIf IO.File.Exists(IO.Path.Combine(versionPath, "Microsoft.Build.Tasks.v4.0.dll")) Then
                    versions.Add(FileVersionInfo.GetVersionInfo(IO.Path.Combine(versionPath, "Microsoft.Build.Tasks.v4.0.dll")))
                End If
            End If
        Next
        Dim requiresversion As New Version(requires)
        For Each verInfo As FileVersionInfo In versions
            Dim currentversion As New Version(verInfo.ProductVersion)
            If requiresversion.Major = currentversion.Major And requiresversion.Minor = currentversion.Minor Then
                Return currentversion.Build >= requiresversion.Build
            End If
        Next
        Return False

    End Function

End Class
End Namespace
