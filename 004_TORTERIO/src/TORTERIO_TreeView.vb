' A TreeView that takes its colors and font from a theme and draws in the explorer visual style
' with native double buffering. The Theme getter falls back to the global current theme the first
' time it is read, and SetDefaultSettings reads Theme, so the constructor applies that global
' theme until another is assigned. Settings are applied again when the theme is set and after the
' window handle exists, and a context menu strip gets the same colors when it is assigned.
Imports System.Drawing
Imports System.Windows.Forms
Imports TORTERIO.TORTERIO_Theming

Public Class TORTERIO_TreeView
    Inherits TreeView
    Implements IISH_Control

    ''' <summary>
    ''' Stays Nothing until it is assigned or first read; the getter then fills it.
    ''' </summary>
    Private m_Theme As TORTERIO_Theming.TORTERIO_Theme

    Public Property Theme As TORTERIO_Theming.TORTERIO_Theme Implements IISH_Control.Theme
        Get
            ' Wenn kein Theme zugewiesen ist, dann nimm das aktuelle Theme.
            If m_Theme Is Nothing Then m_Theme = TORTERIO_Theming.Theming.CurrentTheme
            Return m_Theme
        End Get
        Set(value As TORTERIO_Theming.TORTERIO_Theme)
            m_Theme = value
            ' Reapplies colors and font at once, so a new theme shows without recreating the
            ' control.
            SetDefaultSettings()
        End Set
    End Property

    Public Sub New()
        MyBase.New()

        SetDefaultSettings()

        ' Enhance drawing process (prevent flicker)
        MyBase.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        MyBase.SetStyle(ControlStyles.AllPaintingInWmPaint, True)

    End Sub

    Private Sub SetDefaultSettings() Implements IISH_Control.SetDefaultSettings

        MyBase.BackColor = Theme.BackColorLight
        MyBase.ForeColor = Theme.TextColor
        MyBase.Font = Theme.DefaultFont
        MyBase.BorderStyle = System.Windows.Forms.BorderStyle.None
        MyBase.ShowLines = False
        MyBase.HotTracking = True
        MyBase.FullRowSelect = True

    End Sub

    Private Sub TORTERIO_TreeView_HandleCreated(sender As Object, e As EventArgs) Handles MyBase.HandleCreated
        ' The explorer style and the double-buffer extended style are native window settings and
        ' need a real handle, so they are set here and not in the constructor; the defaults are
        ' then applied again.
        Theming.SetWindowTheme(Me.Handle, "explorer", Nothing)

        Theming.SendMessage(Me.Handle, Theming.TVM_SETEXTENDEDSTYLE, CType(Theming.TVS_EX_DOUBLEBUFFER, IntPtr), CType(Theming.TVS_EX_DOUBLEBUFFER, IntPtr))
        SetDefaultSettings()
    End Sub

    Private Sub TORTERIO_TreeView_ContextMenuStripChanged(sender As Object, e As EventArgs) Handles MyBase.ContextMenuStripChanged

        ' Only the strip assigned at this moment is styled; SetDefaultSettings leaves the strip
        ' alone, so a later theme change does not restyle it.
        If MyBase.ContextMenuStrip IsNot Nothing Then

            MyBase.ContextMenuStrip.BackColor = Theme.BackColorLight
            MyBase.ContextMenuStrip.ForeColor = Theme.TextColor
            MyBase.ContextMenuStrip.Font = Theme.DefaultFont
            MyBase.ContextMenuStrip.DropShadowEnabled = False

        End If

    End Sub

End Class
