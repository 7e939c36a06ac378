' Stand-in for the Windows Media Foundation video-capture wrapper (TORTERIO.MediaFoundation) that
' Camera uses; no camera device or Media Foundation exists here. One stand-in device delivers
' generated frames (a moving bar and the frame number) on a timer, so Camera's code runs.
Imports System.Drawing
Imports System.Threading

Namespace TORTERIO.MediaFoundation

    Public Class MF
        Public Enum MFStartupEnum
            Full = 0
            Lite = 1
        End Enum

        Private Shared s_Started As Boolean

        Public Shared Sub MFStartup(version As Integer, flags As MFStartupEnum)
            s_Started = True
        End Sub
    End Class

    Public Class MFVideoCapture
        Private ReadOnly m_Devices As New List(Of MFDevice) From {New MFDevice("Stand-in camera (rear)")}

        Public ReadOnly Property Devices As List(Of MFDevice)
            Get
                Return m_Devices
            End Get
        End Property
    End Class

    Public Class MFDeviceCaps
        Public Property Width As Integer
        Public Property Height As Integer
        Public Property FrameRate As Integer

        Public Overrides Function ToString() As String
            Return String.Format("{0} x {1} @ {2} fps", Width, Height, FrameRate)
        End Function
    End Class

    Public Class MFFrameCapturedEventArgs
        Inherits EventArgs

        Public Property Image As Bitmap
        Public Property Exception As Exception
    End Class

    Public Class MFDevice
        Private ReadOnly m_Caps As New List(Of MFDeviceCaps) From {
            New MFDeviceCaps With {.Width = 320, .Height = 240, .FrameRate = 10},
            New MFDeviceCaps With {.Width = 640, .Height = 480, .FrameRate = 10}}
        Private m_Timer As Timer
        Private m_Cap As MFDeviceCaps
        Private m_Frame As Integer

        Public Event FrameCaptured(sender As Object, e As MFFrameCapturedEventArgs)

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String

        Public ReadOnly Property Caps As List(Of MFDeviceCaps)
            Get
                Return m_Caps
            End Get
        End Property

        Public Function GetPreferedCap() As MFDeviceCaps
            Return m_Caps(m_Caps.Count - 1)
        End Function

        Public Sub BeginCapture(cap As MFDeviceCaps)
            StopCapture()
            m_Cap = If(cap, GetPreferedCap())
            m_Timer = New Timer(AddressOf OnTimer, Nothing, 0, 1000 \ Math.Max(1, m_Cap.FrameRate))
        End Sub

        Public Sub StopCapture()
            If m_Timer IsNot Nothing Then m_Timer.Dispose()
            m_Timer = Nothing
        End Sub

        Private Sub OnTimer(state As Object)
            Dim e As New MFFrameCapturedEventArgs()
            Try
                Dim cap = m_Cap
                Dim bmp As New Bitmap(cap.Width, cap.Height)
                Using g = Graphics.FromImage(bmp)
                    g.Clear(Color.DimGray)
                    g.FillRectangle(Brushes.Orange, (m_Frame * 8) Mod cap.Width, 0, 16, cap.Height)
                    g.DrawString(m_Frame.ToString(), SystemFonts.DefaultFont, Brushes.White, 4, 4)
                End Using
                m_Frame += 1
                e.Image = bmp
            Catch ex As Exception
                e.Exception = ex
            End Try
            RaiseEvent FrameCaptured(Me, e)
        End Sub

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

End Namespace
