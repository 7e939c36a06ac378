' Reuses ErrorProvider to show a non-blinking "content changed" icon beside controls, with the
' notification text as its tooltip. Constructors can bind the provider to a control's container
' and can rescale the resource icon to a given size. SetNotification applies alignment, padding
' and text in one call, and clearing sets the text to empty, which hides the icon.
Imports System.Runtime.InteropServices

''' <summary>
''' Provides a small icon next to the control to indicate to the user that the content of the control was changed
''' </summary>
Public Class ControlContentChangedProvider
    Inherits ErrorProvider

    ''' <summary>
    ''' Padding in pixels applied by later SetNotification calls. SetPadding does not move icons
    ''' that are already shown.
    ''' </summary>
    Private m_Padding As Integer = 4
    Private m_IconSize As Integer = 6

    Public Sub New()
        MyBase.New()
        Me.BlinkStyle = ErrorBlinkStyle.NeverBlink
        Me.Icon = My.Resources.AI_ContentChanged
    End Sub

    ''' <summary>
    ''' MyClass.New runs the base setup first. If the control's container is not a ContainerControl,
    ''' TryCast leaves ContainerControl as Nothing.
    ''' </summary>
    Public Sub New(control As Control)
        MyClass.New()
        ' The nearest container control of the control is used.
        Me.ContainerControl = TryCast(control.GetContainerControl(), ContainerControl)
    End Sub

    ''' <summary>
    ''' Draws the resource icon scaled into a new bitmap. The bitmap is converted to an unmanaged
    ''' icon handle, which is cloned into a managed Icon.
    ''' </summary>
    Public Sub New(iconSize As Size)
        MyClass.New()
        Using source As New Bitmap(iconSize.Width, iconSize.Height)
            Using g As Graphics = Graphics.FromImage(source)
                g.InterpolationMode = Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
                g.PixelOffsetMode = Drawing.Drawing2D.PixelOffsetMode.HighQuality
                Using original As Bitmap = Me.Icon.ToBitmap
                    g.DrawImage(original, 0, 0, iconSize.Width, iconSize.Height)
                End Using
            End Using
            Dim hIcon As IntPtr = source.GetHicon
            Try
                ' An icon made with FromHandle does not own the handle, so the clone keeps a
                ' usable copy after DestroyIcon releases the handle in Finally.
                Using temp As Icon = Drawing.Icon.FromHandle(hIcon)
                    Me.Icon = CType(temp.Clone, Icon)
                End Using
            Finally
                DestroyIcon(hIcon)
            End Try
        End Using
    End Sub

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function DestroyIcon(hIcon As IntPtr) As Boolean
    End Function

    Public Sub New(control As Control, iconSize As Size)
        MyClass.New(iconSize)
        Me.ContainerControl = TryCast(control.GetContainerControl(), ContainerControl)
    End Sub

    Public Sub SetPadding(size As Integer)
        m_Padding = size
    End Sub

    Public Sub SetNotification(control As Control, notificationText As String)
        SetNotification(control, notificationText, ErrorIconAlignment.MiddleLeft)
    End Sub

    Public Sub SetNotification(control As Control, notificationText As String, iconAlignment As ErrorIconAlignment)
        Me.SetIconAlignment(control, iconAlignment)
        Me.SetIconPadding(control, m_Padding)
        Me.SetError(control, notificationText)
    End Sub

    Public Sub ClearNotification(control As Control)
        Me.SetError(control, String.Empty)
    End Sub

    Public Sub ClearAllNotifications()
        Me.Clear()
    End Sub
End Class
