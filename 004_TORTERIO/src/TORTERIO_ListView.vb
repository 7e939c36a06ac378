' A ListView that paints its own column headers in the current theme's colours and leaves rows to
' the default renderer. Field initializers build two brushes and a StringFormat from Theme,
' SetDefaultSettings applies colours, font and owner drawing, and the DrawColumnHeader handler
' uses those cached objects on every paint. Setting Theme rebuilds the brushes and reapplies
' settings. HandleCreated applies them once more after giving the native window the explorer
' visual style.
Imports TORTERIO.TORTERIO_Theming

Public Class TORTERIO_ListView
    Inherits System.Windows.Forms.ListView
    Implements IISH_Control

    'Theme can be locally changed by defining it here
    Private m_Theme As TORTERIO_Theme
    ''' <summary>
    ''' The getter pins Theming.CurrentTheme on first read and keeps it. A later change to the
    ''' shared theme reaches this control only if Theme is assigned. The setter disposes each old
    ''' brush before replacing it, and builds the new ones through the getter, so assigning Nothing
    ''' falls back to CurrentTheme.
    ''' </summary>
    Public Property Theme As TORTERIO_Theme Implements IISH_Control.Theme
        Get
            If m_Theme Is Nothing Then m_Theme = Theming.CurrentTheme
            Return m_Theme
        End Get
        Set(value As TORTERIO_Theme)
            m_Theme = value
            m_AccentBrush.Dispose()
            m_AccentBrush = New SolidBrush(Theme.AccentColorADGV)
            m_HeaderTextBrush.Dispose()
            m_HeaderTextBrush = New SolidBrush(Theme.TextColorHeaderADGV)
            SetDefaultSettings()
        End Set
    End Property

#Region " Declarations "

    ''' <summary>
    ''' These initializers call the Theme getter during construction, so the theme is already fixed
    ''' before New's body runs.
    ''' </summary>
    Private m_AccentBrush As New SolidBrush(Theme.AccentColorADGV)
    Private m_HeaderTextBrush As New SolidBrush(Theme.TextColorHeaderADGV)
    Private m_HeaderTextFormat As New StringFormat()

#End Region

#Region " Default Settings "

    Public Sub New()
        SetDefaultSettings()
    End Sub

    Private Sub SetDefaultSettings() Implements IISH_Control.SetDefaultSettings
        BackColor = Theme.BackColorLight
        ForeColor = Theme.TextColor
        Font = Theme.DefaultFont
        BorderStyle = BorderStyle.None
        ' Without OwnerDraw the Draw* handlers below never fire and headers keep the system look.
        OwnerDraw = True

        ' Always center text for headers
        m_HeaderTextFormat.Alignment = StringAlignment.Center
        m_HeaderTextFormat.LineAlignment = StringAlignment.Center


    End Sub

#End Region

#Region " Events "

    Private Sub TORTERIO_ListView_HandleCreated(sender As Object, e As EventArgs) Handles Me.HandleCreated
        Theming.SetWindowTheme(Handle, "explorer", Nothing)
        SetDefaultSettings()
    End Sub

    Private Sub TORTERIO_ListView_DrawColumnHeader(sender As Object, e As System.Windows.Forms.DrawListViewColumnHeaderEventArgs) Handles Me.DrawColumnHeader
        Try
            e.Graphics.FillRectangle(m_AccentBrush, e.Bounds)
            e.Graphics.DrawString(e.Header.Text, Theme.DefaultFontHeader, m_HeaderTextBrush, e.Bounds, m_HeaderTextFormat)
        Catch ex As Exception
            LogHandler.LogError(GetType(TORTERIO_ListView), "Fehler beim Zeichner der TORTERIO_ListView Headers.", ex)
        End Try
    End Sub

    Private Sub TORTERIO_ListView_DrawItem(sender As Object, e As System.Windows.Forms.DrawListViewItemEventArgs) Handles Me.DrawItem
        ' Only headers are custom-painted; items and subitems are drawn by the system.
        e.DrawDefault = True
    End Sub

    Private Sub TORTERIO_ListView_DrawSubItem(sender As Object, e As System.Windows.Forms.DrawListViewSubItemEventArgs) Handles Me.DrawSubItem
        e.DrawDefault = True
    End Sub

#End Region

End Class
