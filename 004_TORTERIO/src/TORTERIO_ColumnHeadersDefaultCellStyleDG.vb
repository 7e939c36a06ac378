' Cell style for column headers: middle-left alignment, wrapped text, five pixels of padding above
' and below, theme colors and the theme's header font, all reapplied whenever Theme is set. The
' selection colors equal the normal ones, so a selected header looks unchanged. Only an instance
' built with NotfromDesigner True passes the grid's ColumnHeadersDefaultCellStyle setter.
Imports System.Windows.Forms

Public Class TORTERIO_ColumnHeadersDefaultCellStyleDG
    Inherits Windows.Forms.DataGridViewCellStyle
    Implements IISH_Control

#Region "TORTERIO_Theme"
    Private m_Theme As TORTERIO_Theming.TORTERIO_Theme
    Public Property Theme As TORTERIO_Theming.TORTERIO_Theme Implements IISH_Control.Theme
        Get
            If m_Theme Is Nothing Then
                m_Theme = TORTERIO_Theming.Theming.CurrentTheme
            End If
            Return m_Theme
        End Get
        Set(value As TORTERIO_Theming.TORTERIO_Theme)
            m_Theme = value
            TORTERIO_DefaultCellStyle_SetDefaultSettings()
        End Set
    End Property
#End Region

    Private m_NotfromDesigner As Boolean
    Public ReadOnly Property NotfromDesigner As Boolean
        Get
            Return m_NotfromDesigner
        End Get

    End Property

    Public Sub New()
        ' Standartwerte setzen
        TORTERIO_DefaultCellStyle_SetDefaultSettings()
    End Sub

    ''' <summary>
    ''' Runs the parameterless constructor first, so the theme defaults exist before the flag is
    ''' recorded.
    ''' </summary>
    Public Sub New(ByVal notfromDesigner As Boolean)
        Me.New()
        m_NotfromDesigner = notfromDesigner
    End Sub

    Private Sub TORTERIO_DefaultCellStyle_SetDefaultSettings() Implements IISH_Control.SetDefaultSettings
        Alignment = DataGridViewContentAlignment.MiddleLeft
        BackColor = Theme.AccentColorDGV
        Font = Theme.DefaultFontHeaderDGV
        ForeColor = Theme.TextColorDGV
        SelectionBackColor = Theme.AccentColorDGV
        SelectionForeColor = Theme.TextColorDGV
        WrapMode = DataGridViewTriState.True
        Padding = New Padding(0, 5, 0, 5)
    End Sub

End Class
