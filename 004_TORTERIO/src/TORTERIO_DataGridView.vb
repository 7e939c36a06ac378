' Themed DataGridView that replaces its colors, font, borders and all four default cell styles
' with theme-based ones in the constructor, on every Theme assignment and again when the window
' handle is created. The alternating-row, column-header and row-header style properties are
' shadowed, so ordinary assignments are ignored and only styles flagged NotfromDesigner reach the
' base grid. Cell formatting then recolors link cells by selection and shows
' DefaultCellStyle.NullValue for empty text cells.
Imports System.Windows.Forms

Public Class TORTERIO_DataGridView

    Inherits Windows.Forms.DataGridView
    Implements IISH_Control

#Region "TORTERIO_Theme"
    Private m_Theme As TORTERIO_Theming.TORTERIO_Theme
    Public Shadows Property Theme As TORTERIO_Theming.TORTERIO_Theme Implements IISH_Control.Theme
        Get
            If m_Theme Is Nothing Then
                m_Theme = TORTERIO_Theming.Theming.CurrentTheme
            End If
            Return m_Theme
        End Get
        Set(value As TORTERIO_Theming.TORTERIO_Theme)
            m_Theme = value
            SetDefaultSettings()
        End Set
    End Property
#End Region

    ''' <summary>
    ''' A value that is Nothing, of another type, or created without NotfromDesigner True is dropped
    ''' without notice. The getter always returns the base style.
    ''' </summary>
    Public Overloads Property AlternatingRowsDefaultCellStyle As Windows.Forms.DataGridViewCellStyle
        Get
            Return MyBase.AlternatingRowsDefaultCellStyle
        End Get
        Set(value As Windows.Forms.DataGridViewCellStyle)
            If value IsNot Nothing Then
                If TypeOf value Is TORTERIO_AlternatingRowsDefaultCellStyleDG Then
                    If DirectCast(value, TORTERIO_AlternatingRowsDefaultCellStyleDG).NotfromDesigner Then
                        MyBase.AlternatingRowsDefaultCellStyle = value
                    End If

                End If
            End If

        End Set
    End Property

    ''' <summary>
    ''' Same filter as AlternatingRowsDefaultCellStyle: only a
    ''' TORTERIO_ColumnHeadersDefaultCellStyleDG created with True is accepted.
    ''' </summary>
    Public Overloads Property ColumnHeadersDefaultCellStyle As Windows.Forms.DataGridViewCellStyle
        Get
            Return MyBase.ColumnHeadersDefaultCellStyle
        End Get
        Set(value As Windows.Forms.DataGridViewCellStyle)
            If value IsNot Nothing Then
                If TypeOf value Is TORTERIO_ColumnHeadersDefaultCellStyleDG Then
                    If DirectCast(value, TORTERIO_ColumnHeadersDefaultCellStyleDG).NotfromDesigner Then
                        MyBase.ColumnHeadersDefaultCellStyle = value
                    End If

                End If
            End If

        End Set
    End Property

    ''' <summary>
    ''' Same filter: only a TORTERIO_RowHeadersDefaultCellStyleDG created with True is accepted.
    ''' </summary>
    Public Overloads Property RowHeadersDefaultCellStyle As Windows.Forms.DataGridViewCellStyle
        Get
            Return MyBase.RowHeadersDefaultCellStyle
        End Get
        Set(value As Windows.Forms.DataGridViewCellStyle)
            If value IsNot Nothing Then
                If TypeOf value Is TORTERIO_RowHeadersDefaultCellStyleDG Then
                    If DirectCast(value, TORTERIO_RowHeadersDefaultCellStyleDG).NotfromDesigner Then
                        MyBase.RowHeadersDefaultCellStyle = value
                    End If

                End If
            End If

        End Set
    End Property
    Public Sub New()
        MyBase.New
        ' Standartwerte setzen

        SetDefaultSettings()

    End Sub

    ''' <summary>
    ''' Builds new style objects on every call, so changes made to the previous styles are lost.
    ''' Each style gets this grid's Theme through the initializer, which reapplies its values after
    ''' its constructor has used the current theme.
    ''' </summary>
    Friend Sub SetDefaultSettings()
        Me.BackColor = Theme.BackColorLightDGV
        Me.ForeColor = Theme.TextColorDGV
        Me.Font = Theme.DefaultFontDGV

        BorderStyle = BorderStyle.None
        BackgroundColor = Theme.BackColorLightDGV

        MyBase.AlternatingRowsDefaultCellStyle = New TORTERIO_AlternatingRowsDefaultCellStyleDG(True) With {.Theme = Theme}
        MyBase.ColumnHeadersDefaultCellStyle = New TORTERIO_ColumnHeadersDefaultCellStyleDG(True) With {.Theme = Theme}
        ' DefaultCellStyle is not shadowed and accepts any assignment, but this line still
        ' replaces it on each call.
        MyBase.DefaultCellStyle = New TORTERIO_DefaultCellStyleDG With {.Theme = Theme}
        MyBase.RowHeadersDefaultCellStyle = New TORTERIO_RowHeadersDefaultCellStyleDG(True) With {.Theme = Theme}

        RowHeadersVisible = False
        CellBorderStyle = DataGridViewCellBorderStyle.SunkenHorizontal
        GridColor = Color.White
        ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.None
        RowTemplate.Height = 24
        ' Without this, the system visual style draws the headers and the header style colors set
        ' above do not show.
        EnableHeadersVisualStyles = False

    End Sub

    Private Sub TORTERIO_ToolBox_SetDefaultSettings() Implements IISH_Control.SetDefaultSettings
        SetDefaultSettings()
    End Sub

    ''' <summary>
    ''' Calls SetDefaultSettings again, so styles or colors changed after construction but before
    ''' the handle exists are reset here.
    ''' </summary>
    Private Sub TORTERIO_DataGridView_HandleCreated(sender As Object, e As EventArgs) Handles Me.HandleCreated
        TORTERIO_Theming.Theming.SetWindowTheme(Handle, "explorer", Nothing)
        SetDefaultSettings()
    End Sub

    Protected Overrides Sub OnCellFormatting(e As DataGridViewCellFormattingEventArgs)
        MyBase.OnCellFormatting(e)
        ' A negative column index marks a row header cell, which gets no special formatting.
        If e.ColumnIndex < 0 Then Return
        If e.RowIndex >= 0 AndAlso TypeOf Columns(e.ColumnIndex) Is DataGridViewLinkColumn Then
            Dim linkCell As DataGridViewLinkCell = DirectCast(Rows(e.RowIndex).Cells(e.ColumnIndex), DataGridViewLinkCell)
            ' Link color and underline are stored on the cell and persist, so both branches set
            ' them on every pass to match the current selection.
            If Rows(e.RowIndex).Cells(e.ColumnIndex).Selected Then
                linkCell.LinkColor = Theme.SelectedLinkColor
                linkCell.LinkBehavior = LinkBehavior.AlwaysUnderline
            Else
                linkCell.LinkColor = Theme.LinkColor
                linkCell.LinkBehavior = LinkBehavior.HoverUnderline
            End If
        ElseIf TypeOf Columns(e.ColumnIndex) Is DataGridViewTextBoxColumn Then
            Try
                ' Example: a value of Nothing, DBNull or "" is replaced by
                ' DefaultCellStyle.NullValue, which is "-" while the style from SetDefaultSettings
                ' is in place, and it is centered. The alignment changes only for this formatting
                ' pass.
                If e.Value Is Nothing OrElse e.Value Is DBNull.Value OrElse String.IsNullOrEmpty(e.Value.ToString) Then
                    e.Value = DefaultCellStyle.NullValue
                    e.CellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                End If
            Catch ex As Exception
                ' A failure is logged and the cell keeps its unformatted value.
                LogHandler.LogError(GetType(TORTERIO_DataGridView), "Fehler beim NullValue setzen.", ex)
            End Try
        End If
    End Sub

End Class
