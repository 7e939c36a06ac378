' Declares, on the designer side of a partial UserControl, a grid with image, text, check box and
' calendar columns, plus context menus, filter check boxes, buttons and text boxes around it.
' Dispose releases the designer's component container before the base control cleans up. The
' remaining fields hold state for the control's behaviour: a data source with two tables and a
' list-type table, a security policy, a person context menu, row bitmaps keyed by state, and a
' selection string. The class also exposes a public event carrying SelectedRGChangedEventArgs.
Imports System.Management
Imports System.Security.Principal
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL
Imports TORTERIO.ADGV

Imports Begehung.Core.DBLayer

' DesignerGenerated stands on ucRGList.PropertiesAndLoad.vb
Partial Public Class ucRGList
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes sure the base Dispose still runs even if disposing the component
        ' container throws.
        Try
            ' When disposing is False the call comes from finalization, so managed objects must
            ' not be touched. components stays Nothing if the designer created nothing that needs
            ' the container.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' The base call releases the window handle and UserControl resources, so skipping it
            ' would leak them.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets Handles clauses bind to these controls' events. Reassigning a field re-binds
    ''' the handlers to the new instance.
    ''' </summary>
    Friend WithEvents colPIDX_StatusInfo As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colPIDX_Select As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn19 As System.Windows.Forms.DataGridViewTextBoxColumn
    ''' <summary>
    ''' Context menu with two items, declared next to the grid columns.
    ''' </summary>
    Friend WithEvents cmnuRG As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuEnableEmptyRGForGO As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCopyRG As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Two filter check boxes followed by the save, clear and reload buttons.
    ''' </summary>
    Friend WithEvents chkShowDetails As System.Windows.Forms.CheckBox
    Friend WithEvents chkShowClosed As System.Windows.Forms.CheckBox
    Friend WithEvents cmdSaveView As System.Windows.Forms.Button
    Friend WithEvents btnClearFilter As System.Windows.Forms.Button
    Friend WithEvents cmdReloadList As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents tbBetriebsrat As System.Windows.Forms.TextBox
    Friend WithEvents cmdBetriebsrat As System.Windows.Forms.Button
    Friend WithEvents lbSonstText As System.Windows.Forms.Label
    Friend WithEvents tbSonstText As System.Windows.Forms.TextBox
    Friend WithEvents cmdReport As System.Windows.Forms.Button
    Friend WithEvents DataGridViewImageColumn2 As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents txtDurchVon As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cmdDurchVon As System.Windows.Forms.Button
    Friend WithEvents cmsAllReport As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' SplitButton comes from the TORTERIO library and is declared alongside its own
    ''' ContextMenuStrip.
    ''' </summary>
    Friend WithEvents splReport As TORTERIO.SplitButton
    Friend WithEvents cmnuSplitReport As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuReport As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuReportEinsatzSFK As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents colStatus As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents colStatusImg As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents colDocuments As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents colDefaultReport As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents colInfo As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colBeschreibungLang As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colWirtschaftskoerperRG As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colTyp As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colArt As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colERSTBEGEHUNG As System.Windows.Forms.DataGridViewCheckBoxColumn
    ''' <summary>
    ''' Date columns use the library's CalendarColumn type instead of a plain text column.
    ''' </summary>
    Friend WithEvents colBeginDT As TORTERIO.CalendarColumn
    Friend WithEvents colEndeDT As TORTERIO.CalendarColumn
    Friend WithEvents colBeaufDT As TORTERIO.CalendarColumn
    Friend WithEvents colDauer As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colRG_Abgeschl As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents colRG_Abgeschl_DT As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colLastUpdDate As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colLastUpdUser As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colRGStatus As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colRG_IsChecked As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents colCRUid As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colCRDat As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colCHUid As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colCHDat As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colFill As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents txtZurKenntnis As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label

    ''' <summary>
    ''' A class-level Dim is Private in Visual Basic, so these three fields can only be reached from
    ''' within the partial class.
    ''' </summary>
    Dim _dataSource As TORTERIODataSource
    Dim m_RgTable As DataTable
    Dim m_RoomTable As DataTable

    'new since 2015-01-21
    Public Event SelectedRGChanged As EventHandler(Of SelectedRGChangedEventArgs)

    ''' <summary>
    ''' Const values are compiled into the code that references them, so callers in other assemblies
    ''' keep the old value until they are rebuilt.
    ''' </summary>
    Public Const ProvidedName As String = "Begehung"

    Private m_Pol As Secure.Interface.ISecurityPolicy

    Private m_ContextMenuPersons As ContextMenuStrip

    ''' <summary>
    ''' Reading this Dictionary with its indexer throws KeyNotFoundException for any RGStates value
    ''' that has no bitmap entry.
    ''' </summary>
    Private m_RowImages As Dictionary(Of RGStates, Bitmap)

    Private _SelectedAnlagenList As String

    Private m_ListTypes As DataTable

End Class
