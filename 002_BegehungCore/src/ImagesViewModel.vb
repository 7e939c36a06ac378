' Loads, adds, deletes and shows the images stored for a Rundgang ID or an
' element-history/Pruefung ID, exposing them to a bound view as a DataView sorted by NAME, with
' Prism commands. Each key setter and each constructor calls LoadData, which picks one key by a
' fixed precedence and replaces Images. InsertImage writes new images under a matching precedence.
' The camera command starts the camera and arms a one-second, self-restarting timer that watches
' the Camera Roll folder, imports each new photo, moves it into a dated backup folder and posts a
' reload back to the captured synchronization context. CameraProcess and the last browsed folder
' are shared by every instance.
Imports System.Data
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Drawing
Imports System.IO
Imports System.Timers
Imports System.Windows.Forms
Imports Microsoft.Practices.Prism.Commands
Imports System.Threading

Public Class ImagesViewModel
    Implements INotifyPropertyChanged

#Region "Instanzvariablen"
    ''' <summary>
    ''' Guid.Empty marks a key as unset; LoadData and InsertImage skip every empty key.
    ''' </summary>
    Private m_ElementHistID As Guid = Guid.Empty
    Private m_AbschnittID As Guid
    Private m_RundgangID As Guid = Guid.Empty
    Private m_PruefungID As Guid = Guid.Empty
#End Region

    Public Property PruefungID() As Guid
        Get
            Return m_PruefungID
        End Get
        Set(ByVal value As Guid)
            m_PruefungID = value
            ' Setting a key reloads at once, so a caller that sets two keys triggers two loads,
            ' and the result comes from whichever non-empty key ranks highest in LoadData.
            LoadData()
            RaiseCanExecuteChanged()
            OnPropertyChanged("PruefungID")
        End Set
    End Property

    Public Property ElementHistID() As Guid
        Get
            Return m_ElementHistID
        End Get
        Set(ByVal value As Guid)
            m_ElementHistID = value
            LoadData()
            RaiseCanExecuteChanged()
            OnPropertyChanged("ElementHistID")
        End Set
    End Property

    Public Property AbschnittID() As Guid
        Get
            Return m_AbschnittID
        End Get
        Set(ByVal value As Guid)
            m_AbschnittID = value
            LoadData()
            RaiseCanExecuteChanged()
            OnPropertyChanged("AbschnittID")
        End Set
    End Property

    Public Property RundgangID() As Guid
        Get
            Return m_RundgangID
        End Get
        Set(ByVal value As Guid)
            m_RundgangID = value
            LoadData()
            RaiseCanExecuteChanged()
            OnPropertyChanged("RundgangID")
        End Set
    End Property
    ''' <summary>
    ''' Declared WithEvents so the ListChanged handler at the end of the class follows the view;
    ''' assigning a new view moves that handler to it.
    ''' </summary>
    Private WithEvents m_Images As DataView
    Public Property Images() As DataView
        Get
            Return m_Images
        End Get
        Set(ByVal value As DataView)
            m_Images = value
            OnPropertyChanged("Images")
        End Set
    End Property

    Private m_SelectedImage As DataRowView
    Public Property SelectedImage() As DataRowView
        Get
            Return m_SelectedImage
        End Get
        Set(ByVal value As DataRowView)
            m_SelectedImage = value
            ' Delete and show are enabled only while a row is selected, so both commands must
            ' re-query CanExecute on every selection change.
            Me.CommandDeleteImage.RaiseCanExecuteChanged()
            Me.CommandShowImage.RaiseCanExecuteChanged()
            OnPropertyChanged("SelectedImage")
        End Set
    End Property

    ''' <summary>
    ''' Shared, so the folder last used in the add dialog is remembered across all instances for the
    ''' life of the process; it starts as Nothing, which VB's comparison with String.Empty treats as
    ''' empty.
    ''' </summary>
    Private Shared m_LastImagePath As String
    Private m_Element As RundgangBase
    Public Sub New(ByVal Element As RundgangBase)
        MyBase.New()
        m_Element = Element
        LoadData()
    End Sub
    Public Sub New(ByVal guid As Guid, IsRundgang As Boolean)
        MyBase.New()
        If IsRundgang Then
            RundgangID = guid
        Else
            AbschnittID = guid
        End If
    End Sub
    ''' <summary>
    ''' Worked order: ElementHistID is set first and loads by it, then PruefungID loads again;
    ''' because PruefungID outranks ElementHistID in LoadData, the final Images come from PruefungID
    ''' whenever it is non-empty.
    ''' </summary>
    Public Sub New(ByVal ElementID As Guid, PruefungID As Guid)
        MyBase.New()
        Me.ElementHistID = ElementID
        Me.PruefungID = PruefungID
    End Sub

    ''' <summary>
    ''' m_Element is assigned before the keys, so both loads triggered by the setters already take
    ''' the element branch of LoadData.
    ''' </summary>
    Public Sub New(ByVal ElementID As Guid, PruefungID As Guid, Element As RundgangBase)
        MyBase.New()
        m_Element = Element
        Me.ElementHistID = ElementID
        Me.PruefungID = PruefungID
    End Sub

#Region "Methoden"
    ''' <summary>
    ''' Without an element the precedence is RundgangID, then PruefungID, then ElementHistID; a
    ''' Rundgang element uses its RgId, and a RundgangElement uses PruefungID if set, otherwise its
    ''' ElemHistId. If no branch applies, Images keeps its previous value, which is Nothing on a
    ''' fresh instance.
    ''' </summary>
    Public Sub LoadData()
        If m_Element Is Nothing Then
            If RundgangID <> Guid.Empty Then
                Images = DBLayer.SelectImagesByRG_ID(DBLayer.DataSource, RundgangID).DefaultView
            Else
                If PruefungID <> Guid.Empty Then
                    Images = DBLayer.SelectImagesByElementHistId(DBLayer.DataSource, PruefungID).DefaultView
                Else
                    If ElementHistID <> Guid.Empty Then
                        Images = DBLayer.SelectImagesByElementHistId(DBLayer.DataSource, ElementHistID).DefaultView
                    End If
                End If
            End If
        Else
            If TypeOf m_Element Is Rundgang Then
                Images = DBLayer.SelectImagesByRG_ID(DBLayer.DataSource, m_Element.RgId).DefaultView
            ElseIf TypeOf m_Element Is RundgangElement Then
                If PruefungID <> Guid.Empty Then
                    Images = DBLayer.SelectImagesByElementHistId(DBLayer.DataSource, PruefungID).DefaultView
                Else
                    Images = DBLayer.SelectImagesByElementHistId(DBLayer.DataSource, DirectCast(m_Element, RundgangElement).ElemHistId).DefaultView
                End If
            End If
        End If
        ' The sort and the RowChanged hook are applied to whatever table the current view wraps,
        ' so an edit to a loaded row is written back through OnImageRowChanged.
        If Images IsNot Nothing Then
            Images.Sort = "NAME"
            AddHandler Images.Table.RowChanged, AddressOf OnImageRowChanged

        End If
    End Sub

    ''' <summary>
    ''' Only the BEMERKUNG column of the changed row is persisted, keyed by its ID column; any
    ''' exception from the write is caught and dropped.
    ''' </summary>
    Private Sub OnImageRowChanged(sender As Object, e As DataRowChangeEventArgs)
        Try
            DBLayer.UpdateImageBemerkung(DBLayer.DataSource, DirectCast(e.Row("ID"), Guid), e.Row("BEMERKUNG").ToString)

        Catch ex As Exception

        End Try
    End Sub
    '-------------------
    Private m_CommandAddImage As New DelegateCommand(Of Object)(AddressOf OnAddImage)
    Public ReadOnly Property CommandAddImage() As DelegateCommand(Of Object)
        Get
            Return m_CommandAddImage
        End Get
    End Property

    ''' <summary>
    ''' Several files can be picked; each one is inserted in turn, and a single LoadData afterwards
    ''' refreshes the list.
    ''' </summary>
    Sub OnAddImage(ByVal param As Object)
        Dim ofd As New OpenFileDialog()
        ofd.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyPictures
        ofd.Multiselect = True
        ' The dialog falls back to the pictures folder when no folder has been remembered yet or
        ' the remembered one no longer exists.
        If m_LastImagePath <> String.Empty AndAlso Directory.Exists(m_LastImagePath) Then
            ofd.InitialDirectory = m_LastImagePath
        End If
        If ofd.ShowDialog() = DialogResult.OK Then
            For Each file In ofd.FileNames
                ' The directory of the dialog's FileName is kept for the next time the dialog
                ' opens, in any instance.
                m_LastImagePath = Path.GetDirectoryName(ofd.FileName)
                InsertImage(file)
            Next
            LoadData()
        End If
    End Sub

    ''' <summary>
    ''' Uses the same precedence as LoadData, so the new row shows up in the next load of the same
    ''' key.
    ''' </summary>
    Private Sub InsertImage(FileName As String)
        If m_Element Is Nothing Then
            If RundgangID <> Guid.Empty Then
                DBLayer.InsertImageByRG_ID(DBLayer.DataSource, FileName, RundgangID)

            Else
                If PruefungID <> Guid.Empty AndAlso ElementHistID <> Guid.Empty Then
                    DBLayer.InsertImageByElementHistId(DBLayer.DataSource, FileName, PruefungID, ElementHistID)
                Else
                    ' This branch is reached only when RundgangID is empty, so the second ID
                    ' passed here and in the branch below is Guid.Empty.
                    If PruefungID <> Guid.Empty Then
                        DBLayer.InsertImageByElementHistId(DBLayer.DataSource, FileName, PruefungID, RundgangID)
                    Else
                        If ElementHistID <> Guid.Empty Then
                            DBLayer.InsertImageByElementHistId(DBLayer.DataSource, FileName, ElementHistID, RundgangID)
                        End If
                    End If
                End If
            End If
        Else
            ' With an element, its RgId is passed as the second ID of element images, whichever
            ' first ID is used.
            If TypeOf m_Element Is Rundgang Then
                DBLayer.InsertImageByRG_ID(DBLayer.DataSource, FileName, m_Element.RgId)
            ElseIf TypeOf m_Element Is RundgangElement Then
                If PruefungID <> Guid.Empty Then
                    DBLayer.InsertImageByElementHistId(DBLayer.DataSource, FileName, PruefungID, m_Element.RgId)
                Else
                    DBLayer.InsertImageByElementHistId(DBLayer.DataSource, FileName, DirectCast(m_Element, RundgangElement).ElemHistId, m_Element.RgId)
                End If
            End If
        End If
    End Sub


    '---
    Private m_CommandDeleteImage As New DelegateCommand(Of Object)(AddressOf OnDeleteImage, AddressOf OnCanDeleteImage)

    Public ReadOnly Property CommandDeleteImage() As DelegateCommand(Of Object)
        Get
            Return m_CommandDeleteImage
        End Get
    End Property

    ''' <summary>
    ''' Deletes by the selected row's ID and reloads; the command can only run while SelectedImage
    ''' is set, so the lookup has a row.
    ''' </summary>
    Private Sub OnDeleteImage(ByVal param As Object)
        If m_Element Is Nothing Then
            DBLayer.DeleteImage(DBLayer.DataSource, SelectedImage("ID"))
        Else
            DBLayer.DeleteImage(DBLayer.DataSource, SelectedImage("ID"))

        End If
        LoadData()
    End Sub

    Private Function OnCanDeleteImage(ByVal param As Object) As Boolean
        If SelectedImage IsNot Nothing Then
            Return True
        End If
        Return False
    End Function
    '-----

    Private m_CommandShowImage As New DelegateCommand(Of Object)(AddressOf OnShowImage, AddressOf OnCanShowImage)

    Public ReadOnly Property CommandShowImage() As DelegateCommand(Of Object)
        Get
            Return m_CommandShowImage
        End Get
    End Property

    Private Sub OnShowImage(ByVal param As Object)
        ' The name carries the time to the second, for example BGH_TempImage_ followed by
        ' yyyyMMddHHmmss and .jpg, so two shows within the same second write the same file.
        Dim TmpFileName As String = Path.Combine(TORTERIO.Utilites.Info.TempFolder, "BGH_TempImage_" & Now.ToString("yyyyMMddHHmmss") & ".jpg")
        ' The MemoryStream has to stay open for the whole lifetime of the Image decoded from it,
        ' hence the nesting with Save inside both Using blocks.
        Using ms = New MemoryStream(DirectCast(SelectedImage("DATA"), Byte()))
            Using img = Image.FromStream(ms)
                ' Only the decoded copy is changed before it is saved to the temp file; the bytes
                ' in the DATA column stay as stored.
                If Array.IndexOf(img.PropertyIdList, &H112) > -1 Then
                    Dim orientation = img.GetPropertyItem(&H112)
                    orientation.Value(0) = 1
                    img.SetPropertyItem(orientation)
                End If
                img.Save(TmpFileName)
            End Using
        End Using
        ' The temp file is passed to Process.Start so the system opens it; nothing here deletes it
        ' afterwards.
        Dim si = New ProcessStartInfo(TmpFileName)
        Process.Start(si)

    End Sub

    Private Function OnCanShowImage(ByVal param As Object) As Boolean
        If SelectedImage IsNot Nothing Then
            Return True
        End If
        Return False
    End Function


    '---

    Public Const StartCameraAppString As String = "shell:appsFolder\Microsoft.WindowsCamera_8wekyb3d8bbwe!App"
    Private m_CommandStartCamera As New DelegateCommand(Of Object)(AddressOf OnStartCamera, AddressOf OnCanStartCamera)

    Public ReadOnly Property CommandStartCamera() As DelegateCommand(Of Object)
        Get
            Return m_CommandStartCamera
        End Get
    End Property

    ''' <summary>
    ''' Shared, so every instance sees and replaces the same camera process.
    ''' </summary>
    Private Shared _CameraProcess As Process

    Public Shared Property CameraProcess As Process
        Get
            Return _CameraProcess
        End Get
        Set(ByVal value As Process)
            _CameraProcess = value
        End Set
    End Property

    ''' <summary>
    ''' Snapshots the folder first, so that only photos appearing after this point count as new. Any
    ''' earlier camera process is then killed and replaced with a fresh launch, and polling starts;
    ''' errors are shown to the user.
    ''' </summary>
    Private Sub OnStartCamera(ByVal param As Object)
        Try
            InitializePolling()
            If CameraProcess IsNot Nothing Then
                Try
                    CameraProcess.Kill()

                Catch ex As Exception
                End Try
                CameraProcess = Nothing
                System.Threading.Thread.Sleep(100)
            End If
            If CameraProcess Is Nothing OrElse CameraProcess.HasExited Then

                CameraProcess = System.Diagnostics.Process.Start("microsoft.windows.camera://")
                ' The process is looked up by name. If none is running yet, the first poll looks
                ' it up again.
                CameraProcess = Process.GetProcessesByName("WindowsCamera").FirstOrDefault()

            End If
            StartPolling()
        Catch ex As Exception
            LogHandler.ShowError(GetType(PruefungenViewModel), "Fehler beim Starten der KameraApp!", ex)
        End Try
    End Sub

    Private Function OnCanStartCamera(ByVal param As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' The watched folder is Camera Roll under the user's pictures. The patterns are split on ';'
    ''' because Directory.GetFiles takes one pattern per call and searches only the top level.
    ''' </summary>
    Private m_Directory As String = Path.Combine(My.Computer.FileSystem.SpecialDirectories.MyPictures, "Camera Roll")
    Private m_FileList As IEnumerable(Of String)
    Private m_PollTimer As System.Timers.Timer
    Private m_SearchPattern As String = "*.jpg;*.png"
    Private m_ctx As SynchronizationContext

    ''' <summary>
    ''' Captures the caller's SynchronizationContext for the reloads, replaces any earlier timer
    ''' with a one-shot 1000 ms timer, and records every file now in the folder as already seen.
    ''' </summary>
    Private Sub InitializePolling()
        m_ctx = SynchronizationContext.Current
        If (Not m_PollTimer Is Nothing) Then
            m_PollTimer.Dispose()
        End If

        m_PollTimer = New System.Timers.Timer(1000)
        ' With AutoReset off a tick never overlaps the next one; OnPollTimerElapsed re-arms the
        ' timer itself.
        m_PollTimer.AutoReset = False
        AddHandler m_PollTimer.Elapsed, AddressOf OnPollTimerElapsed
        m_FileList = Directory.GetFiles(m_Directory)
    End Sub
    ''' <summary>
    ''' Runs on a thread-pool thread. For each pattern, files missing from the startup snapshot are
    ''' inserted, then moved into a subfolder named yyyyMMdd plus _BGH_AutoBackup, and a reload is
    ''' posted to the captured context. Moving them out is what stops the next tick from importing
    ''' them again, since m_FileList is not refreshed. Example: a photo taken two seconds after
    ''' launch is imported on the second or third tick and then sits in the backup folder.
    ''' </summary>
    Private Sub OnPollTimerElapsed(ByVal sender As Object, ByVal e As ElapsedEventArgs)
        Try
            Dim Pattern = m_SearchPattern.Split(";")
            For Each strPattern In Pattern
                Dim changedFiles = Directory.GetFiles(m_Directory, strPattern).Select(Function(tFile)
                                                                                         Return tFile
                                                                                     End Function).Where(Function(tFile) Not m_FileList.Contains(tFile)).ToList()
                If changedFiles.Count > 0 Then
                    Dim SavePath As String = Path.Combine(m_Directory, Now.ToString("yyyyMMdd") & "_BGH_AutoBackup")
                    If Not Directory.Exists(SavePath) Then
                        Directory.CreateDirectory(SavePath)
                    End If
                    For Each newFile In changedFiles
                        InsertImage(newFile)
                        Dim destPath = Path.Combine(SavePath, New FileInfo(newFile).Name)
                        File.Move(newFile, destPath)
                    Next
                    m_ctx.Post(Sub()
                                   'Die Teile sind in einem anderen Thread, SyncronisationsContext zwingend! (Selber Thread wie UI)
                                   LoadData()
                               End Sub, Nothing)
                End If
            Next
        Catch ex As Exception
            LogHandler.LogError(GetType(ImagesViewModel), "Fehler beim Überprüfen auf neue Fotos.", ex)
        End Try

        ' Repeats the by-name lookup for a camera that was not yet running at launch. Polling
        ' stops once no camera process is found or it has exited; otherwise the one-shot timer is
        ' re-armed.
        If CameraProcess Is Nothing Then CameraProcess = Process.GetProcessesByName("WindowsCamera").FirstOrDefault()
        If CameraProcess Is Nothing OrElse CameraProcess.HasExited Then
            StopPolling()
        Else
            If (Not m_PollTimer Is Nothing) Then
                m_PollTimer.Start()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Creates the timer on demand if StopPolling has cleared it.
    ''' </summary>
    Friend Sub StartPolling()
        If (m_PollTimer Is Nothing) Then
            InitializePolling()
        End If
        If Not Me.m_PollTimer Is Nothing Then
            Me.m_PollTimer.Start()
        End If
    End Sub

    Friend Sub StopPolling()
        If Not Me.m_PollTimer Is Nothing Then
            ' The handler is detached before disposing, so no later tick reaches this instance.
            RemoveHandler Me.m_PollTimer.Elapsed, AddressOf OnPollTimerElapsed
            Me.m_PollTimer.Stop()
            Me.m_PollTimer.Dispose()
            Me.m_PollTimer = Nothing
        End If
    End Sub
#End Region

#Region "Events"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub OnPropertyChanged(ByVal Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub

    Private Sub RaiseCanExecuteChanged()
    End Sub

    Private Sub m_Pruefungen_ListChanged(sender As Object, e As ListChangedEventArgs) Handles m_Images.ListChanged
    End Sub


#End Region

End Class
