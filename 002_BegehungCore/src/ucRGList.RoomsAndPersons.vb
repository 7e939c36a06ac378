' Loads the room grid and the first section row for an RG, and manages eight person slots per RG,
' numbered 1 to 8. Each slot is a TextBox: Text holds the display names and Tag holds a
' semicolon-separated PNR list. LoadPersTypen fills the slots from BGH.RG_PERSONEN. The selector
' buttons, the shared context menu and the lost-focus handlers change slots, and each of these
' paths calls SavePersons, which writes all eight slots back for the row selected in dgRGList.
' cmdSave.Enabled is turned on by edits and turned off again by a successful load or save.
Imports System.ComponentModel

Imports TORTERIO.BLL.Persons
Imports TORTERIO.LogHandler
Imports TORTERIO.RKVView.CommonUIControls

Partial Public Class ucRGList
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' When SelectRaeume returns Nothing, the extra column is skipped and Nothing is passed on to
    ''' the grid fill.
    ''' </summary>
    Private Sub LoadRooms()
        Me.m_RoomTable = DBLayer.SelectRaeume(Me._dataSource)
        If Me.m_RoomTable IsNot Nothing Then
            ' The column exists only in memory, and existing rows hold DBNull in it until
            ' something sets a value.
            Me.m_RoomTable.Columns.Add("IS_CHECKED", GetType(Boolean))
        End If

        Tools.DataGridViewServiceProvider.Fill(Me.dgRooms, Me.m_RoomTable)
        ' The sort runs after the fill so the grid is ordered by colRNR whatever order the query
        ' returned.
        Me.dgRooms.Sort(Me.colRNR, System.ComponentModel.ListSortDirection.Ascending)
    End Sub

    ''' <summary>
    ''' This keeps its previous value when LoadRGAbschn finds no rows, because it is never reset to
    ''' Nothing there.
    ''' </summary>
    Public Property m_rgabschn As System.Data.DataRow
    Private Sub LoadRGAbschn(rgId As Guid)
        Dim rgabscht_table As DataTable = DBLayer.SelectRundgangAbschnitte(rgId)
        If rgabscht_table IsNot Nothing AndAlso rgabscht_table.Rows.Count > 0 Then
            ' Only the first section row is kept, and any further rows are ignored.
            Me.m_rgabschn = rgabscht_table.Rows(0)
        End If

    End Sub

    Private Sub ClearRGAbschnList()

    End Sub

    ''' <summary>
    ''' A single ContextMenuStrip is shared by six buttons, so its handlers use SourceControl to
    ''' work out which button opened it. tbSonstText and txtZurKenntnis (types 6 and 8) get no menu.
    ''' </summary>
    Private Sub AddContextMenuToPersons()
        Me.m_ContextMenuPersons = New ContextMenuStrip
        AddHandler Me.m_ContextMenuPersons.Opening, AddressOf Me.ContextMenuPersons_Opening
        AddHandler Me.m_ContextMenuPersons.ItemClicked, AddressOf Me.ContextMenuPersons_ItemClicked

        Me.cmdHochbau.ContextMenuStrip = Me.m_ContextMenuPersons
        Me.cmdHKLS.ContextMenuStrip = Me.m_ContextMenuPersons
        Me.cmdElektro.ContextMenuStrip = Me.m_ContextMenuPersons
        Me.cmdSonstige.ContextMenuStrip = Me.m_ContextMenuPersons
        Me.cmdBetriebsrat.ContextMenuStrip = Me.m_ContextMenuPersons
        Me.cmdDurchVon.ContextMenuStrip = Me.m_ContextMenuPersons

    End Sub

    Private Sub ContextMenuPersons_Opening(sender As Object, e As CancelEventArgs)
        Dim contextMenu As ContextMenuStrip = DirectCast(sender, ContextMenuStrip)
        ' Abrufen des Steuerelements, das dem ContextMenuStrip zugeordnet ist
        Dim controlWithContextMenu As Control = contextMenu.SourceControl
        ' Items are cleared on every opening so the menu lists only history for the button just
        ' clicked. With no selected RG row or no history rows, the menu stays empty.
        contextMenu.Items.Clear()
        If controlWithContextMenu IsNot Nothing Then
            Dim typID As Integer = 0
            ' The button name is mapped to the slot type used by LoadPersTypen and SavePersons.
            ' Types 6 and 8 have no button here, and an unmatched name leaves typID at 0.
            Select Case controlWithContextMenu.Name
                Case Me.cmdHochbau.Name
                    typID = 1
                Case Me.cmdHKLS.Name
                    typID = 2
                Case Me.cmdElektro.Name
                    typID = 3
                Case Me.cmdSonstige.Name
                    typID = 4
                Case Me.cmdBetriebsrat.Name
                    typID = 5
                Case Me.cmdDurchVon.Name
                    typID = 7
            End Select


            If Me.dgRGList.SelectedRows.Count > 0 Then
                Dim rgRow = DirectCast(Me.dgRGList.SelectedRows(0).DataBoundItem, DataRowView).Row
                ' History is looked up with the selected row's RG_TYP_ID and CRUID plus the slot
                ' type.
                Dim persons As DataTable = DBLayer.SelectRundgangPersonenHistoryByType(Me._dataSource, CInt(rgRow.Item("RG_TYP_ID")), 12, typID, rgRow.Item("CRUID"))
                If persons IsNot Nothing AndAlso persons.Rows.Count > 0 Then
                    For Each pers In persons.Rows
                        ' IDENT is shown as the item text, and PNR goes in Tag because
                        ' ContextMenuPersons_ItemClicked reads the PNR back from there.
                        Dim toolStripItem As ToolStripItem = contextMenu.Items.Add(pers("IDENT"))
                        toolStripItem.Tag = pers("PNR")
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Appends the clicked person to the slot of the button that opened the menu, keeping the PNRs
    ''' already there. The selector buttons do the opposite and replace the whole slot.
    ''' </summary>
    Private Sub ContextMenuPersons_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs)
        Dim contextMenu As ContextMenuStrip = DirectCast(sender, ContextMenuStrip)
        Dim controlWithContextMenu As Control = contextMenu.SourceControl
        If controlWithContextMenu IsNot Nothing Then
            Select Case controlWithContextMenu.Name
                Case Me.cmdHochbau.Name
                    PersonAddPNRToTextBox(Me.tbHochbau, CStr(e.ClickedItem.Tag))
                Case Me.cmdHKLS.Name
                    PersonAddPNRToTextBox(Me.tbHKLS, CStr(e.ClickedItem.Tag))
                Case Me.cmdElektro.Name
                    PersonAddPNRToTextBox(Me.tbElektro, CStr(e.ClickedItem.Tag))
                Case Me.cmdSonstige.Name
                    PersonAddPNRToTextBox(Me.tbSonstige, CStr(e.ClickedItem.Tag))
                Case Me.cmdBetriebsrat.Name
                    PersonAddPNRToTextBox(Me.tbBetriebsrat, CStr(e.ClickedItem.Tag))
                Case Me.cmdDurchVon.Name
                    PersonAddPNRToTextBox(Me.txtDurchVon, CStr(e.ClickedItem.Tag))

            End Select
            ' SavePersons disables cmdSave again on success, so the button stays enabled only if
            ' saving threw.
            Me.cmdSave.Enabled = True
            Me.SavePersons()
        End If
    End Sub

    ''' <summary>
    ''' Tag is treated as a semicolon list, and duplicates are skipped by splitting it and searching
    ''' for the PNR. Example: Tag "" plus "A1" gives "A1"; plus "B2" gives "A1;B2;"; plus "C3" gives
    ''' "A1;B2;C3;". Adding "B2" again finds it in {"A1","B2","C3",""}, so Tag is left unchanged.
    ''' </summary>
    Private Sub PersonAddPNRToTextBox(textBox As TextBox, pnr As String)
        If textBox.Tag = String.Empty Then
            textBox.Tag = pnr
        ElseIf textBox.Tag.ToString.EndsWith(";") AndAlso Array.IndexOf(textBox.Tag.ToString.Split(";"c), pnr) < 0 Then
            textBox.Tag = textBox.Tag & pnr & ";"
        ElseIf Array.IndexOf(textBox.Tag.ToString.Split(";"c), pnr) < 0 Then
            textBox.Tag = textBox.Tag & ";" & pnr & ";"
        End If
        ' Text is rebuilt from the whole Tag, not appended to, so names always match the full PNR
        ' list.
        textBox.Text = TORTERIO.BLL.FMPerson.PNRs2Names(Me._dataSource, textBox.Tag, ";")
    End Sub

    ''' <summary>
    ''' All eight slots are cleared before loading, so types with no database row stay empty rather
    ''' than showing the previous RG. If two rows share a type, the later row overwrites the earlier
    ''' one.
    ''' </summary>
    Private Sub LoadPersTypen(rgId As Guid)
        Try
            Me.PersonenTextboxenRuecksetzen()
            Dim query As String = "select * from BGH.RG_PERSONEN where  RG_ID=@rgid"
            ' The RG id is passed as the @rgid parameter rather than being concatenated into the
            ' SQL text.
            Dim result As DataTable = Me._dataSource.RunQuery(query, Me._dataSource.GetNewParameter("@rgid", rgId))

            For Each row As DataRow In result.Rows
                If row("rg_personentyp_id") = 1 Then
                    'Hochbau
                    Me.tbHochbau.Text = row("person_ident")
                    Me.tbHochbau.Tag = row("person_pnr")
                ElseIf row("rg_personentyp_id") = 2 Then
                    'HKLS
                    Me.tbHKLS.Text = row("person_ident")
                    Me.tbHKLS.Tag = row("person_pnr")
                ElseIf row("rg_personentyp_id") = 3 Then
                    'Elektro
                    Me.tbElektro.Text = row("person_ident")
                    Me.tbElektro.Tag = row("person_pnr")
                ElseIf row("rg_personentyp_id") = 4 Then
                    'Sonstige
                    Me.tbSonstige.Text = row("person_ident")
                    Me.tbSonstige.Tag = row("person_pnr")
                ElseIf row("rg_personentyp_id") = 5 Then
                    'Betriebsrat
                    Me.tbBetriebsrat.Text = row("person_ident")
                    Me.tbBetriebsrat.Tag = row("person_pnr")
                ElseIf row("rg_personentyp_id") = 6 Then
                    'Sonstige Text 
                    Me.tbSonstText.Text = row("person_ident")
                    Me.tbSonstText.Tag = row("person_pnr")
                ElseIf row("rg_personentyp_id") = 7 Then
                    'Durchgeführt  Text 
                    Me.txtDurchVon.Text = row("person_ident")
                    Me.txtDurchVon.Tag = row("person_pnr")
                ElseIf row("rg_personentyp_id") = 8 Then
                    'Zur Kenntnis genomen  Text 
                    Me.txtZurKenntnis.Text = row("person_ident")
                    Me.txtZurKenntnis.Tag = row("person_pnr")
                End If
            Next
            ' Save is disabled because the slots now match the database. On an exception this line
            ' is skipped and some slots may be only partly filled.
            Me.cmdSave.Enabled = False
        Catch ex As Exception
            ShowError(GetType(ucRGList), "Fehler beim Laden der Daten " + vbCrLf + ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Tag is set to an empty string rather than Nothing, because PersonAddPNRToTextBox checks Tag
    ''' against String.Empty to decide whether to start a new list.
    ''' </summary>
    Private Sub PersonenTextboxenRuecksetzen()
        Me.tbHochbau.Text = ""
        Me.tbHochbau.Tag = ""
        Me.tbElektro.Text = ""
        Me.tbElektro.Tag = ""
        Me.tbHKLS.Text = ""
        Me.tbHKLS.Tag = ""
        Me.tbBetriebsrat.Text = ""
        Me.tbBetriebsrat.Tag = ""
        Me.tbSonstige.Text = ""
        Me.tbSonstige.Tag = ""
        Me.tbSonstText.Text = ""
        Me.tbSonstText.Tag = ""
        Me.txtDurchVon.Text = ""
        Me.txtDurchVon.Tag = ""
        Me.txtZurKenntnis.Text = ""
        Me.txtZurKenntnis.Tag = ""
    End Sub

    Private Sub cmdSave_Click(sender As System.Object, e As EventArgs) Handles cmdSave.Click
        Me.SavePersons()
    End Sub

    ''' <summary>
    ''' Writes all eight slots on every call, whichever one changed, as type number, Text and Tag. A
    ''' selected dgRGList row is required; with none, SelectedRows(0) throws and the error goes to
    ''' ShowError.
    ''' </summary>
    Private Sub SavePersons()
        Try
            ' The rg_id of this row keys every write below, so changing the grid selection
            ' redirects where the slots are saved.
            Dim RGRow = DirectCast(Me.dgRGList.SelectedRows(0).DataBoundItem, DataRowView).Row

            DBLayer.InsertUpdatePerson(Me._dataSource, RGRow.Item("rg_id"), 1, Me.tbHochbau.Text, Me.tbHochbau.Tag)
            DBLayer.InsertUpdatePerson(Me._dataSource, RGRow.Item("rg_id"), 2, Me.tbHKLS.Text, Me.tbHKLS.Tag)
            DBLayer.InsertUpdatePerson(Me._dataSource, RGRow.Item("rg_id"), 3, Me.tbElektro.Text, Me.tbElektro.Tag)
            DBLayer.InsertUpdatePerson(Me._dataSource, RGRow.Item("rg_id"), 4, Me.tbSonstige.Text, Me.tbSonstige.Tag)
            DBLayer.InsertUpdatePerson(Me._dataSource, RGRow.Item("rg_id"), 5, Me.tbBetriebsrat.Text, Me.tbBetriebsrat.Tag)
            DBLayer.InsertUpdatePerson(Me._dataSource, RGRow.Item("rg_id"), 6, Me.tbSonstText.Text, Me.tbSonstText.Tag)
            DBLayer.InsertUpdatePerson(Me._dataSource, RGRow.Item("rg_id"), 7, Me.txtDurchVon.Text, Me.txtDurchVon.Tag)
            DBLayer.InsertUpdatePerson(Me._dataSource, RGRow.Item("rg_id"), 8, Me.txtZurKenntnis.Text, Me.txtZurKenntnis.Tag)

            ' This is reached only if all eight writes succeed. If one throws, the later types are
            ' not written and cmdSave keeps its state.
            Me.cmdSave.Enabled = False
        Catch ex As Exception
            ShowError(GetType(ucRGList), "Fehler beim Speichern " + vbCrLf + ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' The selector opens preloaded with the slot's current PNRs. On OK, the slot's Tag and Text
    ''' are replaced by the selector's PNRs and Names and saved at once. Cancel leaves the slot
    ''' unchanged.
    ''' </summary>
    Private Sub cmdHochbau_Click(sender As System.Object, e As EventArgs) Handles cmdHochbau.Click
        Try
            Dim persSel = New PersonSelector(Me.tbHochbau.Tag, 10, Me._dataSource, PersonSelector.FormContent.AssignedPersons, PersonSelector.FormInitialState.StandarViewChosen, PersonSelector.ExternalActions.CanSelectPersons, Nothing)
            Dim f As DialogResult = persSel.ShowSelector(Me)
            If f = DialogResult.OK Then
                Me.tbHochbau.Tag = persSel.PNRs
                Me.tbHochbau.Text = persSel.Names
                Me.cmdSave.Enabled = True
                Me.SavePersons()
            End If

        Catch ex As Exception
            ShowError(GetType(ucRGList), "Fehler beim Auswahl der Person(Hochbau) " + vbCrLf + ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as cmdHochbau_Click, applied to tbHKLS (type 2).
    ''' </summary>
    Private Sub cmdHKLS_Click(sender As System.Object, e As EventArgs) Handles cmdHKLS.Click
        Try
            Dim persSel = New PersonSelector(Me.tbHKLS.Tag, 10, Me._dataSource, PersonSelector.FormContent.AssignedPersons, PersonSelector.FormInitialState.StandarViewChosen, PersonSelector.ExternalActions.CanSelectPersons, Nothing)
            Dim f As DialogResult = persSel.ShowSelector(Me)
            If f = DialogResult.OK Then
                Me.tbHKLS.Tag = persSel.PNRs
                Me.tbHKLS.Text = persSel.Names
                Me.cmdSave.Enabled = True
                Me.SavePersons()
            End If

        Catch ex As Exception
            ShowError(GetType(ucRGList), "Fehler beim Auswahl der Person(HKLS) " + vbCrLf + ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as cmdHochbau_Click, applied to tbElektro (type 3).
    ''' </summary>
    Private Sub cmdElektro_Click(sender As System.Object, e As EventArgs) Handles cmdElektro.Click
        Try
            Dim persSel = New PersonSelector(Me.tbElektro.Tag, 10, Me._dataSource, PersonSelector.FormContent.AssignedPersons, PersonSelector.FormInitialState.StandarViewChosen, PersonSelector.ExternalActions.CanSelectPersons, Nothing)
            Dim f As DialogResult = persSel.ShowSelector(Me)
            If f = DialogResult.OK Then
                Me.tbElektro.Tag = persSel.PNRs
                Me.tbElektro.Text = persSel.Names
                Me.cmdSave.Enabled = True
                Me.SavePersons()
            End If

        Catch ex As Exception
            ShowError(GetType(ucRGList), "Fehler beim Auswahl der Person(Elektro) " + vbCrLf + ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as cmdHochbau_Click, applied to tbSonstige (type 4).
    ''' </summary>
    Private Sub cmdSonstige_Click(sender As System.Object, e As EventArgs) Handles cmdSonstige.Click
        Try
            Dim persSel = New PersonSelector(Me.tbSonstige.Tag, 10, Me._dataSource, PersonSelector.FormContent.AssignedPersons, PersonSelector.FormInitialState.StandarViewChosen, PersonSelector.ExternalActions.CanSelectPersons, Nothing)
            Dim f As DialogResult = persSel.ShowSelector(Me)
            If f = DialogResult.OK Then
                Me.tbSonstige.Tag = persSel.PNRs
                Me.tbSonstige.Text = persSel.Names
                Me.cmdSave.Enabled = True
                Me.SavePersons()
            End If

        Catch ex As Exception
            ShowError(GetType(ucRGList), "Fehler beim Auswahl der Person(Sonstige) " + vbCrLf + ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as cmdHochbau_Click, applied to tbBetriebsrat (type 5).
    ''' </summary>
    Private Sub cmdBetriebsrat_Click(sender As System.Object, e As EventArgs) Handles cmdBetriebsrat.Click
        Try
            Dim persSel = New PersonSelector(Me.tbBetriebsrat.Tag, 10, Me._dataSource, PersonSelector.FormContent.AssignedPersons, PersonSelector.FormInitialState.StandarViewChosen, PersonSelector.ExternalActions.CanSelectPersons, Nothing)
            Dim f As DialogResult = persSel.ShowSelector(Me)
            If f = DialogResult.OK Then
                Me.tbBetriebsrat.Tag = persSel.PNRs
                Me.tbBetriebsrat.Text = persSel.Names
                Me.cmdSave.Enabled = True
                Me.SavePersons()
            End If

        Catch ex As Exception
            ShowError(GetType(ucRGList), "Fehler beim Auswahl der Person(HKLS) " + vbCrLf + ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Same pattern as cmdHochbau_Click, applied to txtDurchVon (type 7).
    ''' </summary>
    Private Sub cmdDurchVon_Click(sender As System.Object, e As EventArgs) Handles cmdDurchVon.Click
        Try
            Dim persSel = New PersonSelector(Me.txtDurchVon.Tag, 10, Me._dataSource, PersonSelector.FormContent.AssignedPersons, PersonSelector.FormInitialState.StandarViewChosen, PersonSelector.ExternalActions.CanSelectPersons, Nothing)
            Dim f As DialogResult = persSel.ShowSelector(Me)
            If f = DialogResult.OK Then
                Me.txtDurchVon.Tag = persSel.PNRs
                Me.txtDurchVon.Text = persSel.Names
                Me.cmdSave.Enabled = True
                Me.SavePersons()
            End If

        Catch ex As Exception
            ShowError(GetType(ucRGList), "Fehler beim Auswahl der Person(Durchgeführt von) " + vbCrLf + ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Type 6 has no selector button, so typed text is persisted when the box loses focus. Tag is
    ''' not changed here.
    ''' </summary>
    Private Sub tbSonstText_LostFocus(sender As System.Object, e As EventArgs) Handles tbSonstText.LostFocus
        Me.SavePersons()
    End Sub

    ''' <summary>
    ''' Type 8 is also typed freely and is saved on leaving the box, so it needs no press of
    ''' cmdSave.
    ''' </summary>
    Private Sub txtZurKenntnis_LostFocus(sender As System.Object, e As EventArgs) Handles txtZurKenntnis.LostFocus
        Me.SavePersons()
    End Sub


    ''' <summary>
    ''' Both filter checkboxes reload the RG list through LoadRGList.
    ''' </summary>
    Private Sub chkShowDeleted_CheckedChanged(sender As System.Object, e As EventArgs) Handles chkShowDeleted.CheckedChanged
        LoadRGList()
    End Sub

    Private Sub chkShowClosed_CheckedChanged(sender As System.Object, e As EventArgs) Handles chkShowClosed.CheckedChanged
        LoadRGList()
    End Sub

End Class
