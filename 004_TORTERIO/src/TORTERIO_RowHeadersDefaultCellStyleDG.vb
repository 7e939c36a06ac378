' Cell style for row headers with theme colors, the theme's general DefaultFont rather than a
' grid-specific font, middle-left alignment and wrapped text, all reapplied whenever Theme is set.
' Only an instance built with NotfromDesigner True passes TORTERIO_DataGridView's
' RowHeadersDefaultCellStyle setter. That grid hides row headers, so this style shows only if
' RowHeadersVisible is set to True again.
Imports System.Windows.Forms

Public Class TORTERIO_RowHeadersDefaultCellStyleDG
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
    ''' The flag is stored after Me.New() has applied the defaults, so it does not affect them.
    ''' </summary>
    Public Sub New(ByVal notfromDesigner As Boolean)
        Me.New()
        m_NotfromDesigner = notfromDesigner
    End Sub

    Private Sub TORTERIO_DefaultCellStyle_SetDefaultSettings() Implements IISH_Control.SetDefaultSettings
        Alignment = DataGridViewContentAlignment.MiddleLeft
        BackColor = Theme.BackColorLightADGV
        Font = Theme.DefaultFont
        ForeColor = Theme.TextColorADGV
        SelectionBackColor = Theme.HighlightColorADGV
        SelectionForeColor = Theme.TextHighlightColorADGV
        WrapMode = DataGridViewTriState.True
    End Sub

End Class
