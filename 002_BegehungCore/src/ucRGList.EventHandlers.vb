' Implements the event handlers of a user control that shows one of three lists, chosen in the
' list-type combo box, next to a grid of tours. The combo selection decides which grid and split
' panel are visible and what gets loaded. The save-view, clear-filter and reload handlers branch
' on the same selected value. A row-change handler rebuilds status texts from database statistics,
' and it shares the m_RejectEvents flag with the select-all handler so that its own writes do not
' re-enter it. Context menu handlers change a tour's status, copy a tour or open report forms.
Imports System.Data.SqlClient

Imports TORTERIO
Imports TORTERIO.BLL
Imports TORTERIO.BLL.LROOE
Imports TORTERIO.BLL.Localization
Imports TORTERIO.LogHandler
Imports TORTERIO.PlugInLib
Imports TORTERIO.ADGV
Imports TORTERIO.PropertyService
Imports TORTERIO.XMLStructure


Partial Public Class ucRGList
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Event data that holds one DataRow, the row given to the constructor, with no further
    ''' processing.
    ''' </summary>
    Public Class SelectedRGChangedEventArgs
        Inherits EventArgs

        Public Sub New(ByVal row As DataRow)
            Me.Row = row
        End Sub

        Public Property Row As DataRow
    End Class

    ''' <summary>
    ''' Acts only when the customer property, compared in lower case, equals one specific value. It
    ''' then preselects the newest "&lt;year&gt;_infra" list type, drops the property-list type,
    ''' hides most grid columns and removes the rooms tab.
    ''' </summary>
    Public Sub CheckCustomerSetup()
        If PropertyService.[Get](Of String)("RKVView.Costumer", "").ToLower() = "solvalix_brandschutz" Then
            splReport.Visible = True
            Dim sucheInfra As Boolean = True
            Dim sucheJahr As Integer = Date.Today.Year
            Dim suchen As Boolean = False

            ' Each pass scans every row for one candidate year. A pass that deletes the
            ' property-list row clears sucheInfra and exits early, so the same year is retried.
            ' Otherwise the year steps back by one, and the search stops below 2010 even if
            ' nothing matched. Example: in 2024 with rows "Liegenschaftsliste" and "2022_Infra",
            ' pass 1 deletes the first row, passes 2 and 3 try 2024 and 2023, and pass 4 selects
            ' index 0.
            While suchen = False
                Dim index As Integer = 0
                sucheInfra = True
                For Each dtr As DataRow In m_ListTypes.Rows
                    ' Deleted rows are skipped without incrementing index, so index counts only
                    ' the rows that survive AcceptChanges below.
                    If dtr.RowState = DataRowState.Deleted Then Continue For

                    ' A match does not exit the For loop, so the rest of the rows are still
                    ' checked for the property-list entry in the same pass.
                    If dtr("Name").ToString().ToLower() = sucheJahr & "_infra" Then
                        cmbListType.SelectedIndex = index
                        suchen = True
                    Else
                        index += 1
                    End If

                    If dtr("Name").ToString().ToLower() = "liegenschaftsliste" Then
                        dtr.Delete()
                        sucheInfra = False
                        Exit For
                    End If
                Next
                If sucheInfra = True Then
                    sucheJahr -= 1
                    If sucheJahr < 2010 Then suchen = True
                End If
            End While
            ' AcceptChanges physically removes the row marked deleted before the table is bound to
            ' the combo again.
            m_ListTypes.AcceptChanges()
            cmbListType.DataSource = m_ListTypes
            chkShowRGOnly.Visible = False
            dgFilter.Visible = False
            colInfo.Visible = False
            colWirtschaftskoerperRG.Visible = False
            colLastUpdDate.Visible = False
            colName.Visible = False
            colLastUpdUser.Visible = False
            colRGStatus.Visible = False
            colFill.Visible = False
            colBeaufDT.Visible = False
            colERSTBEGEHUNG.Visible = True
            tabPersons.TabPages.Remove(tabRooms)
        End If
    End Sub

    ''' <summary>
    ''' Keeps STATUS_TEXT current when a row changes. The handler sets m_RejectEvents before
    ''' writing, because its own writes to STATUS_TEXT and AcceptChanges would raise row events
    ''' again.
    ''' </summary>
    Private Sub m_RgTable_RowChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If m_RejectEvents = False Then
            m_RejectEvents = True
            Try
                ' Property list: statistics are fetched with an empty list type and filtered to
                ' the selected row's rkvid. Each match becomes "count text" and the pieces are
                ' joined with commas. Example: (3, "Erstellt") and (1, "Abgeschlossen") give "3
                ' Erstellt,1 Abgeschlossen".
                If cmbListType.SelectedValue = ListTypes.Liegenschaftsliste Then
                    If dgLiegObjList.SelectedRows IsNot Nothing AndAlso dgLiegObjList.SelectedRows.Count > 0 Then
                        Dim tblStatistic = DBLayer.SelectRundgaengeListStats(_dataSource, String.Empty)
                        Dim drLiegObj = DirectCast(dgLiegObjList.SelectedRows(0).DataBoundItem, DataRowView)
                        drLiegObj("STATUS_TEXT") = Join(tblStatistic.Rows.Cast(Of Object).[Select](Function(drStat) DirectCast(drStat, DataRow)).Where(Function(drStat) drStat("OBJ_ID").ToString() = drLiegObj("rkvid").ToString()).[Select](Function(drStat) drStat("ANZ_STATUS").ToString() & " " & drStat("STATUS_TEXT").ToString()).ToArray(), ",")
                        ' Accepting the change keeps the computed text from leaving the row in the
                        ' Modified state.
                        drLiegObj.Row.AcceptChanges()
                    End If
                Else
                    If cmbListType.SelectedValue = ListTypes.Anlagenliste Then

                        ' Asset list: refreshed only when the selected grid row is bound to the
                        ' row that changed. The statistics are matched on HID and on the AppSpace
                        ' of the selected list type.
                        If dgAnlagenList.SelectedRows IsNot Nothing AndAlso dgAnlagenList.SelectedRows.Count > 0 AndAlso dgAnlagenList.SelectedRows(0).DataBoundItem.Row Is e.Row Then
                            Dim listType = CType(cmbListType.SelectedItem("Name").ToString, String)
                            Dim tblStatistic = DBLayer.SelectRundgaengeListStats(_dataSource, listType)

                            Dim drLiegObj = DirectCast(dgAnlagenList.SelectedRows(0).DataBoundItem, DataRowView)
                            drLiegObj("STATUS_TEXT") = Join(tblStatistic.Rows.Cast(Of Object).[Select](Function(drStat) DirectCast(drStat, DataRow)).Where(Function(drStat) (drStat("HID").ToString() = drLiegObj("HID").ToString()) And (drStat("APPSPACE").ToString() = cmbListType.SelectedItem("AppSpace_UID").ToString())).[Select](Function(drStat) drStat("ANZ_STATUS").ToString() & " " & drStat("STATUS_TEXT").ToString()).ToArray(), ",")
                            drLiegObj.Row.AcceptChanges()
                        End If
                    End If
                End If

                ' The status text is written only for rows that still belong to a table.
                If e.Row.RowState <> DataRowState.Detached Then

                    Dim rgStatusBez As String = ""
                    ' Maps the numeric state to its display text. A value outside these cases
                    ' leaves the text empty.
                    Select Case e.Row("STATUSNUM")
                        Case DBLayer.RGStates.None : rgStatusBez = "Erstellt"
                        Case DBLayer.RGStates.ElementsAdded : rgStatusBez = "Daten hinzugefügt"
                        Case DBLayer.RGStates.CheckedOut : rgStatusBez = "Ausgecheckt"
                        Case DBLayer.RGStates.OnlineEditing : rgStatusBez = "Onlinebearbeitung"
                        Case DBLayer.RGStates.CheckedIn : rgStatusBez = "Eingecheckt"
                        Case DBLayer.RGStates.Closed : rgStatusBez = "Abgeschlossen"
                        Case DBLayer.RGStates.Deleted : rgStatusBez = "Gelöscht"
                    End Select
                    e.Row("STATUS_TEXT") = rgStatusBez

                End If

            Catch ex As Exception
                LogError(GetType(ucRGList), "Fehler beim Aktualisieren der Statusinfo.", ex)
            End Try

            ' Reset after the Try block, so a logged failure does not leave the handler switched
            ' off.
            m_RejectEvents = False
        End If
    End Sub

    ''' <summary>
    ''' The layout is switched only when the value differs from m_LastListType, which is updated
    ''' afterwards. For the asset list, the AppSpace_UID is stored, and the assets are loaded only
    ''' if a data source exists. Tours are reloaded for any non-null value, and LoadView runs even
    ''' when nothing is selected.
    ''' </summary>
    Private Sub cmbListType_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbListType.SelectedValueChanged
        If cmbListType.SelectedValue IsNot Nothing Then

            If m_LastListType <> cmbListType.SelectedValue Then
                Select Case cmbListType.SelectedValue
                    Case ListTypes.Liegenschaftsliste
                        splMain.Panel1Collapsed = False
                        dgLiegObjList.Visible = True
                        dgAnlagenList.Visible = False
                        dgFilterLiegObjList.Datagrid = dgLiegObjList
                        chkShowRGOnly.Text = TORTERIOResourceManager.SR.GetResource("BGH.Text$NURLIEGMITRG")
                    Case ListTypes.Rundgangsliste
                        ' The tour list only collapses the left panel and leaves the visibility of
                        ' both grids as it was.
                        splMain.Panel1Collapsed = True
                    Case ListTypes.Anlagenliste
                        splMain.Panel1Collapsed = False
                        dgLiegObjList.Visible = False
                        dgAnlagenList.Visible = True
                        dgFilterLiegObjList.Datagrid = dgAnlagenList
                        chkShowRGOnly.Text = TORTERIOResourceManager.SR.GetResource("BGH.Text$NURELEMENTMITRG")
                End Select
            End If

            m_LastListType = CType(cmbListType.SelectedValue, ListTypes)

            If m_LastListType = ListTypes.Anlagenliste Then
                SelectedAnlagenList = cmbListType.SelectedItem("AppSpace_UID").ToString()
                If _dataSource IsNot Nothing Then
                    LoadAnlagenListe()
                End If
            End If

            LoadRGList()
        End If

        LoadView()
    End Sub

    ''' <summary>
    ''' Reads the first selected tour row. The database status is updated first, then STATUSNUM is
    ''' mirrored into the local row so the grid shows it without a reload, and only then are
    ''' listeners notified.
    ''' </summary>
    Private Sub mnuEnableEmptyRGForGO_Click(sender As Object, e As System.EventArgs) Handles mnuEnableEmptyRGForGO.Click

        Dim row = DirectCast(dgRGList.SelectedRows(0).DataBoundItem, DataRowView).Row

        DBLayer.UpdateRundgangStatus(_dataSource, row("RG_ID"), DBLayer.RGStates.ElementsAdded, PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
        row("STATUSNUM") = DBLayer.RGStates.ElementsAdded

        RaiseSelectedRGChanged()
    End Sub

    Private Sub mnuCopyRG_Click(sender As Object, e As EventArgs) Handles mnuCopyRG.Click
        Try
            ' If SelectedRows is Nothing, the comparison yields Nothing, which If treats as False.
            If dgRGList.SelectedRows?.Count > 0 Then
                Select Case MsgBox("Wollen Sie die Begehung wirklich kopieren?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Begehung kopieren...")
                    Case MsgBoxResult.Yes
                        Dim rgid As Guid = dgRGList.SelectedRows(0).DataBoundItem("RG_ID")
                        BLL.FMBegehung.SOLVALIX_CopyRG(_dataSource, rgid, PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
                        ' The list is reloaded so that the new copy appears in it.
                        LoadRGList()
                End Select
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(ucRGList), "Fehler beim kopieren der Begehung", ex)
        End Try

    End Sub


    Private Sub chkShowDetails_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkShowDetails.CheckedChanged

        splRGList.Panel2Collapsed = Not chkShowDetails.Checked

    End Sub

    ''' <summary>
    ''' Saves the layout per list-type name and per current user. Filter-aware header cells store
    ''' their sort type as an integer string and their filter as checked values. Every column stores
    ''' its width and display index. For the tour list, dgl stays Nothing and nothing is saved.
    ''' </summary>
    Private Sub cmdSaveView_Click(sender As System.Object, e As System.EventArgs) Handles cmdSaveView.Click
        Try
            Dim dgl As AdvancedDataGridView = Nothing
            Select Case cmbListType.SelectedValue
                Case ListTypes.Liegenschaftsliste
                    dgl = dgLiegObjList
                Case ListTypes.Anlagenliste
                    dgl = dgAnlagenList
            End Select

            If dgl IsNot Nothing Then
                Dim filterCondition As String = dgl.FilterString
                Dim sortCondition As String = dgl.SortString

                For Each Col As DataGridViewColumn In dgl.Columns
                    If TypeOf (Col.HeaderCell) Is TORTERIO.ADGV.ADGVColumnHeaderCell Then
                        Dim header = TryCast(Col.HeaderCell, TORTERIO.ADGV.ADGVColumnHeaderCell)

                        'Save Sort
                        BLL.FMCommon.InsertFilterEinstellungen(_dataSource, ProvidedName, "SortierungEinstellung_" & cmbListType.SelectedItem("Name").ToString(), Col.Name.ToString(), CStr(CInt(header.ActiveSortType)), CStr(TORTERIOPlugIn.LROOESecurityProvider.CurrentUser.ID))

                        'Save
                        Dim strcheck As String = String.Empty
                        ' An empty filter string is stored when the "all" node is checked or
                        ' missing. Otherwise the checked node texts are joined with pipes.
                        ' Example: A checked, B unchecked, C checked gives "A|C" once the trailing
                        ' pipe is trimmed.
                        If header.FilterMenu.allsNode IsNot Nothing Then
                            If header.FilterMenu.allsNode.Checked = False Then
                                For Each tn As TripleTreeNode In header.FilterMenu.CheckListTree.Nodes
                                    If tn.Checked Then
                                        strcheck = strcheck & tn.Text & "|"
                                    End If
                                Next
                                strcheck = strcheck.TrimEnd(New Char() {"|"c})
                            End If
                        End If

                        BLL.FMCommon.InsertFilterEinstellungen(_dataSource, ProvidedName, "FilterEinstellung_" & cmbListType.SelectedItem("Name").ToString(), Col.Name.ToString(), strcheck, CStr(TORTERIOPlugIn.LROOESecurityProvider.CurrentUser.ID))
                    End If
                    BLL.FMWPFLayer.SaveListenansicht(_dataSource, ProvidedName, cmbListType.SelectedItem("Name").ToString(), TORTERIOPlugIn.LROOESecurityProvider.CurrentUser.ID, Col.Name.ToString(), "Width", CStr(Col.Width))
                    BLL.FMWPFLayer.SaveListenansicht(_dataSource, ProvidedName, cmbListType.SelectedItem("Name").ToString(), TORTERIOPlugIn.LROOESecurityProvider.CurrentUser.ID, Col.Name.ToString(), "Index", CStr(Col.DisplayIndex))

                Next
            End If


        Catch ex As Exception
            LogError(GetType(ucRGList), "Fehler beim Laden der Listenansicht.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Colors the cells of each row from PraevGS and PraevGel. Without PraevGS the default color
    ''' stays. With PraevGS but no PraevGel the cell is salmon. Otherwise it is yellow when PraevGS
    ''' is larger and green when it is not. Example: 4 against 2 gives yellow, and 2 against 2 gives
    ''' green.
    ''' </summary>
    Private Sub dgAnlagenList_CellFormatting(sender As Object, e As System.Windows.Forms.DataGridViewCellFormattingEventArgs) Handles dgAnlagenList.CellFormatting
        Try

            Dim rowView = DirectCast(dgAnlagenList.Rows(e.RowIndex).DataBoundItem, DataRowView)
            If Not IsDBNull(rowView("PraevGS")) Then
                If IsDBNull(rowView("PraevGel")) Then
                    e.CellStyle.BackColor = Color.LightSalmon
                Else
                    ' Both values are Object, so the comparison is late-bound on their runtime
                    ' types.
                    If rowView("PraevGS") > rowView("PraevGel") Then
                        e.CellStyle.BackColor = Color.LightYellow
                    Else
                        e.CellStyle.BackColor = Color.LightGreen
                    End If

                End If
            End If


        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' After the grid filter is cleared, the reload button is clicked so the data for the current
    ''' list type is fetched again.
    ''' </summary>
    Private Sub btnClearFilter_Click(sender As System.Object, e As System.EventArgs) Handles btnClearFilter.Click
        Try
            Dim dgl As AdvancedDataGridView = Nothing
            Select Case cmbListType.SelectedValue
                Case ListTypes.Liegenschaftsliste
                    dgl = dgLiegObjList
                Case ListTypes.Anlagenliste
                    dgl = dgAnlagenList
            End Select

            If dgl IsNot Nothing Then
                dgl.ClearFilter(False, Nothing)
                cmdReloadList.PerformClick()
            End If

        Catch ex As Exception
            LogError(GetType(ucRGList), "Fehler beim Löschen der Filter.", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Reloads from the database for the property list and the asset list. For the tour list,
    ''' nothing happens.
    ''' </summary>
    Private Sub cmdReloadList_Click(sender As System.Object, e As System.EventArgs) Handles cmdReloadList.Click
        Try
            Select Case cmbListType.SelectedValue
                Case ListTypes.Liegenschaftsliste
                    Dim dgl As AdvancedDataGridView = dgLiegObjList
                    LoadLiegObjList()
                Case ListTypes.Anlagenliste
                    Dim dgl As AdvancedDataGridView = dgAnlagenList
                    LoadAnlagenListe()
            End Select


        Catch ex As Exception
            LogError(GetType(ucRGList), "Fehler beim Laden der Liste.", ex)
        End Try

    End Sub

    Private Sub cmdReport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdReport.Click

    End Sub

    ''' <summary>
    ''' Opens the report form modally and disposes it afterwards.
    ''' </summary>
    Private Sub mnuReport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuReport.Click


        Dim report As New ReportSOLVALIX
        If (SelectedAnlagenList <> String.Empty) Then


            ' Like "####_*" requires four digits followed by an underscore. Example: "2023_Infra"
            ' gives the year 2023.
            If (SelectedAnlagenList Like "####_*") Then
                Dim jahr As Integer = SelectedAnlagenList.Substring(0, 4)
                report.AstJahr = jahr
            End If


        End If
        ' Each selected row overwrites HID and the name text, so with several rows selected the
        ' last one enumerated wins.
        For Each row As DataGridViewRow In dgAnlagenList.SelectedRows
            report.HID = row.DataBoundItem("ORIG_HID")
            report.tbAst.Text = row.DataBoundItem("Name")
        Next

        report.ShowDialog()
        report.Dispose()
    End Sub
    ''' <summary>
    ''' Opens a report window for a fixed report on the control's connection. It passes the current
    ''' user's Name as the server argument and hooks UpdateReportDataSet to supply data.
    ''' </summary>
    Private Sub mnuReportEinsatzSFK_Click(sender As Object, e As System.EventArgs) Handles mnuReportEinsatzSFK.Click


        Try

            Dim _server = PlugInManager.Instance.SecurityProvider.CurrentUser.Name
            Dim _logonUsers() As String = New String() {"000000-000-000"}
            Dim _pwd As String = ""


            Dim _reportsPath As String = PlugInManager.ReportsPath
            Dim _Report As New FReports(_reportsPath,
                                    "BGH",
                                    _logonUsers,
                                    _dataSource.Connection,
                                    _pwd,
                                    _server,
                                    ReportWindowStyle.BGFull_FormFull,
                                    EnumReportAusgabe.StandardReport)

            _Report.Filter = FReports.FilterScope.Custom


            AddHandler _Report.UpdateReportDataSetEvent, AddressOf UpdateReportDataSet

            _Report.StartPosition = FormStartPosition.CenterScreen
            ' The window is shown first, then the report is chosen and every selection control is
            ' disabled before RunReport starts it.
            _Report.Show()

            _Report.SelectedReport = "Einsatzzeiten SFK"
            _Report.SelectReportEnabled = False

            _Report.SelElemEnabled = False
            _Report.SelGesEnabled = False
            _Report.SelLiegEnabled = False
            _Report.SelObjEnabled = False

            _Report.RunReport()

        Catch ex As Exception
            LogHandler.ShowError(GetType(ucRGList), "Fehler beim Erstellen des Berichts.", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Checks every tour row for the reports. m_RejectEvents is held for the whole loop so the
    ''' row-change handler skips the events this causes, and the flag is cleared outside the Try
    ''' block even on failure.
    ''' </summary>
    Private Sub cmsAllReport_Click(sender As Object, e As EventArgs) Handles cmsAllReport.Click
        Try
            m_RejectEvents = True
            If dgRGList?.Rows.Count > 0 Then
                For Each drg As DataGridViewRow In dgRGList.Rows
                    drg.Cells(colRG_IsChecked.Name).Value = True
                Next

            End If
        Catch ex As Exception
            LogError(GetType(ucRGList), "Fehler beim Wählen für Berichte.", ex)
        End Try
        m_RejectEvents = False

    End Sub


    ''' <summary>
    ''' cmbListType.SelectedValue is compared with these members and cast to this type, so the
    ''' combo's values must be these numbers.
    ''' </summary>
    Public Enum ListTypes
        Liegenschaftsliste = 1
        Rundgangsliste = 2
        Anlagenliste = 3

    End Enum

End Class
