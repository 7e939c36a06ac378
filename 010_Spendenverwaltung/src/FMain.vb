' Main window of a donation manager that keeps donation rows in a local database, shows them in a
' grid and drives each row through two remote steps: fetching a vbPK for the donor, then
' submitting the donation, followed by an optional batch check of submitted rows. LoadSpenden is
' the single path that replaces the grid's DataTable from DBLayer, and most actions end by calling
' it so the grid mirrors the database again. The grid's DataTable gains an in-memory DOUBLE
' column, which the CheckDoublePerson family sets whenever name, birth date and donation year
' repeat. FormatData turns row values into status images and cell Tags, and the double-click
' handler reads those Tags back to decide what it may do. Filtering is a DataView-style expression
' string built from the checkboxes and handed to dgfbSpenden, whose FilterCompleted event
' reformats the rows.
Imports System.Net
Imports System.Net.Security

Public Class FMain

    Public Const Maenlich As String = "männlich"
    Public Const Weiblich As String = "weiblich"

    ''' <summary>
    ''' Reentrancy guard for FilterSpenden. It is cleared while the year filter is set during load,
    ''' so that no filter runs before any data is loaded. FilterSpenden also clears it while it
    ''' builds and applies a filter.
    ''' </summary>
    Private m_AllowFilterChanges As Boolean = True

    Public Sub New()
        InitializeComponent()
        ' Only the designer columns appear, even though the bound table carries more fields, such
        ' as the DOUBLE column that LoadSpenden adds.
        dgvSpenden.AutoGenerateColumns = False
    End Sub

#Region "EventHandler"
    Private Sub FMain_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            ' Startup order matters: TLS and certificate settings are set before any web call, the
            ' database is created and its table updated before LoadSpenden reads from it, and the
            ' test menu is shown last from the settings.
            DBLayer.Log("Startup", NameOf(FMain_Load), Nothing, DBLayer.LogType.Info, False)
            'reg
            Try
                Dim fi As New IO.FileInfo(Reflection.Assembly.GetExecutingAssembly.Location)
                ' Any failure of this registration call is swallowed, so it can never stop the
                ' form from loading.
                TORTERIO.RegUpdate.Registration.Registration.AppStart("YOUR_APP_NAME",
                                      "YOUR_APP_ID",
                                      My.Settings.Fastnr_Fon_Tn & "_" & My.Settings.cn,
                                      My.Settings.userId,
                                      "1",
                                      fi.LastWriteTime.ToString("yyyyMMdd"))
            Catch ex As Exception
            End Try

            ' The endpoints come from the settings (vbPkWebLink, vbPkWebLinkTest, SpendenLoginWebLink,
            ' SpendenWebLink, DataBoxWebLink); their defaults are the addresses of the services.
            ' Nothing is changed here, so nothing is saved.

            ServicePointManager.SecurityProtocol = (SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls11)
            ' A certificate callback is installed only if none is set yet, so a handler registered
            ' earlier in the process is kept.
            If ServicePointManager.ServerCertificateValidationCallback Is Nothing Then
                ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf WebSoap.RemoteCertificateValidationCallback)
            End If

            ' The BMI and BMF columns hold status images that FormatData sets. Clearing NullValue
            ' keeps rows that have no image yet, such as the new-row line, from showing the grid's
            ' default placeholder image.
            colBMI.DefaultCellStyle.NullValue = Nothing
            colBMF.DefaultCellStyle.NullValue = Nothing

            m_AllowFilterChanges = False
            ' Setting Value raises ValueChanged, which would call FilterSpenden before any data
            ' exists. The guard flag turns that call into a no-op.
            nudYearFilter.Value = Now.Year
            m_AllowFilterChanges = True

            'DB ertstellen
            DBLayer.CreateDb()
            ' This must run after CreateDb, because it works on the table that CreateDb provides
            ' at DBLayer.DataSource.
            DBLayer.UpadteTable(DBLayer.DataSource)

            LoadSpenden()

            ' The test menu is shown whenever either the vbPK lookup or the submission is switched
            ' to its test system.
            If (My.Settings.IsTestvbBK = True OrElse My.Settings.IsTestFreigabe = True) Then
                tsmiTestSystem.Visible = True
            Else
                tsmiTestSystem.Visible = False
            End If
        Catch ex As Exception
            DBLayer.Log("Fehler beim Starten!", NameOf(FMain_Load), ex, DBLayer.LogType.Info, True)
        End Try
    End Sub

    Private Sub tsmiSettings_Click(sender As Object, e As EventArgs) Handles tsmiSettings.Click
        Try
            Dim f As New FSettings
            f.TopMost = True
            f.StartPosition = FormStartPosition.CenterParent
            f.ShowDialog(Me)

            ' The settings dialog may have changed either test flag, so the test menu visibility
            ' is worked out again after the dialog closes.
            If (My.Settings.IsTestvbBK = True OrElse My.Settings.IsTestFreigabe = True) Then
                tsmiTestSystem.Visible = True
            Else
                tsmiTestSystem.Visible = False
            End If
        Catch ex As Exception
            DBLayer.Log("Fehler beim Öffnen der Einstellungen!", NameOf(tsmiSettings_Click), ex, DBLayer.LogType.Info, True)
        End Try
    End Sub

    Private Sub tsmiLog_Click(sender As Object, e As EventArgs) Handles tsmiLog.Click
        Try
            ' The relative name is resolved against the process's current directory and opened
            ' with whatever program the shell links to .log files.
            System.Diagnostics.Process.Start("Log.log")
        Catch ex As Exception
            DBLayer.Log("Fehler beim Öffnen der Logdatei!", NameOf(tsmiLog_Click), ex, DBLayer.LogType.Info, True)
        End Try
    End Sub

    Private Sub bReload_Click(sender As Object, e As EventArgs) Handles bReload.Click
        Try
            LoadSpenden()
        Catch ex As Exception
            DBLayer.Log("Fehler beim Neu laden!", NameOf(bReload_Click), ex, DBLayer.LogType.Info, True)
        End Try
    End Sub

    Private Sub bDelete_Click(sender As Object, e As EventArgs) Handles bDelete.Click
        Try
            ' Only rows ticked in colMultiDelete are deleted. Of those, rows that are already
            ' deleted or already submitted (colStatus) are skipped, so submitted donations can
            ' never be removed in bulk.
            If MsgBox("Möchten Sie diese Spenden wirklich löschen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Löschen...") = MsgBoxResult.Yes Then
                For Each Row As DataGridViewRow In dgvSpenden.Rows
                    If Row.Cells(colMultiDelete.Name).Value = True AndAlso
                        Row.Cells(colDeleteted.Name).Value = False AndAlso
                        Row.Cells(colStatus.Name).Value = False Then
                        'DB Löschen
                        DBLayer.DeleteSpende(DBLayer.DataSource, Row.DataBoundItem("UID"))
                    End If
                Next
            End If
        Catch ex As Exception
            DBLayer.Log("Fehler beim Löschen von Spenden!", NameOf(bDelete_Click), ex, DBLayer.LogType.Info, True)
        Finally
            ' The reload sits in Finally, so it runs even if the user answers No or a delete fails
            ' partway. The grid then shows exactly what is left in the database.
            LoadSpenden()
        End Try
    End Sub

    Private Sub bGetvbPK_Click(sender As Object, e As EventArgs) Handles bGetvbPK.Click
        ' ShowWork and ShowWorkEnd bracket the batch so the form stays disabled while the remote
        ' calls run. RequestvbPKs handles its own errors, so ShowWorkEnd is always reached.
        ShowWork()

        RequestvbPKs()

        ShowWorkEnd()
    End Sub

    Private Sub bCommitAll_Click(sender As Object, e As EventArgs) Handles bCommitAll.Click
        ShowWork()

        ' Same bracketing as the vbPK batch. SpendenFreigeben reloads the grid and reports the
        ' outcome itself.
        SpendenFreigeben()

        ShowWorkEnd()
    End Sub

    Private Sub bCheckBMF_Click(sender As Object, e As EventArgs) Handles bCheckBMF.Click
        ShowWork()

        CheckBMF()

        ShowWorkEnd()

        ' CheckBMF does not reload the grid itself, so this reload is needed to show the check
        ' flags it stored.
        LoadSpenden()
    End Sub

    Private Sub dgvSpenden_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles dgvSpenden.CellValueChanged

        ' Edits are saved row by row as soon as a cell value changes. The status columns are
        ' skipped because FormatData and the duplicate check write to them all the time; saving on
        ' those writes would store the row again on every repaint.
        Try
            'Speichern
            If e.RowIndex > -1 AndAlso
                Not e.ColumnIndex = colBMF.Index AndAlso
                Not e.ColumnIndex = colBMI.Index AndAlso
                Not e.ColumnIndex = colBMFChecked.Index AndAlso
                Not e.ColumnIndex = colTestData.Index AndAlso
                Not e.ColumnIndex = colDouble.Index Then

                Dim dgvRow As DataGridViewRow = dgvSpenden.Rows(e.RowIndex)
                Dim rowView As DataRowView = dgvRow.DataBoundItem

                If Not rowView Is Nothing Then
                    Dim row As DataRow = rowView.Row
                    If Not row Is Nothing Then
                        'SaveSpende
                        SaveSpende(row)

                        ' A row typed into the grid's new-row line is detached until this point.
                        ' It is saved first, which also fills its defaults and UID, and only then
                        ' attached to the table.
                        If row.RowState = DataRowState.Detached Then
                            'Wenn row neu ist, add table.rows
                            row.Table.Rows.Add(row)
                        End If

                        ' Reformatting reruns the duplicate check, because the edited name, birth
                        ' date or year may create or end a duplicate.
                        FormatData(dgvRow)
                    End If
                End If
            End If
        Catch ex As Exception
            DBLayer.Log("Fehler beim Speichern der Spende!", NameOf(dgvSpenden_CellValueChanged), ex, DBLayer.LogType.Info, True)
        End Try

    End Sub

    Private Sub dgvSpenden_CellValidating(sender As Object, e As DataGridViewCellValidatingEventArgs) Handles dgvSpenden.CellValidating
        Try
            ' Setting e.Cancel keeps focus in the cell until the entry is valid. Donation and year
            ' must be numeric, while PLZ may be numeric or empty; other columns are not checked
            ' here.
            If e.RowIndex > -1 AndAlso e.ColumnIndex > -1 Then
                Dim Row As DataGridViewRow = dgvSpenden.Rows(e.RowIndex)
                If dgvSpenden.Columns(e.ColumnIndex).Name = colSpende.Name Then
                    If Not IsNumeric(e.FormattedValue) Then
                        'Falsche eingabe
                        dgvSpenden.UpdateCellErrorText(e.ColumnIndex, e.RowIndex)
                        e.Cancel = True
                        Exit Sub
                    End If
                ElseIf dgvSpenden.Columns(e.ColumnIndex).Name = colSpendenJahr.Name Then
                    If Not IsNumeric(e.FormattedValue) Then
                        'Falsche eingabe
                        dgvSpenden.UpdateCellErrorText(e.ColumnIndex, e.RowIndex)
                        e.Cancel = True
                        Exit Sub
                    End If
                ElseIf dgvSpenden.Columns(e.ColumnIndex).Name = colPLZ.Name Then
                    If Not IsNumeric(e.FormattedValue) Then
                        If Not e.FormattedValue = String.Empty Then
                            'Falsche eingabe
                            dgvSpenden.UpdateCellErrorText(e.ColumnIndex, e.RowIndex)
                            e.Cancel = True
                            Exit Sub
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            DBLayer.Log("Fehler beim Validieren der Zeile!", NameOf(dgvSpenden_CellValidating), ex, DBLayer.LogType.Info, False)
        End Try
    End Sub

    Private Sub dgvSpenden_CellContentDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvSpenden.CellContentDoubleClick
        Try
            ' Double-clicking a status image starts the matching remote step for that one row. The
            ' cell Tag set by FormatData blocks the action once it has been done: the BMI Tag is
            ' True when a vbPK exists, and the BMF Tag is True when the row is submitted.
            If e.RowIndex > -1 AndAlso e.ColumnIndex > -1 Then
                Dim Row As DataGridViewRow = dgvSpenden.Rows(e.RowIndex)
                Dim Col As DataGridViewColumn = dgvSpenden.Columns(e.ColumnIndex)
                Dim Cell As DataGridViewCell = Nothing
                Cell = Row.Cells(e.ColumnIndex)

                If Col.Name = colBMI.Name Then
                    If DBLayer.GetValueOrDefault(Row.Cells(colBMI.Name).Tag, False) = False Then
                        'Abfragen der vbPK
                        Try
                            Dim rowView As DataRowView = Row.DataBoundItem

                            If Not rowView Is Nothing Then
                                Dim DBrow As DataRow = rowView.Row
                                ' A vbPK is requested only when first name, last name and birth
                                ' date are all filled in.
                                If DBLayer.GetValueOrDefault(DBrow.Item("VORNAME"), String.Empty) = String.Empty OrElse
                                    DBLayer.GetValueOrDefault(DBrow.Item("NACHNAME"), String.Empty) = String.Empty OrElse
                                    DBLayer.GetValueOrDefault(DBrow.Item("GEB_DATUM"), Nothing) = Nothing Then
                                    MsgBox("Füllen Sie bitte zuerst Vorname, Nachname und Geburtsdatum aus!", MsgBoxStyle.Information, "Spenden...")
                                Else
                                    ' OrElse skips the dialog for rows that are not duplicates. A
                                    ' duplicate row goes ahead only if the user confirms.
                                    If DBrow("DOUBLE") = False OrElse
                                        MsgBox("Der Spender wurde schon einmal, für dieses Jahr, in der Liste gefunden!" & vbNewLine &
                                           "Mehrfachspenden sind nicht möglich!" & vbNewLine &
                                           vbNewLine &
                                           "Sind Sie sicher das Sie die vbPK für diesen Spender abfragen möchten?", MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo, "Spenden...") = MsgBoxResult.Yes Then

                                        Dim result As Boolean = RequestvbPK(Row.DataBoundItem.Row, True)

                                        ' The reload runs before the success message, so the grid
                                        ' already shows the stored vbPK or error when the message
                                        ' appears.
                                        LoadSpenden()

                                        If result = True Then
                                            MsgBox("vbPK erfolgreich abgeholt!", MsgBoxStyle.Information, "Spenden...")
                                        End If
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            DBLayer.Log("Fehler beim Abfragen der vbPK!", NameOf(dgvSpenden_CellContentDoubleClick), ex, DBLayer.LogType.Info, True)
                        End Try
                    End If
                ElseIf Col.Name = colBMF.Name Then
                    'Senden an BMF 
                    If DBLayer.GetValueOrDefault(Row.Cells(colBMF.Name).Tag, False) = False Then
                        Try
                            Dim rowView As DataRowView = Row.DataBoundItem

                            If Not rowView Is Nothing Then
                                Dim DBrow As DataRow = rowView.Row
                                ' Submitting requires a stored vbPK, so a row must go through the
                                ' BMI step before the BMF step.
                                If DBLayer.GetValueOrDefault(DBrow("VBPK"), String.Empty) = String.Empty Then
                                    MsgBox("Für diese Spende muss zuerst die vbPK abgefragt werden!", MsgBoxStyle.Information, "Spenden...")
                                Else
                                    If DBrow("DOUBLE") = False OrElse
                                        MsgBox("Der Spender wurde schon einmal, für dieses Jahr, in der Liste gefunden!" & vbNewLine &
                                           "Mehrfachspenden sind nicht möglich!" & vbNewLine &
                                           vbNewLine &
                                           "Sind Sie sicher das Sie die Spende ans BMF senden möchten?", MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo, "Spenden...") = MsgBoxResult.Yes Then
                                        Dim submitConfirmed As Boolean
                                        ' This decides submission from the row's BMITEST flag b
                                        ' and the IsTestFreigabe setting t. With b=0 and t=False
                                        ' the condition is false and the row is sent. With b=1 and
                                        ' t=True it is also false and the row is sent. With b=0
                                        ' and t=True the user must confirm sending real data to
                                        ' the test system. With b=1 and t=False nothing is sent
                                        ' and the ElseIf below explains why.
                                        If (DBrow("BMITEST") <>
                                            0 OrElse
                                            My.Settings.IsTestFreigabe) AndAlso
                                            (DBrow("BMITEST") <> 1 OrElse Not My.Settings.IsTestFreigabe) Then
                                            If DBrow("BMITEST") = 0 AndAlso My.Settings.IsTestFreigabe Then
                                                submitConfirmed = MsgBox("Sind Sie sicher das Sie Echtdaten ins Testsystem übermitteln wollen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Spenden...") = MsgBoxResult.Yes
                                            Else
                                                submitConfirmed = False
                                            End If
                                        Else
                                            submitConfirmed = True
                                        End If

                                        If submitConfirmed Then

                                            ' A single submission passes showErrors True, so a
                                            ' failure is shown to the user and not only logged.
                                            Dim result As Boolean = SpendeFreigeben(DBrow, True)

                                            LoadSpenden()

                                            If result = True Then
                                                MsgBox("Spende erfolgreich freigegeben!", MsgBoxStyle.Information, "Spenden...")
                                            End If
                                        ElseIf DBrow("BMITEST") = 1 AndAlso Not My.Settings.IsTestFreigabe Then
                                            MsgBox("Sie können keine Testdaten ins Echtsystem übernehemen!", MsgBoxStyle.Exclamation, "Spenden...")
                                        End If
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            DBLayer.Log("Fehler beim Übermitteln der Spenden!", NameOf(dgvSpenden_CellContentDoubleClick), ex, DBLayer.LogType.Info, True)
                        End Try
                    End If
                End If
            End If
        Catch ex As Exception
            DBLayer.Log("Fehler beim CellContentClick!", NameOf(dgvSpenden_CellContentClick), ex, DBLayer.LogType.Info, False)
        End Try

    End Sub

    Private Sub dgvSpenden_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvSpenden.CellDoubleClick
        ' Mono raises CellDoubleClick but never CellContentDoubleClick; Windows raises both.
        If Type.GetType("Mono.Runtime") IsNot Nothing Then dgvSpenden_CellContentDoubleClick(sender, e)
    End Sub

    Private Sub dgvSpenden_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvSpenden.CellContentClick
        'delete
        Try
            If e.RowIndex > -1 AndAlso
                e.ColumnIndex = colDelete.Index Then

                Dim Row As DataGridViewRow = dgvSpenden.Rows(e.RowIndex)

                If Row.Cells(colStatus.Name).Value = 0 Then
                    Dim rowIndex As Integer = Row.Index

                    'Löschen check
                    If DeleteSpende(Row) Then
                        ' After a delete the selection moves to the row above, or to row 0 when
                        ' the first row was removed. The inner Try absorbs the error when the grid
                        ' has no rows left to select.
                        rowIndex = rowIndex - 1
                        If rowIndex < 0 Then rowIndex = 0
                        Try
                            dgvSpenden.Rows(rowIndex).Selected = True
                            dgvSpenden.FirstDisplayedScrollingRowIndex = rowIndex
                        Catch ex As Exception
                        End Try
                    End If
                Else
                    MsgBox("Diese Spende wurde bereits übermittelt und kann daher nicht gelöscht werden!", MsgBoxStyle.Information, "Löschen...")
                End If
            End If
        Catch ex As Exception
            DBLayer.Log("Fehler beim CellContentClick!", NameOf(dgvSpenden_CellContentClick), ex, DBLayer.LogType.Info, False)
        End Try
    End Sub

    Private Sub KopierenToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles KopierenToolStripMenuItem.Click

        Try
            If MsgBox("Möchten Sie diese Spende wirklich kopieren?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Spende kopieren ...") = MsgBoxResult.Yes AndAlso
                dgvSpenden.SelectedRows.Count > 0 Then
                ' The selected row is reset in place rather than cloned. UID Guid.Empty makes
                ' SaveSpende store it as a new donation, and the status, vbPK, error and reference
                ' fields are cleared so the copy starts over at the first step.
                Dim row As DataRow = CType(dgvSpenden.SelectedRows(0).DataBoundItem, DataRowView).Row

                row("UID") = Guid.Empty
                row("DELETED") = 0
                row("DURCHGEFUEHRT") = 0
                row("vbPK") = DBNull.Value
                row("VBPKERROR") = DBNull.Value
                row("ERROR") = DBNull.Value
                row("MessageRefID") = DBNull.Value
                row("CRDAT") = Now
                row("BMFCHECK") = 0
                row("BMFCHECKERROR") = DBNull.Value

                SaveSpende(row)
                ' LoadSpenden replaces the grid's table, so the in-memory edits above to the
                ' original row are dropped and both donations are read back from the database.
                LoadSpenden()
            End If
        Catch ex As Exception
            DBLayer.Log("Fehler beim Koperen einer Spende!", NameOf(KopierenToolStripMenuItem_Click), ex, DBLayer.LogType.Info, True)
        End Try

    End Sub

    Private Sub tsmiClipboardImport_Click(sender As Object, e As EventArgs) Handles tsmiClipboardImport.Click
        Try
            ImportFromExcel()
        Catch ex As Exception
            DBLayer.Log("Fehler beim Importieren der Spenden!", NameOf(tsmiClipboardImport_Click), ex, DBLayer.LogType.Info, True)
        End Try
    End Sub

    Private Sub tsmiRefNrCopy_Click(sender As Object, e As EventArgs) Handles tsmiRefNrCopy.Click
        Try
            If dgvSpenden.SelectedRows.Count > 0 Then
                ' Copying needs a reference number. REFNR is only set by SpendeFreigeben, so an
                ' empty cell means the row was never submitted.
                If Not DBLayer.GetValueOrDefault(dgvSpenden.SelectedRows(0).Cells(colRefNR.Name).Value, String.Empty) = String.Empty Then
                    My.Computer.Clipboard.SetText(dgvSpenden.SelectedRows(0).Cells(colRefNR.Name).Value)
                Else
                    MsgBox("Die Spende wurde noch nicht ans BMF übermittelt!", MsgBoxStyle.Information, "Spenden...")
                End If
            Else
                MsgBox("Wählen Sie bitte ein Zeile aus!", MsgBoxStyle.Information, "Spenden...")
            End If
        Catch ex As Exception
            DBLayer.Log("Fehler beim Kopieren der Referenznummer!", NameOf(tsmiRefNrCopy_Click), ex, DBLayer.LogType.Info, True)
        End Try
    End Sub

    Private Sub tsmiSupport_Click(sender As Object, e As EventArgs) Handles tsmiSupport.Click
        Try
            ' The mailto link is handed to the shell, which opens the default mail program.
            System.Diagnostics.Process.Start("mailto:spenden.hotline@support.example")
        Catch ex As Exception
            DBLayer.Log("Fehler beim Öffnen einer neuen Email an ""spenden.hotline@support.example""!", NameOf(tsmiSupport_Click), ex, DBLayer.LogType.Info, True)
        End Try
    End Sub

    Private Sub tsmiInfoWeb_Click(sender As Object, e As EventArgs) Handles tsmiInfoWeb.Click
        Try
            ' The address is handed to the shell, which opens it with the default handler.
            System.Diagnostics.Process.Start("www.support.example/Feuerwehr/Spenden")
        Catch ex As Exception
            DBLayer.Log("Fehler beim Öffnen der Webseite ""www.support.example/Feuerwehr/Spenden""!", NameOf(tsmiInfoWeb_Click), ex, DBLayer.LogType.Info, True)
        End Try
    End Sub

    Private Sub cbShowOpen_CheckedChanged(sender As Object, e As EventArgs) Handles cbShowOpen.CheckedChanged
        ' Every filter control calls the same builder, which rebuilds the full expression from all
        ' checkboxes rather than changing it step by step.
        FilterSpenden()
    End Sub

    Private Sub cbShowClosed_CheckedChanged(sender As Object, e As EventArgs) Handles cbShowClosed.CheckedChanged
        FilterSpenden()
    End Sub

    Private Sub cbFilterDouble_CheckedChanged(sender As Object, e As EventArgs) Handles cbFilterDouble.CheckedChanged
        FilterSpenden()
    End Sub

    Private Sub cbBmfNoCheck_CheckedChanged(sender As Object, e As EventArgs) Handles cbBmfNoCheck.CheckedChanged
        FilterSpenden()
    End Sub

    Private Sub cbBmfCheckError_CheckedChanged(sender As Object, e As EventArgs) Handles cbBmfCheckError.CheckedChanged
        FilterSpenden()
    End Sub

    Private Sub cbVbPKError_CheckedChanged(sender As Object, e As EventArgs) Handles cbVbPKError.CheckedChanged
        FilterSpenden()
    End Sub

    Private Sub cbSpendenError_CheckedChanged(sender As Object, e As EventArgs) Handles cbSpendenError.CheckedChanged
        FilterSpenden()
    End Sub

    Private Sub cbYearFilterActive_CheckedChanged(sender As Object, e As EventArgs) Handles cbYearFilterActive.CheckedChanged
        FilterSpenden()
    End Sub

    Private Sub nudYearFilter_ValueChanged(sender As Object, e As EventArgs) Handles nudYearFilter.ValueChanged
        FilterSpenden()
    End Sub

    Private Sub cbOnlyEchtDaten_CheckedChanged(sender As Object, e As EventArgs) Handles cbOnlyEchtDaten.CheckedChanged
        FilterSpenden()
    End Sub

    Private Sub dgfbSpenden_FilterCompleted(sender As Object, e As EventArgs) Handles dgfbSpenden.FilterCompleted
        Try
            ' Filtering can change which rows exist in the grid, so status images and duplicate
            ' flags are set again after each filter pass.
            FormatData()
        Catch ex As Exception
            DBLayer.Log("Fehler beim Filtern!", NameOf(dgfbSpenden_FilterCompleted), ex, DBLayer.LogType.Info, False)
        End Try
    End Sub

#End Region

#Region "Private Funktionen und Subs"

    ''' <summary>
    ''' Selection is tracked by UID rather than by row index, because the reload builds a new table
    ''' and row positions may shift.
    ''' </summary>
    Private Sub LoadSpenden()
        Try
            'Selektierte Row merken
            Dim selectedRowUID As Guid = Guid.Empty
            If dgvSpenden.SelectedRows.Count > 0 Then
                selectedRowUID = dgvSpenden.SelectedRows(0).Cells("colUID").Value
            End If

            Dim dt As DataTable = DBLayer.GetSpenden(DBLayer.DataSource, False)
            If Not dt Is Nothing Then
                ' DOUBLE is not stored in the database. It exists only on this in-memory table,
                ' starts False for every row, and the duplicate checks fill it.
                dt.Columns.Add("DOUBLE", GetType(Boolean)).DefaultValue = False
            End If
            dgvSpenden.DataSource = dt

            If selectedRowUID <> Guid.Empty Then
                ' If the remembered UID is no longer present, for example because that row was
                ' deleted, the query is empty and no row is selected.
                Dim result = From tRow As DataGridViewRow In dgvSpenden.Rows
                 Where CType(tRow.Cells("colUID").Value, Guid) = selectedRowUID

                If Not result Is Nothing AndAlso result.Count > 0 Then
                    result(0).Selected = True
                    dgvSpenden.FirstDisplayedScrollingRowIndex = result(0).Index
                End If
            End If
        Catch ex As Exception
            DBLayer.Log("Fehler beim Laden der Spenden!", NameOf(LoadSpenden), ex, DBLayer.LogType.Info, True)
        End Try
    End Sub

    Private Sub FilterSpenden()
        ' Changing ManualFilter can raise events that lead back here, so the flag makes nested
        ' calls return at once.
        If Not m_AllowFilterChanges Then Exit Sub

        Try
            m_AllowFilterChanges = False

            ' Each clause starts with "AND " and Substring(4) strips the first one. For example,
            ' with only cbShowClosed ticked, "AND DURCHGEFUEHRT = 1 " becomes "DURCHGEFUEHRT = 1
            ' ".
            Dim sFilter As String = ""
            If cbShowClosed.Checked Then
                sFilter += "AND DURCHGEFUEHRT = 1 "
            End If

            If cbShowOpen.Checked Then
                sFilter += "AND DURCHGEFUEHRT = 0"
            End If

            If cbVbPKError.Checked Then
                sFilter += "AND VBPKERROR <> ''"
            End If

            If cbSpendenError.Checked Then
                sFilter += "AND ERROR <> ''"
            End If

            If cbYearFilterActive.Checked Then
                ' The year is taken from the numeric box, and the clause is active only while
                ' cbYearFilterActive is ticked.
                sFilter += "AND SPENDENJAHR = " & nudYearFilter.Value
            End If

            If cbFilterDouble.Checked Then
                sFilter += "AND DOUBLE = 1"
            End If

            If cbBmfNoCheck.Checked Then
                sFilter += "AND BMFCHECK = 0"
            End If

            If cbBmfCheckError.Checked Then
                ' isnull turns a null BMFCHECKERROR into an empty string, so the clause matches
                ' only rows that have an error text.
                sFilter += "AND isnull(BMFCHECKERROR,'') <> ''"
            End If

            If cbOnlyEchtDaten.Checked Then
                sFilter += "AND (BMITEST = 0 and BMFTEST = 0)"
            End If

            If Not sFilter = String.Empty Then
                ' An empty string clears the manual filter when no box is ticked.
                dgfbSpenden.ManualFilter = sFilter.Substring(4)
            Else
                dgfbSpenden.ManualFilter = ""
            End If

        Catch ex As Exception
            DBLayer.Log("Filter changed", NameOf(FilterSpenden), ex, DBLayer.LogType.Info, False)
        Finally
            ' Resetting the flag in Finally ensures that a failed filter does not leave every
            ' later filter change ignored.
            m_AllowFilterChanges = True
        End Try
    End Sub

    Private Function DeleteSpende(row As DataGridViewRow, Optional refreshUI As Boolean = True) As Boolean
        ' The function returns True only when the user confirmed and the database delete did not
        ' throw.
        DeleteSpende = False
        Try
            If MsgBox("Möchten Sie diese Spende wirklich löschen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Löschen...") = MsgBoxResult.Yes Then
                'DB Löschen
                DBLayer.DeleteSpende(DBLayer.DataSource, row.DataBoundItem("UID"))
                DeleteSpende = True

                'Löschen aus Dokument
                DirectCast(dgvSpenden.DataSource, DataTable).Rows.Remove(CType(row.DataBoundItem, DataRowView).Row)

                'Accept DB Changes 
                DirectCast(dgvSpenden.DataSource, DataTable).AcceptChanges()

                ' Batch callers can pass False to skip the full reformat, which reruns the
                ' duplicate check over the whole table.
                If refreshUI Then
                    FormatData()
                End If
            End If
        Catch ex As Exception
            DBLayer.Log("Fehler beim Löschen einer Spende!", NameOf(DeleteSpende), ex, DBLayer.LogType.Info, True)
        End Try

        ' A deleted row has left the grid and has no bound item any more.
        If row.DataBoundItem IsNot Nothing Then row.DataBoundItem("DELETED") = DeleteSpende
    End Function

    ''' <summary>
    ''' The candidate rows come from the database, while the duplicate check runs against the grid's
    ''' table. Rows found to be duplicates are skipped, so they never get a vbPK in a batch. A
    ''' failure on one row is logged and the loop moves on to the next row.
    ''' </summary>
    Private Function RequestvbPKs() As Boolean
        Dim noError As Boolean = False
        Dim bGettingError As Boolean = False
        Dim bShowAfterFinished As Boolean = True
        Try
            If My.Settings.IsTestvbBK = True Then
                If MsgBox("Sie befinden sich im Testsystem!" & vbNewLine &
                          "Sind Sie sicher das Sie die vbPK für alle Einträge auslesen möchten?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Spenden...") = MsgBoxResult.No Then
                    bShowAfterFinished = False
                    ' Exit Function inside Try still runs Finally. The flag set above stops
                    ' Finally from reloading the grid and showing a result after the user has
                    ' cancelled.
                    Exit Function
                End If
            End If

            ' Batch rows are requested with showErrors False, so a run over many rows produces one
            ' summary message at the end instead of one dialog per failure.
            Me.SuspendLayout()

            Dim dt As DataTable = DBLayer.GetSpendenForvPK(DBLayer.DataSource)
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                Dim dtF As DataTable = dgvSpenden.DataSource
                For Each Row In dt.Rows
                    Try
                        'vbPK checken
                        If Not CheckDoublePerson(Row, dtF) Then
                            If Not RequestvbPK(Row, False) Then
                                bGettingError = True
                            End If
                        End If
                    Catch ex As Exception
                        DBLayer.Log("Fehler beim Abfragen der vbPK!", NameOf(RequestvbPKs), ex, DBLayer.LogType.Info, False)
                    End Try
                Next
            End If
        Catch ex As Exception
            DBLayer.Log("Fehler beim Abfragen der vbPK!", NameOf(RequestvbPKs), ex, DBLayer.LogType.Info, True)
        Finally
            If bShowAfterFinished = True Then
                ' The reload happens before ResumeLayout and the summary, so the grid is current
                ' when the message box appears.
                LoadSpenden()
                Me.ResumeLayout()
                If bGettingError Then
                    MsgBox("Es sind Fehler beim Abholen der vbPK aufgetreten!", MsgBoxStyle.Exclamation, "Spenden...")
                Else
                    MsgBox("vbPK erfolgreich abgeholt!", MsgBoxStyle.Information, "Spenden...")
                End If
            End If

        End Try
        noError = Not bGettingError
        Return noError
    End Function

    Private Function RequestvbPK(row As DataRow, Optional showErrors As Boolean = False) As Boolean
        Dim noError As Boolean = False
        Try
            ' The result may carry a SubResult. When it does, the SubResult is checked and stored
            ' first. The main result is then checked on its own and stored too. An empty vbPK
            ' counts as an error in both cases, and either part succeeding makes the function
            ' return True.
            Dim res As vbPK.Result = vbPK.GetvbPK(row)
            If Not res.SubResult Is Nothing Then
                If res.SubResult.IsError OrElse res.SubResult.vbPK = String.Empty Then
                    DBLayer.SpendeSetvbPKError(DBLayer.DataSource, row("UID"), res.SubResult.ErrorText)
                    DBLayer.Log("Fehler beim Abfragen der vbPK!", NameOf(RequestvbPK), New Exception(res.SubResult.ErrorText), DBLayer.LogType.Info, False)
                Else
                    ' The IsTestvbBK flag is passed with the vbPK, so the database records whether
                    ' it came from the test system. FormatData later reads that as BMITEST.
                    DBLayer.SpendeSetvbPK(DBLayer.DataSource, row("UID"), res.SubResult.vbPK, My.Settings.IsTestvbBK)
                    noError = True
                End If
            End If

            If res.IsError OrElse res.vbPK = String.Empty Then
                DBLayer.SpendeSetvbPKError(DBLayer.DataSource, row("UID"), res.ErrorText)
                DBLayer.Log("Fehler beim Abfragen der vbPK!", NameOf(RequestvbPK), New Exception(res.ErrorText), DBLayer.LogType.Info, showErrors)
            Else
                DBLayer.SpendeSetvbPK(DBLayer.DataSource, row("UID"), res.vbPK, My.Settings.IsTestvbBK)
                noError = True
            End If
        Catch ex As Exception
            DBLayer.Log("Fehler beim Abfragen der vbPK!", NameOf(RequestvbPK), ex, DBLayer.LogType.Info, showErrors)
        End Try

        Return noError
    End Function


    ''' <summary>
    ''' Works like RequestvbPKs but for submissions: the candidates come from GetSpendenForFreigabe,
    ''' duplicates in the grid are skipped, and a failure on one row does not stop the others.
    ''' </summary>
    Private Function SpendenFreigeben() As Boolean
        Dim noError As Boolean = False
        Dim bSpendeError As Boolean = False
        Dim bShowAfterFinished As Boolean = True
        Try
            If My.Settings.IsTestFreigabe = True Then
                If MsgBox("Sie befinden sich im Testsystem!" & vbNewLine &
                          "Sind Sie sicher das Sie alle Spenden übermitteln möchten?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Spenden...") = MsgBoxResult.No Then
                    bShowAfterFinished = False
                    Exit Function
                End If
            End If

            Me.SuspendLayout()

            Dim dt As DataTable = DBLayer.GetSpendenForFreigabe(DBLayer.DataSource)
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                Dim dtF As DataTable = dgvSpenden.DataSource
                For Each Row In dt.Rows
                    Try
                        'Status checken

                        If Not CheckDoublePerson(Row, dtF) Then
                            If Not SpendeFreigeben(Row, False) Then
                                bSpendeError = True
                            End If
                        End If
                    Catch ex As Exception
                        DBLayer.Log("Fehler beim Übermitteln der Spenden!", NameOf(SpendenFreigeben), ex, DBLayer.LogType.Info, False)
                    End Try
                Next
            End If
        Catch ex As Exception
            DBLayer.Log("Fehler beim Übermitteln der Spenden!", NameOf(bCommitAll_Click), ex, DBLayer.LogType.Info, True)
        Finally
            If bShowAfterFinished = True Then
                LoadSpenden()
                Me.ResumeLayout()
                If bSpendeError Then
                    MsgBox("Es sind Fehler beim Freigeben der Spende aufgetreten!", MsgBoxStyle.Exclamation, "Spenden...")
                Else
                    MsgBox("Spende erfolgreich freigegeben!", MsgBoxStyle.Information, "Spenden...")
                End If
            End If

        End Try
        noError = Not bSpendeError
        Return noError
    End Function

    Private Function SpendeFreigeben(row As DataRow, Optional showErrors As Boolean = False) As Boolean
        Dim noError As Boolean = False
        Try
            ' Each attempt gets a new MessageRefID and a timestamp REFNR in the form
            ' year-month-day-hour-minute-second-millisecond, with the hour not zero-padded. Both
            ' are stored whether the attempt succeeds or fails, so the reference used for the last
            ' attempt is kept.
            row("MessageRefID") = Guid.NewGuid()
            row("REFNR") = Now.ToString("yyyy-MM-dd-H-mm-ss-fff")
            Dim res As SpendenSubmit.Result = SpendenSubmit.SpendeFreigeben(row("UID"),
                                                                            row("vbPK"),
                                                                            row("SPENDE"),
                                                                            row("SPENDENJAHR"),
                                                                            row("MessageRefID"),
                                                                            row("REFNR"))
            If res.Success Then
                ' The IsTestFreigabe flag marks the row as submitted to the test system. That flag
                ' later surfaces as BMFTEST and drives the test-data column and the "only real
                ' data" filter.
                DBLayer.SpendeFreigegeben(DBLayer.DataSource, row("UID"), row("MessageRefID"), row("REFNR"), My.Settings.IsTestFreigabe)
                noError = True
            Else
                DBLayer.SpendeFreigegebenError(DBLayer.DataSource, row("UID"), res.ErrorText, row("MessageRefID"), row("REFNR"))
                DBLayer.Log("Fehler beim Übermitteln der Spenden!", NameOf(SpendeFreigeben), New Exception(res.ErrorText), DBLayer.LogType.Info, showErrors)
            End If
        Catch ex As Exception
            DBLayer.Log("Fehler beim Übermitteln der Spenden!", NameOf(SpendeFreigeben), ex, DBLayer.LogType.Info, showErrors)
        End Try
        Return noError
    End Function

    Private Sub SaveSpende(row As DataRow)
        Try
            ' A row with no UID, such as a new grid row or an imported line, gives Guid.Empty
            ' here, and that value is what InsertUpdateSpenden receives.
            Dim uid As Guid = DBLayer.GetValueOrDefault(row("UID"), Guid.Empty)

            'Defaultwerte auffüllen
            row("SPENDENJAHR") = DBLayer.GetValueOrDefault(row("SPENDENJAHR"), Now.Year - 1)
            row("GEB_DATUM") = DBLayer.GetValueOrDefault(row("GEB_DATUM"), Now)
            row("SPENDE") = DBLayer.GetValueOrDefault(row("SPENDE"), 0)
            row("DELETED") = DBLayer.GetValueOrDefault(row("DELETED"), 0)
            row("DURCHGEFUEHRT") = DBLayer.GetValueOrDefault(row("DURCHGEFUEHRT"), 0)
            row("CRDAT") = DBLayer.GetValueOrDefault(row("CRDAT"), Now)
            row("BMFCHECK") = DBLayer.GetValueOrDefault(row("BMFCHECK"), 0)
            row("BMITEST") = DBLayer.GetValueOrDefault(row("BMITEST"), 0)
            row("BMFTEST") = DBLayer.GetValueOrDefault(row("BMFTEST"), 0)


            DBLayer.InsertUpdateSpenden(DBLayer.DataSource, uid, row("TITEL").ToString,
                                        row("VORNAME").ToString,
                                        row("NACHNAME").ToString,
                                        row("GEB_DATUM"),
                                        row("GEB_ORT").ToString,
                                        row("GEB_NAME").ToString,
                                        row("SEX").ToString,
                                        row("STAAT").ToString,
                                        row("ADRESSE_STAAT").ToString,
                                        row("PLZ").ToString,
                                        row("ORT").ToString,
                                        row("STRASSE").ToString,
                                        row("HAUS_NR").ToString,
                                        row("SPENDE"),
                                        row("SPENDENJAHR"),
                                        row("GEMEINDE").ToString,
                                        row("COMMENT").ToString)

            'UID übergeben
            row("UID") = uid
        Catch ex As Exception
            DBLayer.Log("Fehler beim Speichern der Spende!", NameOf(SaveSpende), ex, DBLayer.LogType.Info, True)
        End Try
    End Sub

    Private Sub FormatData()
        Try
            ' The duplicate check runs once for the whole table, and each row is then formatted
            ' with checkDouble False. Without that flag the full-table check would run again for
            ' every row.
            CheckDoublePerson()

            For Each Row In dgvSpenden.Rows
                FormatData(Row, False)
            Next
        Catch ex As Exception
            DBLayer.Log("Fehler beim Formatieren der Zeilen!", NameOf(FormatData), ex, DBLayer.LogType.Info, False)
        End Try
    End Sub

    Private Sub FormatData(row As DataGridViewRow, Optional checkDouble As Boolean = True)
        Try
            Dim rowView As DataRowView = row.DataBoundItem
            If Not rowView Is Nothing Then
                Dim dbRow As DataRow = rowView.Row

                If checkDouble Then
                    CheckDoublePerson()
                End If

                ' Deleted or submitted rows become read-only. The values are compared with "1"
                ' through loose conversion, so both numeric and Boolean True stored values match.
                If row.Index > -1 Then
                    If DBLayer.GetValueOrDefault(dbRow("DELETED"), 0) = "1" OrElse
                        DBLayer.GetValueOrDefault(row.Cells(colStatus.Name).Value, 0) = "1" Then
                        'Gelschte Spenden darf NICHT bearbeitet werden 
                        row.ReadOnly = True
                    Else
                        If Not DBLayer.GetValueOrDefault(dbRow("vbPK"), String.Empty) = String.Empty Then
                            For Each tColumn As DataGridViewColumn In dgvSpenden.Columns
                                If Not tColumn Is colSpende AndAlso Not tColumn Is colSpendenJahr Then
                                End If
                            Next
                        End If
                    End If

                    row.Cells(colBMI.Name).ToolTipText = DBLayer.GetValueOrDefault(dbRow("BMIToolTip").ToString, String.Empty)
                    row.Cells(colBMF.Name).ToolTipText = DBLayer.GetValueOrDefault(dbRow("BMFToolTip").ToString, String.Empty)

                    'BMF Check Status
                    If DBLayer.GetValueOrDefault(dbRow("BMFCHECK"), False) Then
                        row.Cells(colBMFChecked.Name).ToolTipText = "Erfolg"
                    ElseIf DBLayer.GetValueOrDefault(dbRow("BMFCHECKERROR"), String.Empty) = String.Empty Then
                        row.Cells(colBMFChecked.Name).ToolTipText = "Die Spende wurde noch nicht geprüft!"
                    Else
                        row.Cells(colBMFChecked.Name).ToolTipText = " Fehler:" & vbNewLine & DBLayer.GetValueOrDefault(dbRow("BMFCHECKERROR"), String.Empty)
                    End If

                    ' The BMI image and Tag depend only on whether a vbPK is stored. The
                    ' double-click handler reads this Tag to block a second request.
                    If DBLayer.GetValueOrDefault(dbRow("vbPK"), String.Empty) = String.Empty Then
                        row.Cells(colBMI.Name).Value = ilStatus.Images(0)
                        row.Cells(colBMI.Name).Tag = False
                    Else
                        row.Cells(colBMI.Name).Value = ilStatus.Images(1)
                        row.Cells(colBMI.Name).Tag = True
                    End If

                    ' The BMF image and Tag follow colStatus. A True Tag blocks the double-click
                    ' submission and the single-row delete.
                    If DBLayer.GetValueOrDefault(row.Cells(colStatus.Name).Value, False) Then
                        row.Cells(colBMF.Name).Value = ilStatus.Images(1)
                        row.Cells(colBMF.Name).Tag = True
                    Else
                        row.Cells(colBMF.Name).Value = ilStatus.Images(0)
                        row.Cells(colBMF.Name).Tag = False
                    End If

                    ' The check column uses image 1 for checked, 2 for checked with an error and 3
                    ' for not yet checked. The Tag is True only for a successful check.
                    If DBLayer.GetValueOrDefault(dbRow("BMFCHECK"), False) Then
                        row.Cells(colBMFChecked.Name).Value = ilStatus.Images(1)
                        row.Cells(colBMFChecked.Name).Tag = True
                    Else
                        If Not DBLayer.GetValueOrDefault(dbRow("BMFCHECKERROR"), String.Empty) = String.Empty Then
                            row.Cells(colBMFChecked.Name).Value = ilStatus.Images(2)
                        Else
                            row.Cells(colBMFChecked.Name).Value = ilStatus.Images(3)
                        End If
                        row.Cells(colBMFChecked.Name).Tag = False
                    End If

                    ' A row counts as test data if either its vbPK or its submission came from a
                    ' test system.
                    If DBLayer.GetValueOrDefault(dbRow("BMITEST"), False) = 1 OrElse
                        DBLayer.GetValueOrDefault(dbRow("BMFTEST"), False) = 1 Then
                        row.Cells(colTestData.Name).Value = True
                    Else
                        row.Cells(colTestData.Name).Value = False
                    End If
                End If
            End If
        Catch ex As Exception
            DBLayer.Log("Fehler beim Formatieren der Zeile!", NameOf(FormatData), ex, DBLayer.LogType.Info, False)
        End Try
    End Sub

    Private Sub ImportFromExcel()
        Try
            ' Clipboard text is split into lines on CR and LF with empty entries removed, so CRLF
            ' endings and blank lines produce no empty rows. At least one header line plus one
            ' data line is needed.
            If MsgBox("Möchten Sie die Daten aus der Zwischenablage übernehmen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Spenden import ...") = MsgBoxResult.Yes Then
                If Clipboard.ContainsText Then

                    Dim text As String() = Clipboard.GetText.Split((vbCr & vbLf).ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                    If text.Count > 1 Then
                        Dim Columns As New Dictionary(Of Integer, String)
                        Dim ColumnNames As String() = text(0).Split(vbTab.ToCharArray())
                        'Spalten zuweisen
                        For i As Integer = 0 To ColumnNames.GetLength(0) - 1
                            Select Case ColumnNames(i).ToLower.Trim
                                Case "titel"
                                    Columns.Add(i, "TITEL")
                                Case "vorname"
                                    Columns.Add(i, "VORNAME")
                                Case "nachname"
                                    Columns.Add(i, "NACHNAME")
                                Case "geburtstag", "geburtsdatum"
                                    Columns.Add(i, "GEB_DATUM")
                                Case "spende"
                                    Columns.Add(i, "SPENDE")
                                Case "spendenjahr"
                                    Columns.Add(i, "SPENDENJAHR")
                                Case "plz"
                                    Columns.Add(i, "PLZ")
                                Case "straße"
                                    Columns.Add(i, "STRASSE")
                                Case "haus nr."
                                    Columns.Add(i, "HAUS_NR")
                                Case "kommentar"
                                    Columns.Add(i, "COMMENT")
                            End Select
                        Next

                        'Daten uberprüfen:

                        If Not Columns.Count = 0 Then
                            Dim Firstline As Boolean = True
                            ' Clone copies only the grid table's schema, DOUBLE included, so
                            ' parsed rows can be typed without touching the grid.
                            Dim dt As DataTable = CType(dgvSpenden.DataSource, DataTable).Clone

                            For Each line In text
                                If Firstline Then
                                    Firstline = False
                                Else
                                    Dim Columns_ As String() = line.Split(vbTab.ToCharArray())
                                    Dim dr As DataRow = dt.NewRow
                                    For Each item In Columns
                                        ' Every data line is indexed by the header positions. A
                                        ' line with fewer tab fields than a mapped index throws,
                                        ' and because saving starts only after all lines are
                                        ' parsed, that aborts the whole import before any row is
                                        ' saved.
                                        Dim colValue As String = Columns_(item.Key)
                                        If item.Value.ToLower = "spende" Then
                                            ' The euro sign and surrounding blanks are removed
                                            ' from the donation value, so "50 €" is stored as
                                            ' "50".
                                            colValue = colValue.Replace("€", "")
                                            colValue = colValue.Trim
                                        End If

                                        dr(item.Value) = colValue
                                    Next
                                    dt.Rows.Add(dr)
                                End If
                            Next

                            If dt.Rows.Count > 0 Then
                                For Each item In dt.Rows
                                    ' Each imported row goes through SaveSpende, which fills the
                                    ' same defaults as a grid edit. With no UID, every row is
                                    ' inserted as a new donation.
                                    SaveSpende(item)
                                Next
                            End If
                        Else
                            DBLayer.Log("Es wurden keine Daten, in der Zwischenablage, zum Importieren gefunden!", NameOf(ImportFromExcel), Nothing, DBLayer.LogType.Info, True)
                        End If
                    Else
                        DBLayer.Log("Die Daten in der Zwischenablage sind nicht im richtigen Format!", NameOf(ImportFromExcel), Nothing, DBLayer.LogType.Info, True)
                    End If
                Else
                    DBLayer.Log("Es wurden keine Daten in der Zwischenablage gefunden!", NameOf(ImportFromExcel), Nothing, DBLayer.LogType.Info, True)
                End If
            End If
        Catch ex As Exception
            DBLayer.Log("Fehler beim Importieren der Spenden!", NameOf(ImportFromExcel), ex, DBLayer.LogType.Info, True)
        Finally
            ' The reload in Finally shows whatever was saved, even if a later step failed.
            LoadSpenden()
        End Try
    End Sub


    ''' <summary>
    ''' Two passes over the whole table. The first gathers every row that belongs to some duplicate
    ''' group; CheckDoublePersonTest sets those rows True. The second resets DOUBLE to False on all
    ''' other rows, clearing flags left over from earlier edits.
    ''' </summary>
    Private Sub CheckDoublePerson()
        Try
            Dim dt As DataTable = dgvSpenden.DataSource
            Dim groupedRows As New List(Of DataRow)
            For Each Row In dt.Rows
                ' Rows already gathered into a group are not tested again, so each group is
                ' searched once, from its first member.
                If Not groupedRows.Contains(Row) Then
                    Dim duplicateRows As List(Of DataRow) = CheckDoublePersonTest(Row, dt)
                    If Not duplicateRows Is Nothing AndAlso duplicateRows.Count > 0 Then
                        groupedRows.Add(Row)
                        groupedRows.AddRange(duplicateRows)
                    End If
                End If
            Next

            For Each Row In dt.Rows
                If Not groupedRows.Contains(Row) Then
                    Row("DOUBLE") = False
                End If
            Next
        Catch ex As Exception
            DBLayer.Log("Fehler beim Suchen nach doppelten Spenden!", NameOf(CheckDoublePerson), ex, DBLayer.LogType.Info, True)
        End Try
    End Sub

    Private Function CheckDoublePersonTest(row As DataRow, dt As DataTable) As List(Of DataRow)
        Dim duplicateRows As New List(Of DataRow)
        Try
            Dim resultList As List(Of DataRow)

            ' Two rows count as the same donor when first and last name match without regard to
            ' case, the donation year matches, the birth dates fall on the same day, and the other
            ' row is not deleted.
            resultList = (From tRrow As DataRow In dt.Rows
                     Where tRrow("VORNAME").ToString.ToLower = row("VORNAME").ToString.ToLower And
                         tRrow("NACHNAME").ToString.ToLower = row("NACHNAME").ToString.ToLower And
                         tRrow("SPENDENJAHR").ToString.ToLower = row("SPENDENJAHR").ToString.ToLower And
                         CDate(tRrow("GEB_DATUM")).Date = CDate(row("GEB_DATUM")).Date And
                         tRrow("DELETED") = 0).ToList

            If Not resultList Is Nothing Then
                ' The match list includes the row itself when the row is in dt. So a duplicate
                ' means more than one match, any match for a detached row, or a single match that
                ' is another row. For example, two live rows for the same person in one year give
                ' a count of 2, and both are flagged.
                If resultList.Count > 1 OrElse (row.RowState = DataRowState.Detached AndAlso resultList.Count > 0) OrElse (resultList.Count = 1 AndAlso Not resultList(0) Is row) Then
                    duplicateRows.AddRange(resultList)
                    For Each doubleRow In resultList
                        ' The UID comparison stops a row from flagging itself when the row appears
                        ' in its own match list.
                        If Not doubleRow("UID") = row("UID") Then
                            doubleRow("DOUBLE") = True
                            row("DOUBLE") = True
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            DBLayer.Log("Fehler beim Suchen nach doppelten Spenden!", NameOf(CheckDoublePersonTest), ex, DBLayer.LogType.Info, False)
        End Try

        Return duplicateRows
    End Function

    ''' <summary>
    ''' Checks a row from a database query against the grid's table. Such a row usually also appears
    ''' in dt as a separate object with the same UID; the UID comparison keeps that copy from
    ''' counting, so only a different donation marks it as a duplicate.
    ''' </summary>
    Private Function CheckDoublePerson(row As DataRow, dt As DataTable) As Boolean
        Try
            ' DOUBLE is reset first, so the returned value reflects only this check and not an
            ' earlier run.
            row("DOUBLE") = False
            'doppelte ausfiltern
            Dim resultList As List(Of Object) = (From tRrow In dt.Rows
                     Where tRrow("VORNAME").ToString.ToLower = row("VORNAME").ToString.ToLower And
                         tRrow("NACHNAME").ToString.ToLower = row("NACHNAME").ToString.ToLower And
                         tRrow("SPENDENJAHR").ToString.ToLower = row("SPENDENJAHR").ToString.ToLower And
                         CDate(tRrow("GEB_DATUM")).Date = CDate(row("GEB_DATUM")).Date And
                         tRrow("DELETED") = 0).ToList

            If Not resultList Is Nothing Then
                If resultList.Count > 1 OrElse (row.RowState = DataRowState.Detached AndAlso resultList.Count > 0) OrElse (resultList.Count = 1 AndAlso Not resultList(0) Is row) Then
                    For Each doubleRow In resultList
                        If Not doubleRow("UID") = row("UID") Then
                            doubleRow("DOUBLE") = True
                            row("DOUBLE") = True
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            DBLayer.Log("Fehler beim Suchen nach doppelten Spenden!", NameOf(CheckDoublePerson), ex, DBLayer.LogType.Info, False)
        End Try

        ' True means a duplicate was found, and the batch callers then skip the row.
        Return row("DOUBLE")
    End Function

    Private Sub CheckBMF()
        Try
            'Abgeschlossene Spenden auslesen
            Dim completedRows = From tRow As DataRow In CType(dgvSpenden.DataSource, DataTable).Rows
                     Where tRow("DURCHGEFUEHRT") = True AndAlso tRow("DELETED") = False AndAlso
                     tRow("BMFCHECK") = False AndAlso
                     DBLayer.GetValueOrDefault(tRow("REFNR"), String.Empty) <> String.Empty
                     Select tRow

            If Not completedRows Is Nothing AndAlso completedRows.Count > 0 Then
                Dim completedRowList As New List(Of DataRow)
                completedRowList.AddRange(completedRows.ToList)

                ' Rows are checked as one batch. Success covers the call itself, DateiSuccess
                ' whether the returned data reported faulty donations, and DataFound whether there
                ' was any data yet; each case gets its own message.
                Dim res As CheckSpende.Result = CheckSpende.CheckDonationRows(completedRowList)
                If res.Success Then
                    If res.DateiSuccess Then
                        If res.DataFound Then
                            DBLayer.Log("Alle Spenden erfolgreich geprüft!", "bCheckBMF", Nothing, DBLayer.LogType.Info, True)
                        Else
                            DBLayer.Log("Es wurden keine Daten in der FinanzOnline DataBox gefunden!" & vbNewLine &
                                "Versuchen Sie es später erneut.", "bCheckBMF", Nothing, DBLayer.LogType.Info, True)
                        End If
                    Else
                        Dim ex As New Exception(res.DateiErrorText)
                        DBLayer.Log("Fehlerhafte Spenden gefunden!", "bCheckBMF", ex, DBLayer.LogType.Info, True)
                    End If
                Else
                    Dim ex As New Exception(res.ErrorText)
                    DBLayer.Log("Fehler beim Prüfen der Spenden mit dem BMF!", "bCheckBMF", ex, DBLayer.LogType.Info, True)
                End If
            Else
                MsgBox("Es wurden keine Spenden gefunden die überprüft werden können!", MsgBoxStyle.Information, "Spenden...")
            End If
        Catch ex As Exception
            DBLayer.Log("Fehler beim Prüfen der Spenden mit dem BMF!", "bCheckBMF", ex, DBLayer.LogType.Info, True)
        End Try
    End Sub

    ''' <summary>
    ''' Locks the whole form during long remote work. It must be paired with ShowWorkEnd, which is
    ''' the only place the form is enabled again.
    ''' </summary>
    Public Sub ShowWork()
        'Form sperren
        Try
            Me.SuspendLayout()
            Me.Cursor = Cursors.WaitCursor
            Me.Enabled = False
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reverses ShowWork. Any error is swallowed so the form is still re-enabled on the remaining
    ''' steps.
    ''' </summary>
    Public Sub ShowWorkEnd()
        Try
            Me.ResumeLayout()
            Me.Cursor = Cursors.Default
            Me.Enabled = True
        Catch ex As Exception

        End Try
    End Sub
#End Region

End Class
