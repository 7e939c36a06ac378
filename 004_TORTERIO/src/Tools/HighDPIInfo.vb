' Reads the screen's logical DPI through GDI calls and scales the sizes of DataGridView and
' SplitContainer controls by its ratio to 96 DPI. GetScreenDPI acquires and releases the screen
' device context around two GetDeviceCaps queries. GetCurrentScreenScale turns the horizontal
' value into a factor, which CorrectDPIScaleForControl multiplies into row, header, column and
' splitter sizes.
Imports System.Runtime.InteropServices
Imports System.Security

Namespace Tools
Public Class HighDPIInfo
    Const LOGPIXELSX As Integer = 88
    Const LOGPIXELSY As Integer = 90
    Const DefaultScreenDPI As Integer = 96

    <DllImport("gdi32")>
    Private Shared Function GetDeviceCaps(hdc As IntPtr, nIndex As Integer) As Integer
    End Function

    <DllImport("user32")>
    Private Shared Function GetDC(hWnd As IntPtr) As IntPtr
    End Function

    <DllImport("user32")>
    Private Shared Function ReleaseDC(hWnd As IntPtr, hDC As IntPtr) As Integer
    End Function

    Public Shared Function GetScreenDPI() As Drawing.PointF
        Dim dpi As New Drawing.PointF
        ' A zero window handle gets the whole screen's device context, which is released again
        ' below after both reads.
        Dim hdc As IntPtr = GetDC(IntPtr.Zero)

        dpi.X = GetDeviceCaps(hdc, LOGPIXELSX)
        dpi.Y = GetDeviceCaps(hdc, LOGPIXELSY)

        ReleaseDC(IntPtr.Zero, hdc)
        Return dpi
    End Function

    Public Shared Function GetCurrentScreenScale() As Single
        Dim dpi = GetScreenDPI()
        ' Only the horizontal DPI is used, e.g. 144 DPI gives 1.5.
        Return dpi.X / DefaultScreenDPI
    End Function

    Public Shared Sub CorrectDPIScaleForControl(ByVal ParamArray controls As Control())
        For Each con In controls
            CorrectDPIScaleForControl(con)
        Next
    End Sub

    Public Shared Sub CorrectDPIScaleForControl(ByVal control As Control)
        Dim ScaleFactor = GetCurrentScreenScale()
        Dim ControlType = control.GetType

        ' The type is compared exactly, so subclasses of DataGridView or SplitContainer are left
        ' unscaled; each call multiplies the current sizes again.
        If ControlType = GetType(DataGridView) Then
            Dim DGV = DirectCast(control, DataGridView)
            DGV.RowTemplate.Height *= ScaleFactor
            DGV.RowHeadersWidth *= ScaleFactor

            For Each col As DataGridViewColumn In DGV.Columns
                ' Autosized columns are skipped because the grid computes their width itself.
                If col.AutoSizeMode = DataGridViewAutoSizeColumnMode.None OrElse col.AutoSizeMode = DataGridViewAutoSizeColumnMode.NotSet Then
                    col.Width *= ScaleFactor
                End If
            Next

        ElseIf ControlType = GetType(SplitContainer) Then
            Dim splitter = DirectCast(control, SplitContainer)
            splitter.SplitterWidth *= ScaleFactor
        End If
    End Sub
End Class
End Namespace
