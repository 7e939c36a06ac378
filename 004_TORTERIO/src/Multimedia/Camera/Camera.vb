' Shows a live camera preview and lets the user freeze one frame as a photo, then confirm or
' discard it. On load the device list is bound, which leads to the format list being filled and
' capture starting. Frames arrive off the UI thread, are marshalled back, and replace the
' displayed image, which the control owns and disposes. Taking a photo sets a shared freeze flag
' that makes later frames be discarded. OK stops the device; Cancel clears the flag so the preview
' resumes.
Imports TORTERIO.MediaFoundation
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Windows.Forms


Namespace Multimedia.Camera
Public Class Camera

    Public Event PhotoTaken As EventHandler
    Public Event OnOk As EventHandler
    Public Event OnCancel As EventHandler
    
    Dim m_Dev As MFDevice
    Dim m_CaptureFrozen As Boolean

    ''' <summary>
    ''' Returns the displayed image object itself, so it is disposed once a new frame replaces it
    ''' after Cancel.
    ''' </summary>
    Public ReadOnly Property Photo As Image
        Get
            Return picCamera.Image
        End Get
    End Property

    Private Sub Camera_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        MF.MFStartup(&H20070, MF.MFStartupEnum.Full)
        Dim videoCapture As New MFVideoCapture()

        ' Binding raises SelectedIndexChanged, which fills the formats and, through their own
        ' change event, starts capture on the first device.
        cmdSources.DataSource = videoCapture.Devices

        Try
            If videoCapture IsNot Nothing Then
                Dim e_Back As New List(Of String)
                e_Back.Add("back")
                e_Back.Add("hinten")
                e_Back.Add("rear")
                ' Picks the first device whose name contains any keyword, ignoring case; if none
                ' matches, the first device stays selected.
                For Each eKamera As MFDevice In videoCapture.Devices
                    Dim b_Found As Boolean = False
                    For Each eBack As String In e_Back
                        If eKamera.Name.ToLower.Contains(eBack.ToLower) Then
                            b_Found = True
                            Exit For
                        End If
                    Next

                    If b_Found Then
                        cmdSources.SelectedItem = eKamera
                        Exit For
                    End If

                Next
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)

        End Try

    End Sub

    Private Sub Camera_HandleDestroyed(sender As Object, e As EventArgs) Handles Me.HandleDestroyed
        If m_Dev IsNot Nothing Then
            m_Dev.StopCapture()
        End If
    End Sub

    Private Sub cmdSources_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmdSources.SelectedIndexChanged
        If cmdSources.SelectedItem IsNot Nothing Then
            cmdFormats.DataSource = CType(cmdSources.SelectedItem, MFDevice).Caps
            cmdFormats.SelectedItem = CType(cmdSources.SelectedItem, MFDevice).GetPreferedCap

        End If
    End Sub

    Private Sub cmdFormats_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmdFormats.SelectedIndexChanged
        ' The old device is stopped and unhooked first so that its frames cannot reach the display
        ' once another device starts.
        If m_Dev IsNot Nothing Then
            'Stop Capturing on old device
            m_Dev.StopCapture()
            RemoveHandler m_Dev.FrameCaptured, AddressOf FrameCaptured
            m_Dev = Nothing
        End If
        If cmdSources.SelectedItem IsNot Nothing Then
            m_Dev = CType(cmdSources.SelectedItem, MFDevice)
            AddHandler m_Dev.FrameCaptured, AddressOf FrameCaptured
            m_Dev.BeginCapture(CType(cmdFormats.SelectedItem, MFDeviceCaps))
        End If
    End Sub

    Private Sub FrameCaptured(sender As Object, e As MFFrameCapturedEventArgs)
        ' This is to prevent errors caused by cross-threading.
        ' It's an awful way to code for the sake of being foolproof.
        BeginInvoke(New Action(Of Object, MFFrameCapturedEventArgs)(AddressOf FrameCapturedSync), sender, e)
    End Sub


    Private Sub FrameCapturedSync(sender As Object, e As MFFrameCapturedEventArgs)
        ' While frozen, incoming frames are disposed so the shown photo stays put and unused
        ' bitmaps are released.
        If m_CaptureFrozen Then
            If e.Image IsNot Nothing Then
                e.Image.Dispose()
            End If
            Exit Sub
        End If
        If e.Exception Is Nothing Then
            ' Each frame replaces and disposes the previous one.
            If picCamera.Image IsNot Nothing Then
                picCamera.Image.Dispose()
                picCamera.Image = Nothing
            End If
            picCamera.Image = e.Image
        Else
            MsgBox(e.Exception.ToString)
        End If
    End Sub

    Private Sub cmdTakePhoto_Click(sender As Object, e As EventArgs) Handles cmdTakePhoto.Click
        ' Setting the flag is enough to freeze the preview; capture itself keeps running.
        m_CaptureFrozen = True
        cmdTakePhoto.Visible = False
        cmdOK.Visible = True
        cmdCancel.Visible = True
        RaiseEvent PhotoTaken(Me, EventArgs.Empty)

    End Sub

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        ' The frozen frame remains in the preview after the device stops, so Photo can still be
        ' read.
        If m_Dev IsNot Nothing Then
            m_Dev.StopCapture()
        End If
        RaiseEvent OnOk(Me, EventArgs.Empty)
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        ' Clearing the flag lets the next frame replace and dispose the held photo.
        m_CaptureFrozen = False
        cmdTakePhoto.Visible = True
        cmdOK.Visible = False
        cmdCancel.Visible = False
    End Sub
End Class


End Namespace
