Imports System.Windows.Forms

Public Class TORTERIO_LinkColumn
    Inherits Windows.Forms.DataGridViewLinkColumn
    Implements IISH_Control

#Region "TORTERIO_Theme"
    Private m_Theme As TORTERIO_Theming.TORTERIO_Theme
    ''' <summary>
    ''' Falls back to the current theme once. Setting Theme reapplies the link colours.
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
            TORTERIO_LinkColumn_SetDefaultSettings()
        End Set
    End Property
#End Region


    Public Sub New()
        ' Standartwerte setzen
        TORTERIO_LinkColumn_SetDefaultSettings()
    End Sub

    ''' <summary>
    ''' These are only column-wide defaults. The grid's OnCellFormatting sets each cell's LinkColor
    ''' and LinkBehavior every time it formats a link cell.
    ''' </summary>
    Private Sub TORTERIO_LinkColumn_SetDefaultSettings() Implements IISH_Control.SetDefaultSettings
        ' Set on the cell template, which the column's own setters write to as well; under Mono those
        ' setters fail while the column is not yet in a grid.
        With DirectCast(CellTemplate, DataGridViewLinkCell)
            .ActiveLinkColor = Theme.ActiveLinkColor
            .VisitedLinkColor = Theme.VisitedLinkColor
            .LinkColor = Theme.LinkColor
            .LinkBehavior = LinkBehavior.HoverUnderline
        End With
    End Sub

End Class
