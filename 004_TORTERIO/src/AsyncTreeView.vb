' Shows a folder and its contents as a tree, listing directories on thread-pool threads so that
' the UI thread does not wait on the disk. Setting BaseDir clears the tree and queues a read of
' that folder. Each read lists and sorts subfolders on a worker thread, then BeginInvoke hands the
' TreeInfoArgs to a callback on the UI thread. That callback adds the folder nodes and then the
' filtered file nodes. Expanding a node queues reads for its child folders, so folders are loaded
' one level below what the user has opened. Every node carries a NodeInfo in its Tag, and disk
' paths are rebuilt from mDir plus the node's FullPath.
Imports System.IO
Imports System.Runtime.InteropServices

Public Class AsyncTreeView
    Inherits TORTERIO_TreeView

    Private Const SHGFI_ICON As Integer = &H100
    Private Const SHGFI_SMALLICON As Integer = &H1 ' 'Small icon
    Private Const SHGFI_LARGEICON As Integer = &H0 ' 'Large icon 
    Private Declare Auto Function SHGetFileInfo Lib "shell32.dll" (
        ByVal pszPath As String, ByVal dwFileAttributes As Integer,
        ByRef psfi As SHFILEINFO, ByVal cbFileInfo As Integer,
        ByVal uFlags As Integer) As IntPtr
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Private Structure SHFILEINFO
        Public hIcon As IntPtr ' : handle to the icon that represents the file
        Public iIcon As Integer ' : index of the icon
        Public dwAttributes As Integer ' : SFGAO_ flags
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public szDisplayName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)> Public szTypeName As String
    End Structure

    ''' <summary>
    ''' Carries one read request between threads. Dir and Node are set by the caller, and CallBack
    ''' chooses which UI-thread method finishes the read. DirList is filled by the worker thread
    ''' before the callback runs.
    ''' </summary>
    Private Class TreeInfoArgs
        Public Dir As String, DirList() As String
        Public CallBack As ReadCompleted
        Public Node As TreeNode
        Public Sub New(ByVal pDir As String, ByVal pNode As TreeNode)
            Dir = pDir
            Node = pNode
        End Sub
    End Class

    ''' <summary>
    ''' Tag object for every node. Expanded is True on a folder whose children have already been
    ''' queued for reading, and always True on file nodes so that ReadDir never treats a file as a
    ''' folder. FileName is the full disk path.
    ''' </summary>
    Public Class NodeInfo
        Public FileName As String
        Public [Expanded] As Boolean = False
        Public Sub New(ByVal pExpanded As Boolean)
            [Expanded] = pExpanded
        End Sub
        Public Sub New(pExpanded As Boolean, pFileName As String)
            [Expanded] = pExpanded
            FileName = pFileName
        End Sub
    End Class
    Private nIndex = 0
    ''' <summary>
    ''' After ReadTree this holds the folder above the displayed root, not the root itself. Paths
    ''' are built as mDir plus node.FullPath, and that FullPath begins with the root node's name.
    ''' </summary>
    Private mDir As String = ""
    Private RootNode As TreeNode
    Private pFileFilter As String = ""
    Private pFileInfoFilter As String = ""
    ''' <summary>
    ''' With the default include "*" every file passes, and the default empty exclude splits into
    ''' one empty pattern that matches no non-empty path.
    ''' </summary>
    Private pFilesInclude As String = "*"
    Private pFilesExclude As String = ""

    Private Delegate Sub ReadCompleted(ByVal e As TreeInfoArgs)
    ''' <summary>
    ''' An empty value is ignored. Any other value gets a trailing backslash and reloads the whole
    ''' tree. Because ReadTree then replaces mDir with the parent folder, the getter returns that
    ''' parent rather than the value assigned.
    ''' </summary>
    Public Property BaseDir As String
        Get
            Return mDir
        End Get
        Set(value As String)
            If value <> String.Empty Then
                mDir = value
                If Not mDir.EndsWith("\") Then mDir &= "\"
                ReadTree()
            End If
        End Set
    End Property
    ''' <summary>
    ''' These filter setters do not reload anything; a new value only affects folders whose files
    ''' are read after the change.
    ''' </summary>
    Public Property FileFilter As String
        Get
            Return pFileFilter
        End Get
        Set(value As String)
            pFileFilter = value
        End Set
    End Property
    Public Property FileInfoFilter As String
        Get
            Return pFileInfoFilter
        End Get
        Set(value As String)
            pFileInfoFilter = value
        End Set
    End Property
    Public Property FilesInclude As String
        Get
            Return pFilesInclude
        End Get
        Set(value As String)
            pFilesInclude = value
        End Set
    End Property
    Public Property FilesExclude As String
        Get
            Return pFilesExclude
        End Get
        Set(value As String)
            pFilesExclude = value
        End Set
    End Property

    ''' <summary>
    ''' The first expansion of a folder marks it and queues a read for each child node. Children
    ''' therefore gain their own subfolders, and with them an expand glyph, before the user opens
    ''' them. Later expansions skip this step because of the flag.
    ''' </summary>
    Protected Overrides Sub OnBeforeExpand(e As TreeViewCancelEventArgs)
        Dim n As TreeNode
        MyBase.OnBeforeExpand(e)
        If Not CType(e.Node.Tag, NodeInfo).[Expanded] Then
            CType(e.Node.Tag, NodeInfo).[Expanded] = True
            For Each n In e.Node.Nodes
                ReadDir(n)
            Next
        End If
    End Sub
    ''' <summary>
    ''' For example, BaseDir "C:\Data" gives mDir "C:\Data\"; the root node is named "Data", and
    ''' mDir becomes "C:\". A child "Sub" then has FullPath "Data\Sub", which combines back to
    ''' "C:\Data\Sub". For a UNC share root with no parent, the share name is cut from the path
    ''' instead.
    ''' </summary>
    Private Sub ReadTree()
        Nodes.Clear()
        Dim dir As DirectoryInfo = New DirectoryInfo(mDir)
        If Not dir.Parent Is Nothing Then
            mDir = dir.Parent.FullName
        Else
            If dir.FullName.StartsWith("\\") Then
                mDir = dir.FullName.Replace(IO.Path.DirectorySeparatorChar + dir.Name, "")
            End If
        End If
        RootNode = Nodes.Add(dir.Name)
        RootNode.Tag =
        New NodeInfo(False)
        RootNode.ImageKey = "DirClosed"
        RootNode.SelectedImageKey = "DirClosed"
        Dim e As TreeInfoArgs = New TreeInfoArgs(dir.FullName, RootNode)
        e.CallBack = New ReadCompleted(AddressOf ReadTree_Callback)
        Threading.ThreadPool.QueueUserWorkItem(New System.Threading.WaitCallback(AddressOf Me.ReadDir_ThreadFunction), e)
    End Sub
    ''' <summary>
    ''' Runs on the UI thread. If Nodes.Clear removed this root while the worker was reading, the
    ''' node has no TreeView and the result is dropped. Expand then fires OnBeforeExpand, which
    ''' queues reads of the root's children.
    ''' </summary>
    Private Sub ReadTree_Callback(ByVal e As TreeInfoArgs)
        If Not e.Node.TreeView Is Nothing Then
            ReadDir_Callback(e)
            RootNode.Expand()
        End If
    End Sub
    ''' <summary>
    ''' Nodes that have no tag, and file nodes, whose Expanded is True, are skipped; only folders
    ''' not yet marked are read.
    ''' </summary>
    Private Sub ReadDir(ByVal Node As TreeNode)
        If Not Node.Tag Is Nothing Then
            If Not CType(Node.Tag, NodeInfo).[Expanded] Then
                Dim e As TreeInfoArgs = New TreeInfoArgs(IO.Path.Combine(mDir, Node.FullPath.TrimStart(IO.Path.DirectorySeparatorChar)), Node)
                e.CallBack = New ReadCompleted(AddressOf ReadDir_Callback)
                Threading.ThreadPool.QueueUserWorkItem(New Threading.WaitCallback(AddressOf ReadDir_ThreadFunction), e)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Adds the worker's sorted folder list as closed-folder nodes first, then lists the files on
    ''' the UI thread. As a result, every folder's children appear with subfolders before files.
    ''' </summary>
    Private Sub ReadDir_Callback(ByVal e As TreeInfoArgs)
        If Not e.Node.TreeView Is Nothing Then
            Dim DirCount As Integer = e.DirList.Length
            Dim dirNodes(DirCount - 1) As TreeNode
            For i As Integer = 0 To DirCount - 1
                dirNodes(i) = New TreeNode(IO.Path.GetFileName(e.DirList(i)))
                dirNodes(i).Tag = New NodeInfo(False, e.DirList(i))
                dirNodes(i).ImageKey = "DirClosed"
                dirNodes(i).SelectedImageKey = dirNodes(i).ImageKey
            Next
            e.Node.Nodes.AddRange(dirNodes)
            Try
                ' If listing the files throws, for example because access is denied, the folder
                ' nodes already added stay and no file nodes are added.
                Dim FileList As String() = IO.Directory.GetFiles(IO.Path.Combine(mDir, e.Node.FullPath.TrimStart(IO.Path.DirectorySeparatorChar)))
                Array.Sort(FileList)
                Dim FileCount As Integer = FileList.Length
                Dim fileNodes As List(Of TreeNode) = New List(Of TreeNode)
                Dim Ext As String
                For i As Integer = 0 To FileCount - 1 Step 1
                    ' The extension without its dot is used as the image key, so "report.pdf"
                    ' looks up "pdf" and falls back to "default". An ImageList must be assigned to
                    ' the control before any files are read.
                    Ext = IO.Path.GetExtension(FileList(i)).TrimStart(".")
                    If CheckExtWithUserFilter(FileList(i)) Then
                        If CheckDateiInfo(FileList(i), pFileInfoFilter) Then
                            fileNodes.Add(New TreeNode(IO.Path.GetFileName(FileList(i))))
                            If Me.ImageList.Images.ContainsKey(Ext) Then
                                fileNodes(fileNodes.Count - 1).ImageKey = Ext
                                fileNodes(fileNodes.Count - 1).SelectedImageKey = fileNodes(fileNodes.Count - 1).ImageKey
                            Else
                                fileNodes(fileNodes.Count - 1).ImageKey = "default"
                                fileNodes(fileNodes.Count - 1).SelectedImageKey = fileNodes(fileNodes.Count - 1).ImageKey
                            End If
                            ' Expanded is set to True so that OnBeforeExpand and ReadDir never try
                            ' to list a file as a directory.
                            fileNodes(fileNodes.Count - 1).Tag = New NodeInfo(True, FileList(i))
                        End If
                    End If
                Next
                e.Node.Nodes.AddRange(fileNodes.ToArray)
            Catch ex As Exception

            End Try
        End If
    End Sub
    ''' <summary>
    ''' Runs on a thread-pool thread and touches no nodes. If reading the directory throws, no
    ''' callback is posted, so that node gets no children from this read.
    ''' </summary>
    Private Sub ReadDir_ThreadFunction(ByVal o As Object)
        Dim e As TreeInfoArgs
        Try
            e = CType(o, TreeInfoArgs)
            e.DirList = IO.Directory.GetDirectories(e.Dir)
            Array.Sort(e.DirList)
            ' BeginInvoke moves the callback onto the control's UI thread. This step is required
            ' because nodes may only be changed on that thread.
            Me.BeginInvoke(e.CallBack, New Object() {e})
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Patterns are matched with VB Like against the lowercased full path, so a pattern needs a
    ''' leading "*". For example, with include "*.txt;*.log" and exclude "*old*", "C:\x\Log.TXT"
    ''' passes. "C:\x\old.txt" fails because it also matches an exclude pattern.
    ''' </summary>
    Private Function CheckExt(ByVal filename As String) As Boolean
        Dim includePatterns As String() = pFilesInclude.Split(";"c)
        Dim excludePatterns As String() = pFilesExclude.Split(";"c)
        CheckExt = False
        For i As Integer = 0 To includePatterns.Length - 1
            If filename.ToLower Like includePatterns(i).ToLower Then
                CheckExt = True
                Exit For
            End If
        Next
        If CheckExt Then
            CheckExt = True
            For i As Integer = 0 To excludePatterns.Length - 1
                If filename.ToLower Like excludePatterns(i).ToLower Then
                    CheckExt = False
                    Exit For
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' A file must first pass the include and exclude patterns. If FileFilter is empty, that alone
    ''' decides the result. Otherwise at least one FileFilter pattern must also match the lowercased
    ''' full path.
    ''' </summary>
    Private Function CheckExtWithUserFilter(Filename As String) As Boolean
        If CheckExt(Filename) Then
            If pFileFilter = String.Empty Then
                CheckExtWithUserFilter = True
            Else
                CheckExtWithUserFilter = False
                Dim filterPatterns As String() = pFileFilter.Split(";"c)
                For i As Integer = 0 To filterPatterns.Length - 1
                    If Filename.ToLower Like filterPatterns(i).ToLower Then
                        CheckExtWithUserFilter = True
                        Exit For
                    End If
                Next
            End If
        Else
            Return False
        End If
    End Function

    Private Function CheckFolderName(Foldername As String) As Boolean
        CheckFolderName = False
        Dim filterPatterns As String() = pFileFilter.Split(";"c)
        For i As Integer = 0 To filterPatterns.Length - 1
            If Foldername.ToLower Like filterPatterns(i).ToLower Then
                CheckFolderName = True
                Exit For
            End If
        Next
    End Function

    Private Function CheckDateiInfo(FileName As String, SearchString As String) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Uses the Shell32 COM namespace of the file's folder and looks for the item whose name
    ''' matches case-insensitively. The result is ";" followed by detail columns 9 to 14, each
    ''' ending in ";". It is "" when the folder cannot be opened or no item matches.
    ''' </summary>
    Function GetFileInfo(ByVal FileName As String) As String
        Dim shObj As Shell32.Shell = New Shell32.Shell()
        Dim objFolder As Shell32.Folder = Nothing
        Dim cols As Integer
        Dim finfo As String
        GetFileInfo = ""
        objFolder = shObj.NameSpace(System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(FileName)))
        If objFolder Is Nothing Then Return ""
        For Each objFolderItem As Shell32.FolderItem In objFolder.Items()
            If UCase(System.IO.Path.GetFileName(FileName)) = UCase(objFolderItem.Name) Then
                GetFileInfo = ";"
                For cols = 9 To 14
                    finfo = objFolder.GetDetailsOf(objFolderItem, cols)
                    GetFileInfo &= finfo & ";"
                Next
                Exit For
            End If
        Next

        objFolder = Nothing
    End Function
End Class
