' Default style for the grid's ordinary cells: theme colors and font, single-line left-aligned
' text and "-" as NullValue, all reapplied whenever Theme is set.
Imports System.Windows.Forms

Public Class TORTERIO_DefaultCellStyleDG
    Inherits Windows.Forms.DataGridViewCellStyle
    Implements IISH_Control

#Region "TORTERIO_Theme"
    Private m_Theme As TORTERIO_Theming.TORTERIO_Theme
    ''' <summary>
    ''' Reading Theme while it is unset caches Theming.CurrentTheme. The setter reapplies every
    ''' value below, so a NullValue changed afterwards goes back to "-".
    ''' </summary>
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


    Public Sub New()
        ' Standartwerte setzen
        TORTERIO_DefaultCellStyle_SetDefaultSettings()
    End Sub

    Private Sub TORTERIO_DefaultCellStyle_SetDefaultSettings() Implements IISH_Control.SetDefaultSettings
        BackColor = Theme.BackColorLightADGV
        Font = Theme.DefaultFontADGV
        ForeColor = Theme.TextColorADGV
        SelectionBackColor = Theme.HighlightColorADGV
        SelectionForeColor = Theme.TextHighlightColorADGV
        WrapMode = DataGridViewTriState.False
        Alignment = DataGridViewContentAlignment.MiddleLeft
        ' TORTERIO_DataGridView.OnCellFormatting shows this text for empty text-box cells.
        NullValue = "-"
    End Sub

End Class
