' Stand-in for the Windows Shell COM library ("Microsoft Shell Controls And Automation",
' Interop.Shell32): Shell.NameSpace, Folder.Items and Folder.GetDetailsOf over this machine's
' file system. Detail columns 0-8 (name, size, type, modified, created, accessed, attributes,
' status, owner) come from the file; the document-summary columns (9 and up) are empty here.
Imports System.IO

Namespace Shell32

    Public Class Shell
        Public Function [NameSpace](vDir As Object) As Folder
            Dim path As String = Convert.ToString(vDir)
            If Not Directory.Exists(path) Then Return Nothing
            Return New Folder(path)
        End Function
    End Class

    Public Class Folder
        Private ReadOnly m_Path As String

        Friend Sub New(path As String)
            m_Path = path
        End Sub

        Public ReadOnly Property Title As String
            Get
                Return System.IO.Path.GetFileName(m_Path)
            End Get
        End Property

        Public Function Items() As FolderItems
            Dim list As New FolderItems()
            For Each entry In New DirectoryInfo(m_Path).GetFileSystemInfos()
                list.Add(New FolderItem(entry))
            Next
            Return list
        End Function

        Public Function GetDetailsOf(vItem As Object, iColumn As Integer) As String
            Dim item = TryCast(vItem, FolderItem)
            If item Is Nothing Then Return String.Empty
            Dim info = item.Info
            Select Case iColumn
                Case 0 : Return info.Name
                Case 1 : Return If(TypeOf info Is FileInfo, (DirectCast(info, FileInfo).Length \ 1024 + 1).ToString() & " KB", String.Empty)
                Case 2 : Return If(TypeOf info Is FileInfo, info.Extension.TrimStart("."c).ToUpperInvariant() & "-Datei", "Dateiordner")
                Case 3 : Return info.LastWriteTime.ToString("g")
                Case 4 : Return info.CreationTime.ToString("g")
                Case 5 : Return info.LastAccessTime.ToString("g")
                Case 6 : Return If((info.Attributes And FileAttributes.ReadOnly) <> 0, "R", "") & If((info.Attributes And FileAttributes.Hidden) <> 0, "H", "")
                Case 8 : Return Environment.UserName
                Case Else : Return String.Empty
            End Select
        End Function
    End Class

    Public Class FolderItems
        Inherits List(Of FolderItem)
    End Class

    Public Class FolderItem
        Friend ReadOnly Info As FileSystemInfo

        Friend Sub New(info As FileSystemInfo)
            Me.Info = info
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Info.Name
            End Get
        End Property

        Public ReadOnly Property Path As String
            Get
                Return Info.FullName
            End Get
        End Property
    End Class

End Namespace
