' Manages the list half of the ucRGList control: it fills the plant grid, loads the Rundgang table
' for whichever property, plant or overall list is active, and keeps that table and its grid
' current. Selection changes in the property or plant grid call LoadRGList. LoadRGList rebuilds
' m_RgTable from DBLayer, filters it, fills derived columns and status images, binds it to
' dgRGList and then runs OnSelectedRGChanged. OnSelectedRGChanged loads the detail data for the
' selected Rundgang, sets edit rights from the security policy and raises SelectedRGChanged. The
' shared flag m_RejectEvents keeps grid events from re-entering these routines while the table is
' rebuilt or an edit is saved. ReloadRG and DeleteRG patch single rows of m_RgTable without a full
' reload.
Imports TORTERIO.XMLStructure
Imports TORTERIO.XMLStructure.DataCompare
Imports TORTERIO.ADGV
Imports TORTERIO.PlugInLib
Imports TORTERIO.RKVView.RKVViewBLL
Imports TORTERIOPlugIn
Imports ISHOESecDotNet
Imports TORTERIO.RKVView.CommonUIControls

Partial Public Class ucRGList
    Inherits UserControl

    ''' <summary>
    ''' Only whether a row is selected matters here, because LoadRGList reads the selected row again
    ''' itself. With no selection the Rundgang grid is unbound and m_RgTable dropped, so RgTable
    ''' returns Nothing. Errors are shown to the user instead of leaving the event.
    ''' </summary>
    Private Sub dgLiegObjList_SelectionChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dgLiegObjList.SelectionChanged
        Try
            If (Me.dgLiegObjList.SelectedRows.Count > 0) Then
                Dim liegObjRow As DataRowView = CType(Me.dgLiegObjList.SelectedRows(0).DataBoundItem, System.Data.DataRowView)

                Me.LoadRGList()
            Else
                Me.dgRGList.DataSource = Nothing

                m_RgTable = Nothing
            End If

        Catch ex As Exception
            TORTERIO.LogHandler.ShowError(GetType(ucRGList), "Fehler beim Laden der Rundgangsliste.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the active upper list so the checkbox filter takes effect. Nothing happens before
    ''' m_Initialized is set, and the Rundgangsliste type has no upper list to reload.
    ''' </summary>
    Private Sub chkShowRGOnly_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkShowRGOnly.CheckedChanged
        If m_Initialized Then
            If m_LastListType = ListTypes.Liegenschaftsliste Then
                Me.LoadLiegObjList()
            End If
            If m_LastListType = ListTypes.Anlagenliste Then
                Me.LoadAnlagenListe()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs only while the plant list is active. The list type is the Name column of the combo's
    ''' selected item, or Nothing when that value is missing.
    ''' </summary>
    Private Sub LoadAnlagenListe()
        If m_LastListType = ListTypes.Anlagenliste Then
            Dim ListType As String = (If((Me.cmbListType.SelectedItem("Name") IsNot Nothing), Me.cmbListType.SelectedItem("Name").ToString(), Nothing))

            Dim dsAnlList As DataTable = DBLayer.SelectAnlagenliste(_dataSource, ListType)

            If (dsAnlList IsNot Nothing) Then
                If Me.chkShowRGOnly.Checked Then
                    Dim dt As DataTable = DBLayer.SelectRundgaengeAnlagenList(_dataSource)
                    If dt IsNot Nothing Then
                        If dt.Rows.Count > 0 Then

                            ' Plant rows whose HID has no match in the Rundgang plant list are
                            ' marked deleted. For example, plants A, B and C with only B in the
                            ' Rundgang list leave just B. If that list is Nothing or empty, no row
                            ' is filtered out.
                            For Each dtr As DataRow In dsAnlList.Rows
                                Dim drs() As DataRow
                                drs = dt.Select("HID='" & dtr("HID").ToString & "'")
                                If drs Is Nothing OrElse drs.Length = 0 Then
                                    dtr.Delete()


                                End If
                            Next
                        End If
                    End If
                End If
                ' Removes the rows marked above before the status texts are computed for the rest.
                dsAnlList.AcceptChanges()
                UpdateAnlagenListRGStates(dsAnlList)
            End If
            ' Columns are rebuilt on every load, one read-only text column per DataColumn with a
            ' non-empty caption. Caption defaults to ColumnName, so only columns given an empty
            ' caption stay hidden. STATUS_TEXT becomes visible through its "Status Info" caption.
            ' Programmatic sort mode means header clicks do not sort by themselves.
            Me.dgAnlagenList.Columns.Clear()
            If (dsAnlList IsNot Nothing) Then
                For Each dc As DataColumn In dsAnlList.Columns
                    If dc.Caption <> String.Empty Then
                        Dim colText As New DataGridViewTextBoxColumn
                        colText.HeaderText = dc.Caption
                        colText.DataPropertyName = dc.ColumnName
                        colText.Name = dc.ColumnName
                        colText.AutoSizeMode = DataGridViewAutoSizeColumnMode.NotSet
                        colText.ReadOnly = True
                        colText.SortMode = DataGridViewColumnSortMode.Programmatic
                        Me.dgAnlagenList.Columns.Add(colText)
                    End If
                Next

                ' A trailing empty column with Fill mode takes up whatever width the data columns
                ' leave.
                Dim c As DataGridViewTextBoxColumn
                c = New DataGridViewTextBoxColumn
                c.Name = "colFill"
                c.HeaderText = ""
                c.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                Me.dgAnlagenList.Columns.Add(c)

            End If
            Tools.DataGridViewServiceProvider.Fill(Me.dgAnlagenList, dsAnlList)
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as the property grid: a selection reloads the Rundgang list, and no selection
    ''' clears it.
    ''' </summary>
    Private Sub dgAnlagenList_SelectionChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dgAnlagenList.SelectionChanged
        Try
            If (Me.dgAnlagenList.SelectedRows.Count > 0) Then
                Me.LoadRGList()
            Else
                Me.dgRGList.DataSource = Nothing

                m_RgTable = Nothing
            End If

        Catch ex As Exception
            TORTERIO.LogHandler.ShowError(GetType(ucRGList), "Fehler beim Laden der Rundgangsliste.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The table currently bound to dgRGList. It is Nothing before the first load and after a
    ''' selection is cleared.
    ''' </summary>
    Public ReadOnly Property RgTable() As DataTable
        Get
            Return m_RgTable
        End Get
    End Property

    ' Statusbild der Zeile entsprechend dem Rundgangstatus setzen
    Public Sub SetRowImage(ByRef row As DataRow)
        ' Adds the StatusImg column on demand, so this also works for rows from tables that
        ' LoadRGList did not prepare. The image cache is built on first use, and a state without a
        ' cached image gets Nothing.
        If row IsNot Nothing Then
            If Not row.Table.Columns.Contains("StatusImg") Then
                row.Table.Columns.Add("StatusImg", GetType(Bitmap))
            End If
            If m_RowImages Is Nothing Then
                CreateRowImage()
            End If
            Dim img As Bitmap = Nothing
            If m_RowImages.ContainsKey(CType(row("STATUSNUM"), DBLayer.RGStates)) Then
                img = m_RowImages(CType(row("STATUSNUM"), DBLayer.RGStates))
            End If
            row("StatusImg") = img
        End If
    End Sub

    ' Statusbilder für die Rundgangstati erzeugen
    Public Sub CreateRowImage()
        ' Replaces any earlier cache with one 16x16 bitmap per state, scaling larger resources
        ' such as the 32-pixel checkmark down. Each key is added once, so Add cannot hit a
        ' duplicate.
        m_RowImages = New Dictionary(Of DBLayer.RGStates, Bitmap)
        m_RowImages.Add(DBLayer.RGStates.CheckedIn, New Bitmap(My.Resources.ArrowCheckIn, New Size(16, 16)))
        m_RowImages.Add(DBLayer.RGStates.CheckedOut, New Bitmap(My.Resources.ArrowCheckOut, New Size(16, 16)))
        m_RowImages.Add(DBLayer.RGStates.Closed, New Bitmap(My.Resources.base_checkmark_32, New Size(16, 16)))
        m_RowImages.Add(DBLayer.RGStates.Deleted, New Bitmap(My.Resources.Delete_16, New Size(16, 16)))
        m_RowImages.Add(DBLayer.RGStates.ElementsAdded, New Bitmap(My.Resources.ApplyElements, New Size(16, 16)))
        m_RowImages.Add(DBLayer.RGStates.None, New Bitmap(My.Resources.Plus_16, New Size(16, 16)))
        m_RowImages.Add(DBLayer.RGStates.OnlineEditing, New Bitmap(My.Resources.PlugIn, New Size(16, 16)))
    End Sub

    ' Einzelnen Rundgang neu laden und in der Liste ersetzen
    Public Sub ReloadRG(ByVal rgId As Guid)
        ' Fetches the current database row for the Rundgang. If nothing comes back or no table is
        ' loaded, only the repaint at the end runs.
        Dim dtOnline As DataTable = DBLayer.SelectRundgangOnline(_dataSource, rgId)
        If dtOnline IsNot Nothing AndAlso dtOnline.Rows.Count > 0 AndAlso m_RgTable IsNot Nothing Then
            Dim drs() As DataRow = m_RgTable.Select("RG_ID='" & dtOnline.Rows(0)("RG_ID").ToString & "'")
            If drs IsNot Nothing AndAlso drs.Length > 0 Then
                ' An existing row with the same RG_ID is removed and accepted first, so the table
                ' never holds two copies of that Rundgang.
                drs(0).Delete()
                m_RgTable.AcceptChanges()
            End If
            ' The fetched values are copied by position into a new row at the end of the table, so
            ' both tables must list their columns in the same order.
            Dim newRow As DataRow = m_RgTable.Rows.Add(dtOnline.Rows(0).ItemArray)
            ' Rundgang ausgecheckt -> Namen des Bearbeiters aufbereiten
            If newRow("STATUSNUM") = DBLayer.RGStates.CheckedOut AndAlso Not IsDBNull(newRow("CheckoutUID")) AndAlso IsNumeric(newRow("CheckoutUID")) Then
                ' Same conversion as in LoadRGList: the converter gets only the value, and the
                ' checkout date stands in as the last update date.
                newRow("LastUpdateUser") = m_UIDNameConverter.Convert(newRow("CheckoutUID"), Nothing, Nothing, Nothing)
                newRow("LastUpdateDate") = newRow("CheckoutDAT")
            End If
            SetRowImage(newRow)
            ' Accepting after the edits marks the new row unchanged.
            m_RgTable.AcceptChanges()
            Me.dgRGList.ClearSelection()
            ' Finds the grid row bound to the new DataRow by reference. It selects that row and
            ' makes its status-image cell current so the reloaded Rundgang stays highlighted.
            For Each dgvRow As DataGridViewRow In Me.dgRGList.Rows
                If dgvRow.DataBoundItem.row Is newRow Then
                    Me.dgRGList.CurrentCell = dgvRow.Cells(colStatusImg.Name)
                    dgvRow.Selected = True
                    Exit For
                End If
            Next
        End If
        ' Forces an immediate repaint of the grid areas invalidated above.
        Me.dgRGList.Update()
    End Sub

    ' Anlagenliste mit aktuellen Rundgangstati aktualisieren
    Public Sub UpdateAnlagenListRGStates(ByVal dt As DataTable)
        ' Only has an effect for the plant list. Each plant gets one text of "count status" pairs
        ' joined by commas. For example, stats rows (H1, 2, open), (H1, 1, closed) and (H2, 3,
        ' open) give H1 "2 open,1 closed" and H2 "3 open". Plants without stats get an empty text.
        If m_LastListType = ListTypes.Anlagenliste Then
            Dim ListType As String = Me.cmbListType.SelectedItem("Name").ToString()
            ' Rundgangsliste laden
            Dim dsStats As DataTable = DBLayer.SelectRundgaengeListStats(_dataSource, ListType)

            ' When called with Nothing, the method works on the table already bound to the plant
            ' grid, which must be a DataTable.
            If dt Is Nothing Then dt = CType(Me.dgAnlagenList.DataSource, DataTable)
            ' The column is created only once, and its non-empty caption makes LoadAnlagenListe
            ' build a grid column for it.
            If Not dt.Columns.Contains("STATUS_TEXT") Then
                dt.Columns.Add("STATUS_TEXT")
                dt.Columns("STATUS_TEXT").Caption = "Status Info"
            End If

            ' The first dictionary collects the pairs per HID in the order of the stats rows, and
            ' the second holds the joined text per HID.
            Dim DicAnlRgState As New Dictionary(Of String, List(Of String))
            Dim DicAstRgStateText As New Dictionary(Of String, String)
            For Each row In dsStats.Rows
                Dim HID As String = row("HID").ToString
                If Not DicAnlRgState.ContainsKey(HID) Then DicAnlRgState.Add(HID, New List(Of String))
                DicAnlRgState(HID).Add(row("ANZ_STATUS").ToString & " " & row("STATUS_TEXT").ToString)
            Next

            For Each AnlRGState As KeyValuePair(Of String, List(Of String)) In DicAnlRgState
                Dim strType() As String = AnlRGState.Value.ToArray
                DicAstRgStateText.Add(AnlRGState.Key, Join(strType, ","))
            Next

            For Each drv As DataRow In dt.Rows
                Dim LiegObjId As String = drv("HID").ToString
                If DicAstRgStateText.ContainsKey(LiegObjId) Then
                    drv("STATUS_TEXT") = DicAstRgStateText(LiegObjId)
                Else
                    drv("STATUS_TEXT") = ""
                End If
            Next
            ' Marks the status text edits as accepted, so the rows are left unchanged.
            dt.AcceptChanges()
        End If
    End Sub

    ' Nach dem Löschen eines Rundganges: Zeile aus der Rundgangsliste entfernen
    Public Sub DeleteRG(ByVal rgId As Guid)
        ' Removes the first row with the given RG_ID and does nothing when none matches. m_RgTable
        ' must already be loaded.
        Dim drs() As DataRow
        drs = m_RgTable.Select("RG_ID='" & rgId.ToString & "'")
        If drs IsNot Nothing AndAlso drs.Length > 0 Then
            drs(0).Delete()
            m_RgTable.AcceptChanges()
        End If
    End Sub

    ' Rundgangsliste laden und aktuellen Status berücksichtigen
    Private Sub LoadRGList()
        ' Suppresses the grid's selection and cell events while the table is rebuilt. It is
        ' cleared again before OnSelectedRGChanged, and in any case when loading ends.
        m_RejectEvents = True
        Try
            ' The old table is unhooked before disposal and the new one is hooked at the end, so
            ' only the current table reports RowChanged.
            If (Not m_RgTable Is Nothing) Then
                RemoveHandler m_RgTable.RowChanged, AddressOf m_RgTable_RowChanged
                m_RgTable.Dispose()
                m_RgTable = Nothing
            End If
        

            ' The data source depends on the list type. The property list selects by the chosen
            ' rkvid, the Rundgangsliste selects all, and the plant list selects by hid and
            ' SelectedAnlagenList. If no row is selected, m_RgTable stays Nothing and the grid is
            ' unbound.
            If m_LastListType = ListTypes.Liegenschaftsliste Then
                If (Me.dgLiegObjList.SelectedRows.Count > 0) Then
                    Dim liegObjRow As DataRowView = CType(Me.dgLiegObjList.SelectedRows(0).DataBoundItem, System.Data.DataRowView)
                    ' Rundgangsliste laden
                    m_RgTable = DBLayer.SelectRundgangListe(_dataSource, liegObjRow("rkvid").ToString)
                End If

            Else
                If m_LastListType = ListTypes.Rundgangsliste Then

                    ' Rundgangsliste laden
                    Me.m_RgTable = DBLayer.SelectRundgangListe(_dataSource)

                ElseIf m_LastListType = ListTypes.Anlagenliste Then
                    If (Me.dgAnlagenList.SelectedRows.Count > 0) Then
                        Dim anlagenRow As DataRowView = CType(Me.dgAnlagenList.SelectedRows(0).DataBoundItem, System.Data.DataRowView)
                        ' Rundgangsliste laden
                        Me.m_RgTable = DBLayer.SelectRundgangListeForHID(_dataSource, anlagenRow("hid").ToString, SelectedAnlagenList)
                    End If
                End If

            End If

            ' Apply visibility and closed filter flags for initial load
            If (Not m_RgTable Is Nothing) Then
                ' Columns shown by the grid but not delivered by the query are added here, before
                ' the rows are filled.
                If Not m_RgTable.Columns.Contains("Information") Then
                    m_RgTable.Columns.Add("Information", GetType(String))
                End If
                If Not m_RgTable.Columns.Contains("IS_CHECKED") Then
                    m_RgTable.Columns.Add("IS_CHECKED", GetType(Boolean))
                End If
                If Not m_RgTable.Columns.Contains("StatusImg") Then
                    m_RgTable.Columns.Add("StatusImg", GetType(Bitmap))
                End If

                ' Information is composed only when all three columns exist. The check runs once,
                ' not per row.
                Dim concatColsArePresent = (m_RgTable.Columns.Contains("Information") AndAlso m_RgTable.Columns.Contains("Ast_Name") AndAlso m_RgTable.Columns.Contains("Description"))

                For Each drwRg As DataRow In Me.m_RgTable.Rows
                    ' Get current RG state
                    Dim rgState As Object = drwRg("STATUSNUM")

                    ' Row deleted, closed and invisible ?
                    If (Not Me.chkShowDeleted.Checked OrElse Not Me.chkShowClosed.Checked) Then
                        ' Yes -> Delete row
                        If ((rgState = DBLayer.RGStates.Deleted AndAlso Not Me.chkShowDeleted.Checked) OrElse (rgState = DBLayer.RGStates.Closed AndAlso Not Me.chkShowClosed.Checked)) Then
                            ' A row goes when it is Deleted and deleted rows are hidden, or Closed
                            ' and closed rows are hidden. With only "show closed" checked, for
                            ' example, Deleted rows are removed and Closed rows stay.
                            drwRg.Delete()
                        End If
                    End If

                    ' Rows just marked deleted are skipped, because their current values can no
                    ' longer be read.
                    If (drwRg.RowState <> DataRowState.Deleted) Then
                        ' Rundgang ausgecheckt -> Namen des Bearbeiters aufbereiten
                        If ((rgState = DBLayer.RGStates.CheckedOut) AndAlso Not CBool(IsDBNull(drwRg("CheckoutUID")))) Then
                            If (IsNumeric(drwRg("CheckoutUID"))) Then
                                drwRg("LastUpdateUser") = m_UIDNameConverter.Convert(drwRg("CheckoutUID"), Nothing, Nothing, Nothing)
                                drwRg("LastUpdateDate") = drwRg("CheckoutDAT")
                            End If
                        End If

                        If (concatColsArePresent) Then
                            ' For example, Ast_Name "Pump 3" and Description "north" give "Pump
                            ' 3,north". A null Description gives just "Pump 3".
                            drwRg("Information") = drwRg("Ast_Name") & (If(Not IsDBNull(drwRg("Description")), "," & drwRg("Description"), ""))
                        End If

                        ' A non-empty text from DBLayer.SelectRundgangInformation replaces the
                        ' composed text, at the cost of one database call per row.
                        Dim RgInfoFromXML As String = DBLayer.SelectRundgangInformation(_dataSource, CType(drwRg("RG_ID"), Guid), CType(drwRg("RG_TYP_ID"), Integer))
                        If (RgInfoFromXML <> String.Empty) Then
                            drwRg("Information") = RgInfoFromXML
                        End If

                        SetRowImage(drwRg)
                    End If
                Next

                ' Removes the filtered rows and accepts the derived values before binding. Because
                ' RowChanged is hooked only afterwards, these edits do not reach
                ' m_RgTable_RowChanged.
                Me.m_RgTable.AcceptChanges()

                ' Datasource an List binden
                Tools.DataGridViewServiceProvider.Fill(Me.dgRGList, Me.m_RgTable)

                ' Handler für Änderungen im RG-Table erstellen
                AddHandler m_RgTable.RowChanged, AddressOf Me.m_RgTable_RowChanged

                ' Cleared before OnSelectedRGChanged so that the event raised at its end is not
                ' suppressed.
                m_RejectEvents = False
                OnSelectedRGChanged()
            Else
                ' When no table could be loaded, the grid is emptied and OnSelectedRGChanged is
                ' not called.
                Me.dgRGList.DataSource = Nothing
            End If
        Finally
            ' Resets the flag even when loading throws, so grid events are not blocked for good.
            m_RejectEvents = False
        End Try
    End Sub

    ''' <summary>
    ''' m_RejectEvents is set while the edit is handled, so row changes made by ReloadRG do not
    ''' re-enter this handler. Header cells with a RowIndex of -1 are ignored.
    ''' </summary>
    Private Sub dgRGList_CellValueChanged(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgRGList.CellValueChanged
        If (Not m_RejectEvents) Then
            Me.m_RejectEvents = True
            Try
                If e.RowIndex >= 0 Then
                    Dim rgRow As DataRow = CType(dgRGList.Rows(e.RowIndex).DataBoundItem, System.Data.DataRowView).Row
                    If (dgRGList.Columns(e.ColumnIndex) Is colRG_IsChecked) Then
                        ' Toggling the check column reloads the row only for states other than
                        ' CheckedIn, Closed and OnlineEditing, such as None, CheckedOut,
                        ' ElementsAdded and Deleted.
                        If (rgRow("STATUSNUM") <> DBLayer.RGStates.CheckedIn AndAlso rgRow("STATUSNUM") <> DBLayer.RGStates.Closed AndAlso rgRow("STATUSNUM") <> DBLayer.RGStates.OnlineEditing) Then
                            ReloadRG(rgRow("RG_ID"))
                        End If
                    Else
                        ' Update DB with changes if needed
                        DBLayer.UpdateRundgangBeschreibungKurz(_dataSource, rgRow("RG_ID"), rgRow("BESCHREIBUNG").ToString, (TORTERIOPlugIn.DRARALIOSecurityProvider.CurrentUser.ID))
                        ' All three updates run with the current user's ID, whichever editable
                        ' column changed.
                        DBLayer.UpdateRundgangBeschreibung(_dataSource, rgRow("RG_ID"), rgRow("BESCHREIBUNG_LANG").ToString, (TORTERIOPlugIn.DRARALIOSecurityProvider.CurrentUser.ID))
                        DBLayer.UpdateRundgangDatum(_dataSource, rgRow("RG_ID"), rgRow("BEGINN_DT"), rgRow("ENDE_DT"), rgRow("BEAUF_DT"), (TORTERIOPlugIn.DRARALIOSecurityProvider.CurrentUser.ID))

                        ' Redaw grid to reflect stati etc.
                        If (dgRGList.Columns(e.ColumnIndex) Is colRG_Abgeschl) Then
                            PlugInManager.Instance.SecurityProvider.GetInheritedSecPolicy(Me.ProvidedName)
                            ' A change in the closed column also reloads the row, so its status,
                            ' colour and image follow the new database state.
                            ReloadRG(rgRow("RG_ID"))
                        End If
                    End If
                End If
            Catch ex As Exception
                TORTERIO.LogHandler.ShowError(GetType(ucRGList), "Fehler beim Speichern des Rundgangs.", ex)
            End Try

            ' Reached after the catch as well, so a failed save does not leave events blocked.
            m_RejectEvents = False
        End If
    End Sub

    Private Sub dgRGList_SelectionChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dgRGList.SelectionChanged
        ' Selection changes during a load are ignored, because LoadRGList calls
        ' OnSelectedRGChanged itself once binding is done.
        If (Not m_RejectEvents) Then
            OnSelectedRGChanged()
        End If
    End Sub

    ''' <summary>
    ''' Starts from the most restrictive state (menu off, person tab off, grid read-only) and widens
    ''' it only when the policy allows.
    ''' </summary>
    Private Sub OnSelectedRGChanged()
        Dim rgRow As DataRow = Nothing
        Me.mnuEnableEmptyRGForGO.Enabled = False

        If (Me.dgRGList.SelectedRows.Count > 0) Then
            ' Rundgang ist ausgewählt

            ' Personentab ersteinmal deaktivieren
            Me.tabPersons.Enabled = False
            Me.dgRGList.ReadOnly = True

            ' ausgewählte Row auslesen
            Dim rgDRV As DataRowView = CType(Me.dgRGList.SelectedRows(0).DataBoundItem, System.Data.DataRowView)
            rgRow = rgDRV.Row

            ' Abschnitte laden und anzeigen
            Me.LoadRGAbschn(rgRow("RG_ID"))

            ' Personentypen einlesen und Tabs erzeugen
            LoadPersTypen(rgRow("RG_ID"))

            ' Personentypen einlesen und Tabs erzeugen
            LoadPersTypen(rgRow("RG_ID"))

            ' Personentab nur bei Rollen <= 200 uneingeschränkt aktivieren
            If m_Pol?.AllowWrite Then
                ' Roles at or below 200 edit freely. Higher roles edit only when their PNR appears
                ' in a person row, or when no row holds a PNR at all, which includes an empty
                ' result. With a Nothing policy, m_Pol?.AllowWrite is Nothing and the Else branch
                ' locks everything.
                If m_Pol.GroupLevel <= 200 Then
                    tabPersons.Enabled = True
                    Me.dgRGList.ReadOnly = False
                    SetColumnsReadOnly()
                Else
                    ' höhere Rollen dürfen nur in Rundgängen auf Personen zugreifen, in denen sie als Begeher registriert sind    
                    Dim dt As DataTable = DBLayer.SelectRundgangPersonen(_dataSource, rgRow("RG_ID"))
                    Dim personenIsPresent As Boolean = False
                    For Each dtr As DataRow In dt.Rows
                        ' One row with a non-blank PNR is enough to stop the no-persons rule below
                        ' from applying.
                        If dtr("PERSON_PNR").ToString.Trim <> String.Empty Then
                            personenIsPresent = True
                        End If
                        ' PERSON_PNR holds PNRs separated by ";". Case-insensitive match on one of
                        ' them; an empty PNR matches none.
                        If TORTERIOPlugIn.DRARALIOSecurityProvider.CurrentUser.PNR <> String.Empty AndAlso Array.IndexOf(dtr("PERSON_PNR").ToString.ToLower.Split(";"c), TORTERIOPlugIn.DRARALIOSecurityProvider.CurrentUser.PNR.ToLower) >= 0 Then
                            ' That is me
                            tabPersons.Enabled = True
                            Me.dgRGList.ReadOnly = False
                            SetColumnsReadOnly()
                        End If

                    Next
                    ' Es gibt keine Person im aktuellen RundGang: Personenpflege erlauben
                    If Not personenIsPresent Then
                        tabPersons.Enabled = True
                        Me.dgRGList.ReadOnly = False
                        SetColumnsReadOnly()
                    End If

                End If
                ' The menu entry for empty Rundgänge is enabled only for state None and only with
                ' write permission.
                If rgRow("STATUSNUM") = DBLayer.RGStates.None Then
                    Me.mnuEnableEmptyRGForGO.Enabled = True
                End If

            Else
                Me.tabPersons.Enabled = False
                Me.dgRGList.ReadOnly = True
            End If

        Else
            ' Kein Rundgang ist ausgewählt

            ' Abschnitte deaktivieren
            ClearRGAbschnList()

            ' Personentypen deaktivieren
            PersonenTextboxenRuecksetzen()

            ' Personentab deaktivieren
            Me.tabPersons.Enabled = False
            Me.dgRGList.ReadOnly = True

        End If

        ' Raised on every path, including when no Rundgang is selected, in which case the row
        ' passed is Nothing.
        RaiseSelectedRGChanged()
    End Sub

    Public Sub RaiseSelectedRGChanged()
        If (Not m_RejectEvents) Then
            ' Passes the DataRow behind the first selected grid row, or Nothing without a
            ' selection. The event is suppressed while m_RejectEvents is set.
            RaiseEvent SelectedRGChanged(Me, New SelectedRGChangedEventArgs(CType(If(Me.dgRGList.SelectedRows.Count > 0, Me.dgRGList.SelectedRows(0).DataBoundItem.Row, Nothing), System.Data.DataRow)))
        End If
    End Sub

    Private Sub SetColumnsReadOnly()
        ' Called after the grid is made writable, so these columns stay locked. Columns not listed
        ' follow the grid's ReadOnly setting.
        colTyp.ReadOnly = True
        colRG_Abgeschl.ReadOnly = True
        colRG_Abgeschl_DT.ReadOnly = True
        colInfo.ReadOnly = True
        colLastUpdDate.ReadOnly = True
        colLastUpdUser.ReadOnly = True
    End Sub

    Private Sub dgRGList_CellFormatting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellFormattingEventArgs) Handles dgRGList.CellFormatting
        Try
            Dim drw As DataRowView = CType(dgRGList.Rows(e.RowIndex).DataBoundItem, System.Data.DataRowView)

            ' The background colour follows STATUSNUM. None, OnlineEditing and Deleted keep the
            ' default colour.
            Select Case CType(drw("STATUSNUM"), Integer)
                Case DBLayer.RGStates.ElementsAdded
                    e.CellStyle.BackColor = Color.FromArgb(253, 255, 223)
                Case DBLayer.RGStates.CheckedOut
                    e.CellStyle.BackColor = Color.LightSkyBlue
                Case DBLayer.RGStates.CheckedIn
                    e.CellStyle.BackColor = Color.PaleVioletRed
                Case DBLayer.RGStates.Closed
                    ' Closed rows lock every cell except the check column each time a cell is
                    ' formatted, so a closed Rundgang can still be ticked but not edited.
                    If dgRGList.Columns(e.ColumnIndex) IsNot colRG_IsChecked Then
                        Me.dgRGList.Rows(e.RowIndex).Cells(e.ColumnIndex).ReadOnly = True
                    End If

                    e.CellStyle.BackColor = Color.LightSeaGreen
                Case DBLayer.RGStates.None
                Case DBLayer.RGStates.OnlineEditing
                Case DBLayer.RGStates.Deleted

            End Select
            ' The status image cell gets the row's STATUS_TEXT as its tooltip.
            If e.ColumnIndex = Me.colStatusImg.Index Then
                CType(Me.dgRGList.Rows(e.RowIndex).Cells(e.ColumnIndex), DataGridViewImageCell).ToolTipText = drw("STATUS_TEXT").ToString
            End If

        Catch ex As Exception
        End Try

    End Sub

End Class
