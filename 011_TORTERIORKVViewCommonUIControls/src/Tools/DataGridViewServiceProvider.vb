' Attaches shared behaviour to WinForms DataGridViews: a common look, a small corner button that
' opens a ucDGVSPFunc panel for Excel export and printing, and a Fill helper that rebinds data
' while keeping scroll position, selection and sort. Each grid gets a GUID string key in m_Grids
' the first time it is looked up. The other dictionaries hang the grid's button, panel and scroll
' bars off that same key, and those controls carry the key in their Tag so event handlers can find
' their grid again. After Register, mouse, key and scroll-bar events show, toggle and reposition
' the button and panel. All state is Shared, so one set of dictionaries serves every grid in the
' process until each grid is disposed.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.ComponentModel
Imports TORTERIO.Tools
Imports System.IO
Imports TORTERIO.BLL.Report

Namespace Tools
    Public Class DataGridViewServiceProvider

        ''' <summary>
        ''' Registered grids by their GUID key; every other dictionary here uses the same key, so a
        ''' grid's entries are found by first resolving its key through GetOrRegisterDGVKey.
        ''' </summary>
        Private Shared m_Grids As New Dictionary(Of String, DataGridView)
        ''' <summary>
        ''' The open function panel per grid key. An entry exists only while the panel is shown, so
        ''' ContainsKey doubles as the "panel is open" test in the click and mouse handlers.
        ''' </summary>
        Private Shared m_GridExtControls As New Dictionary(Of String, UserControl)
        ''' <summary>
        ''' The 15x15 corner button per grid key; it is created hidden and is shown only by
        ''' OnMouseMove.
        ''' </summary>
        Private Shared m_GridExtControlsButtons As New Dictionary(Of String, Button)
        ''' <summary>
        ''' The grid's own built-in scroll bars, captured from dgv.Controls, used only to offset the
        ''' button and panel so they do not sit on top of a visible scroll bar.
        ''' </summary>
        Private Shared m_VScrollBars As New Dictionary(Of String, VScrollBar)
        Private Shared m_HScrollBars As New Dictionary(Of String, HScrollBar)
        ''' <summary>
        ''' Index of the next grid row to print. It is shared by all grids, so only one print or
        ''' preview run can be in progress at a time.
        ''' </summary>
        Private Shared m_CurrentRow As Integer = 0

        ''' <summary>
        ''' Registering the same grid twice is expected: the key lookup reuses the existing key,
        ''' handlers are removed before being re-added so none fire twice, and the button and
        ''' scroll-bar entries are replaced rather than duplicated.
        ''' </summary>
        Public Shared Sub Register(ByVal dgv As DataGridView)
            GetOrRegisterDGVKey(dgv) 'Add DGV to DGV registered DGV List
            RemoveEvents(dgv)
            AddEvents(dgv)
            CorrectDPIScaling(dgv)
            ' The button is placed before GetScrollBars runs, so on a first registration no scroll
            ' bars are recorded yet and the button starts at the grid's bottom-right corner;
            ' OnScrollBarVisibleChanged moves it later.
            AddExtControlButton(dgv)
            GetScrollBars(dgv)
        End Sub

        ''' <summary>
        '''Apply style of default TORTERIO DataGridView to DGV
        ''' </summary>
        ''' <param name="dgv"></param>
        Public Shared Sub StyleDataGrid(ByVal dgv As DataGridView)
            'Format data grid view style
            Dim alternatingCellsStyle As New DataGridViewCellStyle()
            ' Each call builds new style objects and new Font instances, so restyling one grid
            ' never changes the styles of another grid.
            Dim columnHeaderStyle As New DataGridViewCellStyle()
            Dim rowDefaultCellStyle As New DataGridViewCellStyle()
            Dim rowHeaderCellStyle As New DataGridViewCellStyle()

            'Specify data view display property settings

            'Columns  headers style 
            columnHeaderStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            ' Header selection colours match the normal header colours, so a selected column
            ' header looks the same as an unselected one.
            columnHeaderStyle.BackColor = Color.FromArgb(252, 185, 151)
            columnHeaderStyle.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
            columnHeaderStyle.ForeColor = SystemColors.WindowText
            columnHeaderStyle.SelectionBackColor = Color.FromArgb(252, 185, 151)
            columnHeaderStyle.SelectionForeColor = SystemColors.ControlText
            ' Header wrapping together with the AutoSize header height below lets long header
            ' texts grow the header row instead of being cut off.
            columnHeaderStyle.WrapMode = DataGridViewTriState.True

            'Rows style
            rowDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            rowDefaultCellStyle.BackColor = SystemColors.Window
            rowDefaultCellStyle.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
            rowDefaultCellStyle.ForeColor = SystemColors.ControlText
            ' Selected cells keep the normal ControlText foreground and change only the
            ' background, so selected text stays readable.
            rowDefaultCellStyle.SelectionBackColor = Color.Khaki
            rowDefaultCellStyle.SelectionForeColor = SystemColors.ControlText
            rowDefaultCellStyle.WrapMode = DataGridViewTriState.False

            'Rows header style
            rowHeaderCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            rowHeaderCellStyle.BackColor = SystemColors.Control
            rowHeaderCellStyle.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
            rowHeaderCellStyle.ForeColor = SystemColors.WindowText
            rowHeaderCellStyle.SelectionBackColor = SystemColors.Highlight
            rowHeaderCellStyle.SelectionForeColor = SystemColors.HighlightText
            rowHeaderCellStyle.WrapMode = DataGridViewTriState.True

            'Alternate cells style
            alternatingCellsStyle.BackColor = Color.Cornsilk

            dgv.DefaultCellStyle = rowDefaultCellStyle
            dgv.AlternatingRowsDefaultCellStyle = alternatingCellsStyle
            dgv.ColumnHeadersDefaultCellStyle = columnHeaderStyle
            dgv.BackgroundColor = Color.White
            dgv.BorderStyle = BorderStyle.None
            dgv.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
            ' With visual styles on, WinForms draws headers with the system theme and ignores the
            ' header back colours, so this must be False for columnHeaderStyle to show.
            dgv.EnableHeadersVisualStyles = False
            dgv.RowHeadersDefaultCellStyle = rowHeaderCellStyle
            dgv.RowHeadersWidth = 25
        End Sub

        ''' <summary>
        ''' Linear search by reference equality over all registered grids; an unknown grid is added
        ''' under a new GUID. Because every helper resolves keys through here, calling any of them
        ''' with an unregistered grid silently registers it.
        ''' </summary>
        Private Shared Function GetOrRegisterDGVKey(ByVal dgv As DataGridView) As String
            For Each key As String In m_Grids.Keys
                If m_Grids(key).Equals(dgv) Then
                    Return key
                End If
            Next
            Dim k As String = Guid.NewGuid.ToString
            m_Grids.Add(k, dgv)

            Return k
        End Function

        Private Shared Sub AddEvents(ByVal dgv As DataGridView)
            AddHandler dgv.MouseMove, AddressOf OnMouseMove
            AddHandler dgv.KeyDown, AddressOf OnKeyDown
            AddHandler dgv.KeyUp, AddressOf OnKeyUp
            AddHandler dgv.Paint, AddressOf OnPaint
            AddHandler dgv.Disposed, AddressOf OnDisposed
        End Sub

        ''' <summary>
        ''' Removing a handler that was never added does nothing, so this is also correct on the
        ''' first Register call.
        ''' </summary>
        Private Shared Sub RemoveEvents(ByVal dgv As DataGridView)
            RemoveHandler dgv.MouseMove, AddressOf OnMouseMove
            RemoveHandler dgv.KeyDown, AddressOf OnKeyDown
            RemoveHandler dgv.KeyUp, AddressOf OnKeyUp
            RemoveHandler dgv.Paint, AddressOf OnPaint
            RemoveHandler dgv.Disposed, AddressOf OnDisposed
        End Sub

        ''' <summary>
        ''' Runs during Register, before the button is added, so the button is not one of the
        ''' controls handed to this call.
        ''' </summary>
        Private Shared Sub CorrectDPIScaling(ByVal dgv As DataGridView)
            HighDPIInfo.CorrectDPIScaleForControl(dgv)
        End Sub

        ''' <summary>
        ''' Old scroll-bar entries are unhooked and dropped first, so a second Register never leaves
        ''' a stale VisibleChanged handler or hits a duplicate-key error on Add.
        ''' </summary>
        Private Shared Sub GetScrollBars(ByVal dgv As DataGridView)
            Dim gridKey As String = GetOrRegisterDGVKey(dgv)
            If m_HScrollBars.ContainsKey(gridKey) Then
                RemoveHandler m_HScrollBars(gridKey).VisibleChanged, AddressOf OnScrollBarVisibleChanged
                m_HScrollBars.Remove(gridKey)
            End If
            If m_VScrollBars.ContainsKey(gridKey) Then
                RemoveHandler m_VScrollBars(gridKey).VisibleChanged, AddressOf OnScrollBarVisibleChanged
                m_VScrollBars.Remove(gridKey)
            End If

            ' The scroll bars are the grid's own child controls. The loop stops once both kinds
            ' are found, and each bar's Tag gets the grid key so OnScrollBarVisibleChanged can map
            ' the bar back to its grid.
            For Each ctrl As Object In dgv.Controls
                If TypeOf ctrl Is HScrollBar Then
                    m_HScrollBars.Add(gridKey, CType(ctrl, HScrollBar))
                    m_HScrollBars(gridKey).Tag = gridKey
                    AddHandler DirectCast(ctrl, HScrollBar).VisibleChanged, AddressOf OnScrollBarVisibleChanged
                End If
                If TypeOf ctrl Is VScrollBar Then
                    m_VScrollBars.Add(gridKey, CType(ctrl, VScrollBar))
                    m_VScrollBars(gridKey).Tag = gridKey
                    AddHandler DirectCast(ctrl, VScrollBar).VisibleChanged, AddressOf OnScrollBarVisibleChanged
                End If
                If m_HScrollBars.ContainsKey(gridKey) AndAlso m_VScrollBars.ContainsKey(gridKey) Then
                    Exit For
                End If
            Next
        End Sub

        ''' <summary>
        ''' The parameter names describe the direction of the shift. A visible vertical bar's Width
        ''' shifts things left ("horizontal"), and a visible horizontal bar's Height shifts them up
        ''' ("vertical"). Callers must pass zeroed variables, because a hidden or unknown bar leaves
        ''' its argument unchanged.
        ''' </summary>
        Private Shared Sub GetScrollBarOffsets(ByVal dgv As DataGridView, ByRef horizontal As Integer, ByRef vertical As Integer)
            Dim gridKey As String = GetOrRegisterDGVKey(dgv)
            If m_VScrollBars.ContainsKey(gridKey) AndAlso m_VScrollBars(gridKey).Visible Then
                horizontal = m_VScrollBars(gridKey).Width
            End If
            If m_HScrollBars.ContainsKey(gridKey) AndAlso m_HScrollBars(gridKey).Visible Then
                vertical = m_HScrollBars(gridKey).Height
            End If
        End Sub

        ''' <summary>
        ''' The button is replaced on every call and starts hidden. Bottom/Right anchoring keeps it
        ''' in the corner when the grid resizes, and its Tag holds the grid key for the click
        ''' handler.
        ''' </summary>
        Private Shared Sub AddExtControlButton(ByVal dgv As DataGridView)
            Dim extBtn As Button = Nothing
            Dim gridKey As String = GetOrRegisterDGVKey(dgv)
            Dim horizontalOffset As Integer = 0
            Dim verticalOffset As Integer = 0

            RemoveExtControlButton(dgv)

            extBtn = New Button
            m_GridExtControlsButtons.Add(gridKey, extBtn)
            GetScrollBarOffsets(dgv, horizontalOffset, verticalOffset)
            extBtn.Size = New Size(15, 15)
            ' Example: a 400x300 grid with a visible 17 px vertical bar and no horizontal bar
            ' gives offsets (17, 0), so the button's top-left is (400-15-17, 300-15-0) = (368,
            ' 285).
            extBtn.Location = New Point(dgv.Width - extBtn.Width - horizontalOffset,
                                        dgv.Height - extBtn.Height - verticalOffset)
            extBtn.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
            extBtn.Tag = gridKey
            extBtn.Visible = False
            AddHandler extBtn.Click, AddressOf OnExtControlButtonClick
            dgv.Controls.Add(extBtn)
        End Sub

        ''' <summary>
        ''' Undoes AddExtControlButton in reverse: it takes the button off the grid, detaches the
        ''' click handler and forgets the key. It does nothing when no button is registered.
        ''' </summary>
        Private Shared Sub RemoveExtControlButton(ByVal dgv As DataGridView)
            Dim gridKey As String = GetOrRegisterDGVKey(dgv)
            If m_GridExtControlsButtons.ContainsKey(gridKey) Then
                Dim btn As Button = m_GridExtControlsButtons(gridKey)
                dgv.Controls.Remove(btn)
                RemoveHandler btn.Click, AddressOf OnExtControlButtonClick
                m_GridExtControlsButtons.Remove(gridKey)
            End If
        End Sub

        ''' <summary>
        ''' Any open panel is removed first, so opening twice (for example by repeated Ctrl+Shift)
        ''' replaces the panel instead of stacking two panels or failing on a duplicate key.
        ''' </summary>
        Private Shared Sub AddExtControl(ByVal dgv As DataGridView)
            Dim extCtrl As ucDGVSPFunc = Nothing
            Dim gridKey As String = GetOrRegisterDGVKey(dgv)
            Dim horizontalOffset As Integer = 0
            Dim verticalOffset As Integer = 0

            RemoveExtControl(dgv)

            extCtrl = New ucDGVSPFunc()
            m_GridExtControls.Add(gridKey, extCtrl)
            GetScrollBarOffsets(dgv, horizontalOffset, verticalOffset)
            ' The extra -15 lifts the panel above the 15 px corner button. For the same 400x300
            ' grid with a 17 px vertical bar, a panel of size WxH lands at (400-W-17, 300-H-15).
            extCtrl.Location = New Point(dgv.Width - extCtrl.Width - horizontalOffset,
                                         dgv.Height - extCtrl.Height - verticalOffset - 15)
            extCtrl.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
            extCtrl.Tag = gridKey
            AddHandler extCtrl.ExportDGV, AddressOf OnExportDGV
            AddHandler extCtrl.PrintDGV, AddressOf OnPrintDGV
            ' The panel raises ExportDGV, PrintDGV and Close, and all three handlers find the grid
            ' again through the panel's Tag.
            AddHandler extCtrl.Close, AddressOf OnCloseFunctionPanel
            dgv.Controls.Add(extCtrl)
            extCtrl.Focus()
        End Sub

        ''' <summary>
        ''' Tears down the panel in reverse of AddExtControl. Once the key leaves m_GridExtControls,
        ''' OnMouseMove may hide the button again.
        ''' </summary>
        Private Shared Sub RemoveExtControl(ByVal dgv As DataGridView)
            Dim gridKey As String = GetOrRegisterDGVKey(dgv)
            If m_GridExtControls.ContainsKey(gridKey) Then
                Dim extCtrl As ucDGVSPFunc = CType(m_GridExtControls(gridKey), ucDGVSPFunc)
                dgv.Controls.Remove(extCtrl)
                RemoveHandler extCtrl.ExportDGV, AddressOf OnExportDGV
                RemoveHandler extCtrl.PrintDGV, AddressOf OnPrintDGV
                RemoveHandler extCtrl.Close, AddressOf OnCloseFunctionPanel
                m_GridExtControls.Remove(gridKey)
            End If
        End Sub

        ''' <summary>
        ''' Toggles the panel: a click opens it when it is closed and closes it when it is open,
        ''' keyed by the Tag written in AddExtControlButton.
        ''' </summary>
        Private Shared Sub OnExtControlButtonClick(ByVal sender As Object, ByVal e As EventArgs)
            Dim gridKey As String = CType(CType(sender, Button).Tag, String)
            Dim dgv As DataGridView = m_Grids(gridKey)
            If m_GridExtControls.ContainsKey(gridKey) Then
                RemoveExtControl(dgv)
            Else
                AddExtControl(dgv)
            End If
        End Sub

        ''' <summary>
        ''' The button shows whenever the pointer is inside the bottom-right 100x100 px square of
        ''' the grid. Example: on a 400x300 grid that means X &gt; 300 and Y &gt; 200. Outside that
        ''' square the button hides only while no panel is open, so an open panel is never left
        ''' without its toggle.
        ''' </summary>
        Private Shared Sub OnMouseMove(sender As Object, ByVal e As MouseEventArgs)
            If TypeOf sender Is DataGridView Then
                Dim dgv As DataGridView = sender
                Dim gridKey As String = GetOrRegisterDGVKey(sender)
                If m_GridExtControlsButtons.ContainsKey(gridKey) Then
                    Dim btn As Button = m_GridExtControlsButtons(gridKey)
                    If e.X > (dgv.Width - 100) AndAlso e.Y > (dgv.Height - 100) Then
                        btn.Visible = True
                    Else
                        If Not m_GridExtControls.ContainsKey(gridKey) Then
                            btn.Visible = False
                        End If
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Fires when Shift goes down while Ctrl is already held, so Ctrl+Shift opens the panel (or
        ''' replaces an open one) without using the mouse.
        ''' </summary>
        Private Shared Sub OnKeyDown(sender As Object, ByVal e As KeyEventArgs)
            If TypeOf sender Is DataGridView Then
                If e.KeyCode = Keys.ShiftKey AndAlso e.Control Then
                    AddExtControl(sender)
                End If
            End If
        End Sub

        Private Shared Sub OnKeyUp(sender As Object, ByVal e As KeyEventArgs)

        End Sub

        Private Shared Sub OnPaint(sender As Object, ByVal e As PaintEventArgs)

        End Sub

        ''' <summary>
        ''' A grid disposed with its form leaves every dictionary, so they keep no closed form alive.
        ''' </summary>
        Private Shared Sub OnDisposed(sender As Object, ByVal e As EventArgs)
            ' If the grid was already removed, this lookup registers it under a fresh key, and the
            ' loop below drops that key again. Non-generic IDictionary.Remove ignores a missing
            ' key, so each dictionary is cleared of this grid without checks.
            Dim gridKey As String = GetOrRegisterDGVKey(sender)
            For Each d As IDictionary In New IDictionary() {m_Grids, m_GridExtControls, m_GridExtControlsButtons, m_VScrollBars, m_HScrollBars}
                d.Remove(gridKey)
            Next
        End Sub

        ''' <summary>
        ''' Showing or hiding a scroll bar changes the free corner, so the button and any open panel
        ''' are moved using the same formulas as AddExtControlButton and AddExtControl, recomputed
        ''' from the bars' current visibility.
        ''' </summary>
        Private Shared Sub OnScrollBarVisibleChanged(sender As Object, ByVal e As EventArgs)
            If TypeOf sender Is ScrollBar Then
                Dim gridKey As String = CType(CType(sender, ScrollBar).Tag, String)
                Dim extCtrlBtn As Button = Nothing
                Dim extCtrl As ucDGVSPFunc = Nothing

                If m_GridExtControlsButtons.ContainsKey(gridKey) Then
                    extCtrlBtn = m_GridExtControlsButtons(gridKey)
                End If
                If m_GridExtControls.ContainsKey(gridKey) Then
                    extCtrl = CType(m_GridExtControls(gridKey), ucDGVSPFunc)
                End If
                Dim horizontalOffset As Integer = 0
                Dim verticalOffset As Integer = 0
                Dim dgv As DataGridView = m_Grids(gridKey)
                GetScrollBarOffsets(dgv, horizontalOffset, verticalOffset)
                If Not extCtrlBtn Is Nothing Then
                    extCtrlBtn.Location = New Point(dgv.Width - extCtrlBtn.Width - horizontalOffset,
                                                    dgv.Height - extCtrlBtn.Height - verticalOffset)
                End If
                If Not extCtrl Is Nothing Then
                    extCtrl.Location = New Point(dgv.Width - extCtrl.Width - horizontalOffset,
                                                    dgv.Height - extCtrl.Height - verticalOffset - 15)
                End If

            End If
        End Sub

        ''' <summary>
        ''' Called by the panel's Close event; the grid is found through the panel's Tag and the
        ''' panel is removed exactly as a second button click would remove it.
        ''' </summary>
        Private Shared Sub OnCloseFunctionPanel(sender As Object, ByVal e As EventArgs)
            Dim gridKey As String = CType(CType(sender, ucDGVSPFunc).Tag, String)
            Dim grid As DataGridView = m_Grids(gridKey)
            If Not grid Is Nothing Then
                RemoveExtControl(m_Grids(gridKey))
            End If
        End Sub

        ''' <summary>
        ''' Exports the panel's grid to an Excel file. The first loop builds one DataColumn per
        ''' visible column that has both a DataPropertyName and a HeaderText, and the second loop
        ''' copies the bound values row by row. Any exception is shown to the user and ends the
        ''' export.
        ''' </summary>
        Private Shared Sub OnExportDGV(sender As Object, ByVal e As EventArgs)
            If TypeOf sender Is ucDGVSPFunc Then
                Try
                    Dim ext As ucDGVSPFunc = sender
                    Dim dgv As DataGridView = m_Grids(CType(ext.Tag, String))
                    Dim dt As New DataTable

                    For Each column As DataGridViewColumn In dgv.Columns
                        If column.Visible Then
                            ' Unbound columns have no DataPropertyName, so they cannot be read
                            ' from the bound item below and are left out of the export.
                            If column.DataPropertyName <> String.Empty AndAlso column.HeaderText <> String.Empty Then
                                Dim col As DataColumn = Nothing
                                ' Numeric value types keep their type so the Excel file holds real
                                ' numbers. Any other value type becomes a String column, and a
                                ' failure to read the type still yields an untyped column through
                                ' the fallback below.
                                If TypeOf column Is DataGridViewTextBoxColumn OrElse TypeOf column Is DataGridViewLinkColumn Then
                                    Try
                                        Select Case column.ValueType
                                            Case GetType(Integer)
                                                col = dt.Columns.Add(column.HeaderText, GetType(Integer))
                                            Case GetType(Double)
                                                col = dt.Columns.Add(column.HeaderText, GetType(Double))
                                            Case GetType(Decimal)
                                                col = dt.Columns.Add(column.HeaderText, GetType(Decimal))
                                            Case GetType(String)
                                                col = dt.Columns.Add(column.HeaderText, GetType(String))
                                            Case Else
                                                col = dt.Columns.Add(column.HeaderText, GetType(String))
                                        End Select
                                    Catch ex As Exception
                                        LogHandler.LogError(GetType(DataGridViewServiceProvider), "Fehler beim Spaltentyp auslesen, Spalte: " & column.Name & vbNewLine & ex.Message, ex)
                                    End Try
                                    If col Is Nothing Then
                                        col = dt.Columns.Add(column.HeaderText)
                                    End If

                                ElseIf TypeOf column Is DataGridViewCheckBoxColumn Then
                                    ' Check boxes export as text; their values arrive as Boolean
                                    ' and are turned into "ja"/"nein" in the row loop, with "nein"
                                    ' as the default for cells that hold DBNull.
                                    col = dt.Columns.Add(column.HeaderText)
                                    col.DefaultValue = "nein"
                                ElseIf TypeOf column Is CalendarColumn Then


                                    ' Only text, link, check-box and CalendarColumn columns
                                    ' produce a DataColumn; any other column kind leaves col as
                                    ' Nothing and is skipped.
                                    col = dt.Columns.Add(column.HeaderText, GetType(Date))


                                End If

                                If Not col Is Nothing Then
                                    ' Caption carries the DataPropertyName so the row loop can
                                    ' read each value from the bound item by property name, while
                                    ' the visible column name stays the HeaderText.
                                    col.Caption = column.DataPropertyName
                                    ' The column's NullValue becomes the DataColumn default, so
                                    ' cells that hold DBNull in the source export as the grid's
                                    ' null display. Integer columns take 0 instead of NullValue.
                                    If column.HasDefaultCellStyle AndAlso Not column.DefaultCellStyle.NullValue Is Nothing Then
                                        If col.DataType Is GetType(Date) Then
                                            If column.DefaultCellStyle.NullValue <> String.Empty Then
                                                col.DefaultValue = column.DefaultCellStyle.NullValue
                                            End If
                                        ElseIf col.DataType Is GetType(Integer) Then
                                            col.DefaultValue = 0
                                        ElseIf col.DataType Is GetType(String) OrElse Not Equals(column.DefaultCellStyle.NullValue, String.Empty) Then
                                            ' A number column takes only a non-empty NullValue, as a Date column does.
                                            col.DefaultValue = column.DefaultCellStyle.NullValue
                                        End If

                                    End If
                                End If
                            End If
                        End If
                    Next

                    For Each row As DataGridViewRow In dgv.Rows
                        ' The new-row line has no bound item and holds no data.
                        If row.IsNewRow Then Continue For
                        Dim dataItem As Object = row.DataBoundItem
                        Dim newRow = dt.NewRow

                        For Each col As DataColumn In dt.Columns
                            ' Late-bound default-property access by property name, so each
                            ' DataBoundItem must have a string-indexed default member, such as a
                            ' DataRowView from a bound DataTable. DBNull values are skipped, so
                            ' the column's DefaultValue from NewRow stays in place.
                            Dim value As Object = dataItem(col.Caption)
                            If Not IsDBNull(value) Then
                                If TypeOf value Is Boolean Then
                                    newRow(col) = If(CBool(value), "ja", "nein")
                                Else
                                    newRow(col) = value
                                End If
                            End If
                        Next
                        dt.Rows.Add(newRow)
                    Next

                    If Not dt Is Nothing Then
                        Dim ds As New DataSet
                        ds.Tables.Add(dt)
                        ' The report name fixes the config, and OutPutPath is read back from it
                        ' afterwards. The existence check is the only signal that WriteExcel
                        ' actually produced a file.
                        Dim rc As New ExcelReportConfig("DataGridView")
                        Excel.WriteExcel(Nothing, ds, rc, True)
                        If System.IO.File.Exists(rc.OutPutPath) Then
                            If MsgBox("Möchten Sie den Export öffnen?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Bericht...") = MsgBoxResult.Yes Then
                                ' The output path is handed to Process.Start, which opens the file
                                ' with the program the system associates with it.
                                Diagnostics.Process.Start(rc.OutPutPath)
                            End If
                        Else
                            LogHandler.ShowError(GetType(DataGridViewServiceProvider), "Fehler beim Erstellen des Exports!", New Exception("Datei wurde nicht erstellt."))
                        End If
                    End If
                Catch ex As Exception
                    LogHandler.ShowError(GetType(DataGridViewServiceProvider), "Fehler beim Erstellen des Exports!", ex)
                    Exit Sub
                End Try

            End If
        End Sub

        ''' <summary>
        ''' Same conversion as OnExportDGV, but callable without the panel: reportName replaces the
        ''' default report name "DataGridView", and excludeColumns drops columns by
        ''' DataPropertyName. Integer columns here have no 0 default; they take NullValue only when
        ''' it is non-empty.
        ''' </summary>
        Public Shared Sub ExportDGV(dgv As DataGridView, Optional reportName As String = "", Optional excludeColumns As String = "")
            Try
                Dim dt As New DataTable

                For Each column As DataGridViewColumn In dgv.Columns
                    ' excludeColumns is a case-insensitive list in which every name ends with ";".
                    ' Example: "Id;Name;" drops columns bound to "id" or "NAME", while a trailing
                    ' name written without its ";" is not matched.
                    If column.Visible And Not excludeColumns.ToLower.Contains(column.DataPropertyName.ToLower & ";") Then
                        If column.DataPropertyName <> String.Empty AndAlso column.HeaderText <> String.Empty Then
                            Dim col As DataColumn = Nothing
                            If TypeOf column Is DataGridViewTextBoxColumn OrElse TypeOf column Is DataGridViewLinkColumn Then
                                Try
                                    Select Case column.ValueType
                                        Case GetType(Integer)
                                            col = dt.Columns.Add(column.HeaderText, GetType(Integer))
                                        Case GetType(Double)
                                            col = dt.Columns.Add(column.HeaderText, GetType(Double))
                                        Case GetType(Decimal)
                                            col = dt.Columns.Add(column.HeaderText, GetType(Decimal))
                                        Case GetType(String)
                                            col = dt.Columns.Add(column.HeaderText, GetType(String))
                                        Case Else
                                            col = dt.Columns.Add(column.HeaderText, GetType(String))
                                    End Select
                                Catch ex As Exception
                                    LogHandler.LogError(GetType(DataGridViewServiceProvider), "Fehler beim Spaltentyp auslesen, Spalte: " & column.Name & vbNewLine & ex.Message, ex)
                                End Try
                                If col Is Nothing Then
                                    col = dt.Columns.Add(column.HeaderText)
                                End If

                            ElseIf TypeOf column Is DataGridViewCheckBoxColumn Then
                                col = dt.Columns.Add(column.HeaderText)
                                col.DefaultValue = "nein"
                            ElseIf TypeOf column Is CalendarColumn Then


                                col = dt.Columns.Add(column.HeaderText, GetType(Date))


                            End If

                            If Not col Is Nothing Then
                                col.Caption = column.DataPropertyName
                                If column.HasDefaultCellStyle AndAlso Not column.DefaultCellStyle.NullValue Is Nothing Then
                                    If col.DataType Is GetType(Date) Then
                                        If column.DefaultCellStyle.NullValue <> String.Empty Then
                                            col.DefaultValue = column.DefaultCellStyle.NullValue
                                        End If
                                    ElseIf col.DataType Is GetType(String) OrElse Not Equals(column.DefaultCellStyle.NullValue, String.Empty) Then
                                        ' A number column takes only a non-empty NullValue, as a Date column does.
                                        col.DefaultValue = column.DefaultCellStyle.NullValue
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next

                For Each row As DataGridViewRow In dgv.Rows
                    ' The new-row line has no bound item, so reading properties from it would
                    ' fail.
                    If row.IsNewRow Then Continue For
                    Dim dataItem As Object = row.DataBoundItem
                    Dim newRow = dt.NewRow

                    For Each col As DataColumn In dt.Columns
                        Dim value As Object = dataItem(col.Caption)
                        If Not IsDBNull(value) Then
                            If TypeOf value Is Boolean Then
                                newRow(col) = If(CBool(value), "ja", "nein")
                            Else
                                newRow(col) = value
                            End If
                        End If
                    Next
                    dt.Rows.Add(newRow)
                Next

                If Not dt Is Nothing Then
                    Dim ds As New DataSet
                    ds.Tables.Add(dt)
                    ' An empty reportName falls back to "DataGridView", which is the same name the
                    ' panel export uses.
                    Dim rc As New ExcelReportConfig(If(reportName = String.Empty, "DataGridView", reportName))
                    Excel.WriteExcel(Nothing, ds, rc, True)
                    If System.IO.File.Exists(rc.OutPutPath) Then
                        If MsgBox("Möchten Sie den Export öffnen?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Bericht...") = MsgBoxResult.Yes Then
                            Diagnostics.Process.Start(rc.OutPutPath)
                        End If
                    Else
                        LogHandler.ShowError(GetType(DataGridViewServiceProvider), "Fehler beim Erstellen des Exports!", New Exception("Datei wurde nicht erstellt."))
                    End If
                End If
            Catch ex As Exception
                LogHandler.ShowError(GetType(DataGridViewServiceProvider), "Fehler beim Erstellen des Exports!", ex)
                Exit Sub
            End Try
        End Sub

        ''' <summary>
        ''' Printing goes through a page-setup dialog and then a preview. DocumentName is set to the
        ''' grid key so OnPrintPage, which receives only the PrintDocument, can find the grid again.
        ''' Cancelling page setup skips the preview.
        ''' </summary>
        Private Shared Sub OnPrintDGV(sender As Object, ByVal e As EventArgs)
            If TypeOf sender Is ucDGVSPFunc Then
                Dim ext As ucDGVSPFunc = sender
                Dim dgv As DataGridView = m_Grids(CType(ext.Tag, String))

                Dim printDoc As New PrintDocument()
                ' Add handler for the Print Page event.
                AddHandler printDoc.PrintPage, AddressOf OnPrintPage
                printDoc.DocumentName = GetOrRegisterDGVKey(dgv)
                ' Display the page setup dialog.
                Dim dlg As New PageSetupDialog()
                dlg.Document = printDoc
                If dlg.ShowDialog() = DialogResult.OK Then
                    ' Set up the preview dialog.
                    Dim ppvw As New PrintPreviewDialog()
                    ppvw.Document = printDoc
                    ppvw.MainMenuStrip = New MenuStrip()
                    ppvw.MainMenuStrip.Items.Add("Test")
                    ppvw.TopLevel = True
                    ' The shared row counter must start at 0 before the preview renders its first
                    ' page, or a previous run's position would carry over.
                    m_CurrentRow = 0
                    ppvw.ShowDialog()
                End If

            End If
        End Sub

        ''' <summary>
        ''' Draws one page: a header line, then rows starting at m_CurrentRow until the bottom
        ''' margin is passed. Setting HasMorePages makes the PrintDocument call this again for the
        ''' next page.
        ''' </summary>
        Private Shared Sub OnPrintPage(sender As Object, ByVal e As PrintPageEventArgs)
            Dim dgv As DataGridView = m_Grids(CType(sender, PrintDocument).DocumentName)
            Dim fntOverview As New Font("Arial", 10, FontStyle.Bold)
            Dim fntDepartment As New Font("Arial", 8, FontStyle.Regular)
            Dim fullWidth As Integer = 0
            Dim newColumnFactor As Double = 1
            For Each column As DataGridViewColumn In dgv.Columns
                If column.Visible Then
                    fullWidth += column.Width
                End If
            Next

            ' Scales grid pixel widths to the printable width. Example: visible columns totalling
            ' 1200 px on an 850-unit page with a 100-unit left margin give 1200 / 750 = 1.6, so a
            ' 160 px column takes 100 units on paper.
            newColumnFactor = fullWidth / (e.PageBounds.Width - e.MarginBounds.Left)

            DrawHeader(dgv, e, newColumnFactor)

            'get rows
            Dim LineHeight As Integer = e.Graphics.MeasureString("Zg", fntOverview).Height
            Dim LineLeft As Integer = e.MarginBounds.Left
            Dim LineTop As Integer = e.MarginBounds.Top
            ' Rows start 1.4 line heights below the top margin, which clears the header text and
            ' the 2 px rule that DrawHeader draws one line height down.
            LineTop = LineTop + LineHeight * 1.4
            Dim lastRow As Integer = 0
            For rowIndex As Integer = m_CurrentRow To dgv.Rows.Count - 1
                Dim row As DataGridViewRow = dgv.Rows(rowIndex)
                LineLeft = e.MarginBounds.Left
                For Each cell As DataGridViewCell In row.Cells
                    ' Only cells whose formatted value is a String are drawn, but every visible
                    ' cell advances LineLeft, as its column does in DrawHeader.
                    If cell.Visible Then
                        If TypeOf cell.FormattedValue Is String Then e.Graphics.DrawString(cell.FormattedValue & "", fntDepartment, Brushes.Black, LineLeft, LineTop)
                        LineLeft += cell.Size.Width / newColumnFactor
                    End If
                Next
                LineTop += LineHeight
                ' The row that crosses the bottom margin has already been drawn, so the next page
                ' resumes at the row after it.
                If LineTop > e.MarginBounds.Bottom Then
                    m_CurrentRow = rowIndex + 1
                    e.HasMorePages = True
                    Exit For
                End If
                lastRow = rowIndex
            Next

            'Ensure last row is reset
            If lastRow = dgv.Rows.Count - 1 Then
                m_CurrentRow = 0
            End If
        End Sub

        ''' <summary>
        ''' Draws the visible column headers in bold across the top margin, spaced by the same
        ''' width/ColFactor scaling that OnPrintPage uses for the cells, so the headers line up with
        ''' the cell columns below them.
        ''' </summary>
        Private Shared Sub DrawHeader(ByVal dgv As DataGridView, ByVal e As PrintPageEventArgs, ByVal ColFactor As Double)
            Dim fntOverview As New Font("Arial", 10, FontStyle.Bold)
            Dim fntDepartment As New Font("Arial", 8, FontStyle.Regular)
            Dim TotalWidth As Integer = 0
            Dim LineLeft As Integer = e.MarginBounds.Left
            Dim LineTop As Integer = e.MarginBounds.Top
            For Each column As DataGridViewColumn In dgv.Columns
                If column.Visible Then
                    e.Graphics.DrawString(column.HeaderText, fntOverview, Brushes.Black, LineLeft, LineTop)
                    LineLeft += column.Width / ColFactor
                End If
            Next

            Dim LineHeight As Integer = e.Graphics.MeasureString("Zg", fntOverview).Height
            ' The rule sits one measured line height below the top margin, right under the header
            ' text, and spans the full margin width whatever the column widths.
            e.Graphics.DrawLine(New Pen(Color.Black, 2), e.MarginBounds.Left, e.MarginBounds.Top + LineHeight, e.MarginBounds.Right, e.MarginBounds.Top + LineHeight)
        End Sub

        ''' <summary>
        ''' Rebinds the grid to datasource and then restores the first displayed row, the first
        ''' selected row and the sorted column, all captured before rebinding. A null grid throws
        ''' before anything changes.
        ''' </summary>
        Public Shared Sub Fill(dgv As DataGridView, ByVal datasource As Object)
            If dgv Is Nothing Then
                Throw New ArgumentNullException("dgv", "Parameter darf nich leer sein!")
            End If
            Try

                Dim scrollPos As Integer = dgv.FirstDisplayedScrollingRowIndex
                ' -100 marks "no selection"; together with the > 0 tests below, only positive
                ' indexes that still exist after rebinding are restored.
                Dim selPos As Integer = -100
                If dgv.SelectedRows.Count > 0 Then
                    selPos = dgv.SelectedRows(0).Index
                End If
                Dim sortKey As String = String.Empty
                Dim order As SortOrder = SortOrder.None
                If Not dgv.SortedColumn Is Nothing Then
                    ' The sort is remembered by column Name, so it is reapplied only if a column
                    ' with that name still exists after the new DataSource regenerates or keeps
                    ' the columns.
                    sortKey = dgv.SortedColumn.Name
                    order = dgv.SortOrder
                End If

                ' Layout stays suspended while the data, sort, scroll and selection change, and
                ' the Finally block resumes it even if a step throws.
                dgv.SuspendLayout()
                dgv.DataSource = datasource

                Dim sort As ListSortDirection
                If order = SortOrder.Ascending Then
                    sort = ListSortDirection.Ascending
                Else
                    ' A SortOrder of None maps to Descending, but that value is used only when a
                    ' sorted column was captured.
                    sort = ListSortDirection.Descending
                End If

                If sortKey <> String.Empty Then dgv.Sort(dgv.Columns(sortKey), sort)

                ' Example: with the old first displayed row at 40 and 25 rows after rebinding, 25
                ' > 40 fails and the grid keeps its default scroll position.
                If dgv.Rows.Count > scrollPos AndAlso scrollPos > 0 Then
                    dgv.FirstDisplayedScrollingRowIndex = scrollPos
                End If

                If dgv.Rows.Count > selPos AndAlso selPos > 0 Then
                    dgv.Rows(selPos).Selected = True
                End If

            Catch ex As Exception

            Finally
                ' Reached on success and after any swallowed exception, so the layout suspended
                ' above is always resumed and Fill never throws after the null check.
                dgv.ResumeLayout()
            End Try
        End Sub

    End Class

End Namespace
