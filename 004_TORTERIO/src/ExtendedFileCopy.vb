Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' Lists a folder tree as StrukturElement entries with mapped target paths, flags targets at or
''' above PathLength, and copies the entries on a BackgroundWorker.
''' </summary>
Public Class ExtendedFileCopy

    ''' <summary>
    ''' OccursWarenn eine Datei kopiert wurde
    ''' </summary>
    ''' <param name="element">Referenz auf das hinzugefügte Element</param>
    Public Event FileCopied(element As StrukturElement)
    ''' <summary>
    ''' Occurs wenn das Kopieren abgeschlossen ist
    ''' </summary>
    ''' <param name="canceld">True,wenn das kopieren abgebrochen wurde.</param>
    Public Event CopyFinished(canceld As Boolean)

    Private m_Elements As List(Of StrukturElement) = New List(Of StrukturElement)()
    Private m_ConflictedElements As New DataTable()
    Private m_OrigStartPath As String = String.Empty
    Private m_NewStartPath As String = String.Empty
    ''' <summary>
    ''' Total size of all listed files in MB, reset at the start of every CheckFolderStructure.
    ''' </summary>
    Private m_FileSize As Double

    Private WithEvents m_bwCopy As New System.ComponentModel.BackgroundWorker


    Public Property CopiedSize As Double
    Public Property Overwrite As Boolean = True
    ''' <summary>
    ''' A target path of this length or longer counts as a conflict, so with 260 a path of exactly
    ''' 260 characters is flagged.
    ''' </summary>
    Public Property PathLength As Integer = 260

    ''' <summary>
    ''' Wert in MB
    ''' </summary>
    ''' <returns></returns>
    Public Property FileSize As Double
        Get
            Return m_FileSize
        End Get
        Set(value As Double)
            m_FileSize = value
        End Set
    End Property

    ''' <summary>
    ''' Liste mit Elementen, welche bei der pfadlängenprüfung gefunden wurden.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property ConflictedElements() As DataTable
        Get
            Return m_ConflictedElements
        End Get
    End Property
    ''' <summary>
    ''' All elements in the list
    ''' </summary>
    ''' <returns></returns>
    Public Property Elements() As List(Of StrukturElement)
        Get
            Return m_Elements
        End Get
        Set(value As List(Of StrukturElement))
            m_Elements = value
        End Set
    End Property
    ''' <summary>
    ''' Original start path
    ''' </summary>
    ''' <returns></returns>
    Public Property OrigStartPath() As String
        Get
            Return m_OrigStartPath
        End Get
        Set(value As String)
            m_OrigStartPath = value
        End Set
    End Property
    ''' <summary>
    ''' New start path
    ''' </summary>
    ''' <returns></returns>
    Public Property NewStartPath() As String
        Get
            Return m_NewStartPath
        End Get
        Set(value As String)
            m_NewStartPath = value
        End Set
    End Property

    Public Sub New()
        ' Both flags are required: ReportProgress and CancelAsync throw InvalidOperationException
        ' when they are off.
        m_bwCopy.WorkerReportsProgress = True
        m_bwCopy.WorkerSupportsCancellation = True
        ' The columns must exist before AddConfilctedRow fills rows by column name.
        CreateDataTable()
    End Sub

    ''' <summary>
    ''' Checks the folder structure and calculates the new path.
    ''' </summary>
    ''' <param name="origStartFolder">original start folder.</param>
    ''' <param name="newStartFolder">new start folder.</param>
    ''' <returns>true, wenn no error occured</returns>
    Public Overloads Function CheckFolderStructure(origStartFolder As String, newStartFolder As String) As Boolean
        ' Returns False on a missing folder, on an exception, or when any path conflicts; the
        ' element list still holds the scan.
        CheckFolderStructure = False
        Try
            If (Directory.Exists(origStartFolder)) Then
                Dim rootInfo As DirectoryInfo
                rootInfo = New DirectoryInfo(origStartFolder)


                '###############################
                'Clear all variables
                m_Elements.Clear()
                m_ConflictedElements.Rows.Clear()
                ' The start paths must be stored before ReadDirectory, which maps every path by
                ' replacing m_OrigStartPath with m_NewStartPath.
                m_OrigStartPath = origStartFolder
                m_NewStartPath = newStartFolder
                m_FileSize = 0

                'Start reading directories
                ReadDirectory(rootInfo)

                'No conflict occured
                If m_ConflictedElements.Rows.Count = 0 Then
                    ' Only rows from this scan count, because the table was emptied above.
                    CheckFolderStructure = True
                End If

            Else
                MsgBox("Der Ordner """ + origStartFolder + """ existiert nicht!", MsgBoxStyle.Exclamation)
            End If
        Catch ex As Exception
            MsgBox("Fehler beim prüfen der Struktur!" & vbNewLine & ex.ToString, MsgBoxStyle.Exclamation)
        End Try
    End Function

    ''' <summary>
    ''' Checks if the pathlength of the new path is greater than the given pathlength.
    ''' </summary>
    ''' <returns>Wahr falls alle Pfade kleiner sind als die gegebene Länege.</returns>
    Public Function CheckPathlength() As Boolean
        CheckPathlength = False
        Try
            ' DataTable.Clear removes all rows but keeps the columns, so the conflicts are rebuilt
            ' from the current elements.
            ConflictedElements.Clear()
            'Get all ellements wich conflicts with the given pathlength
            For Each element In m_Elements
                ' The comparison uses >=, the same rule as ReadDirectory.
                If element.NewPathLength >= Me.PathLength Then
                    AddConfilctedRow(element)
                End If
            Next

            If ConflictedElements.Rows.Count = 0 Then
                CheckPathlength = True
            End If
        Catch ex As Exception
            MsgBox("Fehler beim Prüfen der Pfadlänge!" & vbNewLine & ex.ToString, MsgBoxStyle.Exclamation)
        End Try
    End Function

    ''' <summary>
    ''' Creates a shortcut
    ''' </summary>
    ''' <param name="targetPath">the target path and folder.</param>
    ''' <param name="shortcutFolder">The foldername of the shortcut.</param>
    ''' <param name="workDirectory">The working directory of the shortcut.</param>
    Public Shared Function CreateShortcut(targetPath As String, shortcutFolder As String, shortcutName As String,
                                          workDirectory As String) As Boolean
        CreateShortcut = False
        Try
            ' Late binding to the Windows Script Host shell object; its members are resolved at
            ' run time.
            Dim shell As Object = CreateObject("WScript.Shell")
            ' Example: folder D:\Links and name Tool give D:\Links\Tool.lnk.
            Dim shortcut As Object = shell.CreateShortcut(shortcutFolder + "\" + shortcutName + ".lnk")

            'Set the shortcut properties
            shortcut.TargetPath = targetPath
            ' 1 opens the target in a normal window.
            shortcut.WindowStyle = 1
            ' ",0" selects the first icon inside the target file.
            shortcut.IconLocation = targetPath + ",0"
            shortcut.WorkingDirectory = workDirectory
            shortcut.Save()
            CreateShortcut = True
        Catch ex As Exception
            MsgBox("Fehler beim erstellen der Verknüpfung!" & vbNewLine & ex.ToString, MsgBoxStyle.Exclamation)
        End Try
    End Function

    Private Sub CreateDataTable()
        Try
            m_ConflictedElements.Columns.Add("length", GetType(Integer))
            m_ConflictedElements.Columns.Add("source", GetType(String))
            m_ConflictedElements.Columns.Add("destination", GetType(String))
            m_ConflictedElements.Columns.Add("strukturElement", GetType(StrukturElement))
        Catch ex As Exception
            MsgBox("Fehler beim erstellen der Tabelle!" & vbNewLine & ex.ToString, MsgBoxStyle.Exclamation)
        End Try
    End Sub
    ''' <summary>
    ''' Kopiert die Struktur.
    ''' </summary>
    Public Sub CopyStructur()
        Try
            ' Reset for each run; within this class nothing else writes CopiedSize.
            CopiedSize = 0 'Bsize as zero
            ' RunWorkerAsync throws InvalidOperationException while a copy is still running; the
            ' catch below shows it.
            m_bwCopy.RunWorkerAsync()
        Catch ex As Exception
            MsgBox("Fehler beim kopieren der Daten!" & vbNewLine & ex.ToString, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Erstellt und Added eine neue Row zur Fehlerdatentabelle.
    ''' </summary>
    ''' <param name="strukturElement">Referenz auf das Element, welches den Fehler verursacht.</param>
    Private Sub AddConfilctedRow(strukturElement As StrukturElement)
        Try
            ' The new row has the table's columns but belongs to the table only after Rows.Add.
            Dim newRow As DataRow = m_ConflictedElements.NewRow()
            newRow.Item("length") = strukturElement.NewPathLength
            newRow.Item("source") = strukturElement.OriginalPath
            newRow.Item("destination") = strukturElement.NewPath
            ' The element reference lets a caller reach the element from the row.
            newRow.Item("strukturElement") = strukturElement
            m_ConflictedElements.Rows.Add(newRow)
        Catch ex As Exception
            'Nothing, just catching error
        End Try
    End Sub

    ''' <summary>
    ''' Renames a path
    ''' </summary>
    ''' <param name="source">The old Path parts.</param>
    ''' <param name="destination">The new path part.</param>
    Public Sub RenamePath(source As String, destination As String, Optional checkPath As Boolean = False)
        Try
            For Each elment In m_Elements
                ' Replace changes every occurrence of source in the path. Example: source
                ' D:\Ziel\Lang and destination D:\Ziel\L turn D:\Ziel\Lang\a.txt into
                ' D:\Ziel\L\a.txt.
                elment.NewPath = elment.NewPath.Replace(source, destination)

                'Rename the Origin, if the Element is a directory
                If elment.IsDirectory Then
                    ' The move on disk uses source and destination as full paths, not the
                    ' element's own paths.
                    If Directory.Exists(source) Then
                        Directory.Move(source, destination)
                        For Each movedElement In m_Elements
                            movedElement.OriginalPath = movedElement.OriginalPath.Replace(source, destination)
                        Next
                    End If
                ElseIf File.Exists(source) Then
                    File.Move(source, destination)
                End If
            Next
            '###############################
            'Check, ob noch immer ein Konflikt vorliegt
            If checkPath Then
                CheckPathlength()
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Reads all given folders and its files.
    ''' </summary>
    ''' <param name="dir">Directory to read.</param>
    Private Sub ReadDirectory(ByVal dir As DirectoryInfo)
        ' The listed exceptions skip only this folder's own entries; GetDirectories below lies
        ' outside this try.
        Try
            Dim newPath As String
            Dim strukturElement As StrukturElement
            ' GetFiles runs first, so a folder whose files cannot be listed is not added as an
            ' element either.
            Dim files() As FileInfo = dir.GetFiles("*.*")

            'Create new path
            newPath = dir.FullName.Replace(m_OrigStartPath, m_NewStartPath)
            strukturElement = New StrukturElement(dir.FullName, newPath, True)
            ' The folder is added before its files and subfolders, so the list stays parent-first
            ' and DoWork creates each folder before copying into it.
            m_Elements.Add(strukturElement)
            If strukturElement.NewPathLength >= Me.PathLength Then
                AddConfilctedRow(strukturElement)
            End If

            'Alle Dateien Prüfen
            For Each fileInfo In files
                newPath = fileInfo.FullName.Replace(m_OrigStartPath, m_NewStartPath)
                strukturElement = New StrukturElement(fileInfo.FullName, newPath, False)
                ' Bytes to MB, for example 5,242,880 bytes give 5.0.
                strukturElement.FileSize = fileInfo.Length / 1024 / 1024
                'Total size of all files
                m_FileSize += strukturElement.FileSize
                m_Elements.Add(strukturElement)
                If strukturElement.NewPathLength >= Me.PathLength Then
                    AddConfilctedRow(strukturElement)
                End If
            Next
        Catch ex As UnauthorizedAccessException
        Catch ex As DirectoryNotFoundException
        Catch ex As PathTooLongException
        Catch ex As FileNotFoundException
        End Try

        'Recurse into subdirectories of this directory.
        Dim subdirs() As DirectoryInfo = dir.GetDirectories
        ' Each subtree is scanned in its own try, so one failing subfolder does not stop its
        ' siblings.
        For Each subdir In subdirs
            Try
                ReadDirectory(subdir)
            Catch ex As UnauthorizedAccessException
            Catch ex As DirectoryNotFoundException
            Catch ex As PathTooLongException
            Catch ex As FileNotFoundException
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Überschreibt die vorhandenen Elemente.
    ''' </summary>
    ''' <param name="elements">List mit Referenzen auf die neuen Elemente.</param>
    Public Sub SetElments(elements As List(Of StrukturElement))
        ' Keeps the reference to the passed list, so later changes to that list show up here.
        m_Elements = elements
    End Sub

    ''' <summary>
    ''' Bricht den Kopiervorgang ab.
    ''' </summary>
    Public Sub CancelCopy()
        ' This only requests cancellation; DoWork checks the request before each element.
        m_bwCopy.CancelAsync()
    End Sub

#Region " BackgroundWorker "
    Private Sub m_bwCopy_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles m_bwCopy.DoWork
        Try
            Dim errorText As String = String.Empty
            For Each element In m_Elements
                ' The Finally reports every element: failed ones and the one seen when cancelling,
                ' which is not copied.
                Try
                    ' The check runs once per element, so a file already being copied finishes
                    ' first.
                    If m_bwCopy.CancellationPending Then
                        Exit For
                    End If
                    If element.IsDirectory Then
                        If Not Directory.Exists(element.NewPath) Then
                            'create the directory
                            Directory.CreateDirectory(element.NewPath)
                        End If
                    Else
                        ' With Overwrite off, existing targets are skipped, since File.Copy
                        ' without overwrite throws IOException.
                        If Overwrite Then
                            File.Copy(element.OriginalPath, element.NewPath, Overwrite)
                        Else
                            If Not File.Exists(element.NewPath) Then
                                File.Copy(element.OriginalPath, element.NewPath, Overwrite)
                            End If
                        End If
                    End If
                Catch ex As UnauthorizedAccessException
                    ' An access error ends the whole run; other errors are collected and the loop
                    ' continues.
                    errorText += ex.ToString() & vbNewLine
                    '    Abort
                    Exit For
                Catch ex As Exception
                    errorText += ex.ToString() & vbNewLine
                Finally
                    'Report the progress
                    m_bwCopy.ReportProgress(0, element)
                End Try
            Next
            ' All collected errors are shown together in a single message after the loop.
            If Not errorText = String.Empty Then
                MsgBox("Fehler beim Kopieren der Daten!" & vbNewLine & errorText, MsgBoxStyle.Exclamation)
                m_bwCopy.CancelAsync()
            End If
        Catch ex As Exception
            MsgBox("Fehler beim Kopieren der Daten!" & vbNewLine & ex.ToString, MsgBoxStyle.Exclamation)
            m_bwCopy.CancelAsync()
        End Try
        e.Cancel = m_bwCopy.CancellationPending
    End Sub

    Private Sub m_bwCopy_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles m_bwCopy.ProgressChanged
        ' ProgressChanged runs on the thread that started the worker, so when CopyStructur is
        ' called from the UI thread, FileCopied handlers can update controls.
        RaiseEvent FileCopied(DirectCast(e.UserState, StrukturElement))
    End Sub

    Private Sub m_bwCopy_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles m_bwCopy.RunWorkerCompleted
        RaiseEvent CopyFinished(e.Cancelled)
    End Sub

#End Region


End Class

''' <summary>
''' Struktur Element, welcher aus dem Originalen Pfad und einem Neuen
''' Pfad besteht. So kann man leichter vergleiche herstellen.
''' </summary>
<DebuggerDisplay("Laenge = {NewPathLength} - Path = {NewPath}")>
Public Class StrukturElement

    ''' <summary>
    ''' New Path.
    ''' </summary>
    ''' <returns></returns>
    Public Property NewPath As String
    ''' <summary>
    ''' Original path.
    ''' </summary>
    ''' <returns></returns>
    Public Property OriginalPath As String
    ''' <summary>
    ''' Ist wahr falls das element ein Ordner ist.
    ''' </summary>
    ''' <returns></returns>
    Public Property IsDirectory As Boolean
    ''' <summary>
    ''' Return the new Path length.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property NewPathLength As Integer
        Get
            ' Throws NullReferenceException while NewPath is Nothing, as after the parameterless
            ' constructor.
            Return NewPath.Length
        End Get
    End Property

    ''' <summary>
    ''' size of the file
    ''' </summary>
    ''' <returns></returns>
    Public Property FileSize As Double

    Public Sub New()

    End Sub
    Public Sub New(origonalPath As String, newPath As String)
        Me.OriginalPath = origonalPath
        Me.NewPath = newPath
    End Sub

    Public Sub New(origonalPath As String, newPath As String, isDirectory As Boolean)
        Me.OriginalPath = origonalPath
        Me.NewPath = newPath
        Me.IsDirectory = isDirectory
    End Sub
End Class
