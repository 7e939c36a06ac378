' A window that lists the main catalogue of checks for one element type and lets the user tick
' checks, add free-text entries and delete entries. On OK, the ticked rows are attached to an
' element history record. The constructor loads the table, adds the interactive columns, fills the
' two group combos and then subscribes to RowChanged. From then on, every edit of an existing row
' is written back through DBLayer.SaveHauptKatalog with the round's rating type. UpdateFilter
' combines the own-catalogue checkbox and the group filter combo into one row filter string.
Imports TORTERIO
Imports TORTERIO.XMLStructure
Imports System.Collections.Generic
Imports TORTERIO.ListViewFilter
Imports TORTERIO.Wpf.Controls
Imports System.Windows.Controls
Imports System.Windows

Public Class Katalog
    Inherits System.Windows.Window
    Private m_ds As TORTERIODataSource
    Private m_RG_EL_HIST_ID As Guid
    Private m_Art As Guid
    Private m_Pruefungen As DataTable
    Private m_dvPruefungen As DataView
    Private m_UserID As Integer?
    ''' <summary>
    ''' Rating type of the round, loaded in the constructor and passed to every SaveHauptKatalog
    ''' call. It stays 0 when the round row is not found.
    ''' </summary>
    Private m_RundgangBewertungsArt As Integer

    Public Sub New(ds As TORTERIODataSource, RG_EL_HIST_ID As Guid, Art As Guid, userID As Integer?, rgID As Guid)
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        m_ds = ds
        m_RG_EL_HIST_ID = RG_EL_HIST_ID
        m_Art = Art
        m_UserID = userID

        Dim dt = DBLayer.SelectHauptkatalogByArt(ds, Art, userID)

        ' Felder für Beurteilung/Bemerkung hinzufügen, die interaktiv gefüllt werden
        dt.Columns.Add("IsChecked", GetType(Boolean))
        dt.Columns.Add("RG_EL_HIST_ID", GetType(Guid))
        ' Expression column that mirrors ID and is read-only, so it is null whenever ID is DBNull.
        dt.Columns.Add("RG_PRUEF_KATALOG_ID", GetType(Guid), "ID")
        dt.Columns.Add("GEPRUEFT", GetType(Boolean))
        dt.Columns.Add("KEINEPRUEFUNG", GetType(Boolean))
        dt.Columns.Add("BEMERKUNG", GetType(String))
        dt.Columns.Add("JA", GetType(Boolean))
        dt.Columns.Add("NEIN", GetType(Boolean))
        dt.Columns.Add("IS_MANUAL", GetType(Boolean))

        ' This list feeds the filter combo, and its extra "Alle Obergruppen" entry means no group
        ' filter; obergruppenCombo below feeds the group picker for new entries and always offers
        ' "Sonstiges".
        Dim obergruppen As New List(Of String)
        obergruppen.Add("Alle Obergruppen")
        For Each r As DataRow In dt.Rows
            If Not obergruppen.Contains(r("Obergruppe")) Then
                obergruppen.Add(r("Obergruppe"))
            End If
            ' Each loaded row starts with NEIN True and IsChecked False; CBool in btnOK_Click
            ' relies on IsChecked never being DBNull.
            r("NEIN") = True
            r("IsChecked") = False
        Next
        Dim obergruppenCombo As New List(Of String)
        For Each r As DataRow In dt.Rows
            If Not obergruppenCombo.Contains(r("Obergruppe")) Then
                obergruppenCombo.Add(r("Obergruppe"))
            End If
        Next
        If Not obergruppenCombo.Contains("Sonstiges") Then
            obergruppenCombo.Add("Sonstiges")
        End If
        obergruppen.Sort()
        obergruppenCombo.Sort()

        cmbObergruppenFilter.ItemsSource = obergruppen
        cmbObergruppenFilter.SelectedIndex = 0
        cmbObergruppen.ItemsSource = obergruppenCombo
        cmbObergruppen.SelectedIndex = 0

        ' Marks the defaults above as unchanged before the RowChanged handler is attached, so
        ' setting them triggers no save.
        dt.AcceptChanges()

        m_dvPruefungen = dt.DefaultView
        dgPruefungen.ItemsSource = m_dvPruefungen
        dvfPruefungen.DataSource = m_dvPruefungen
        m_Pruefungen = dt
        AddHandler dt.RowChanged, AddressOf PruefungenRowChanged

        'Beurteilungsart zum Rundgang laden
        Dim rundgang = DBLayer.SelectRundgang(ds, rgID)
        ' A missing table or an empty result leaves m_RundgangBewertungsArt at 0.
        If rundgang?.Rows IsNot Nothing Then
            If rundgang.Rows.Count > 0 Then
                Dim rgtyp = rundgang.Rows(0).Item("RG_TYP_ID")
                Dim bwa = DBLayer.SelectBewertungsartByRundgangArt(m_ds, rgtyp)
                m_RundgangBewertungsArt = bwa
            End If
        End If

    End Sub

    Private Sub PruefungenRowChanged(s As DataTable, e As DataRowChangeEventArgs)
        ' Only Change actions are saved. Add and the Commit raised by AcceptChanges are ignored,
        ' so a new free-text row is saved only by the explicit call in btnAddFreeText_Click.
        If e.Action = DataRowAction.Change Then
            DBLayer.SaveHauptKatalog(m_ds, e.Row, m_RundgangBewertungsArt)
        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As Windows.RoutedEventArgs)
        ' Prüfungen die neu hinzugefügt wurden, den Abweichungen anfügen
        For Each r As DataRow In m_Pruefungen.Rows
            ' Deleted rows are skipped because reading their fields would throw. A failing save is
            ' shown, and the loop continues with the next row.
            If r.RowState <> DataRowState.Deleted AndAlso CBool(r("IsChecked")) Then
                Try
                    DBLayer.SaveElementPruefung(m_ds, r, m_RG_EL_HIST_ID)
                Catch ex As Exception
                    LogHandler.ShowError(GetType(Katalog), String.Format("Fehler beim Hinzufügen der Abweichung zu Element {0}.", m_RG_EL_HIST_ID), ex)
                End Try
            End If
        Next
        ' The dialog reports True even if some saves failed.
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As Windows.RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub CheckBox_Click(sender As Object, e As Windows.RoutedEventArgs)
        If TypeOf sender Is CheckBox Then
            With CType(sender, CheckBox)
                'explicit keep checkbox state and update the binding source
                .GetBindingExpression(Primitives.ToggleButton.IsCheckedProperty).UpdateSource()
            End With
        End If
    End Sub

    Private Sub btnAddFreeText_Click(sender As Object, e As Windows.RoutedEventArgs)
        ' Den Freitext zur Liste der Prüfungen hinzufügen, dabei jedoch keine reale Prüfungs-ID vergeben,
        ' da die Freitexte nur auf Element-Ebene Sinn machen, also an einer Abweichung
        Dim newRow As DataRow = m_Pruefungen.NewRow()
        newRow("NAME") = txtName.Text
        newRow("TEXT") = txtMassnahme.Text
        ' Without a user ID the row gets no UID, so it is hidden while the own-catalogue filter
        ' "UID is not null" is active.
        If m_UserID.HasValue Then
            newRow("UID") = m_UserID
            newRow("IS_EDITABLE") = True
            newRow("ART") = m_Art
            newRow("Userbezogen") = True
        End If
        newRow("Obergruppe") = cmbObergruppen.Text
        newRow("IsChecked") = True
        newRow("NEIN") = True
        newRow("IS_MANUAL") = DBNull.Value ' die IS_MANUAL-Eigenschaft darf hier nicht belegt werden
        newRow("ID") = DBNull.Value
        m_Pruefungen.Rows.Add(newRow)
        ' Makes the new row Unchanged, so later edits raise Change actions that
        ' PruefungenRowChanged saves.
        m_Pruefungen.AcceptChanges()
        ' Textfelder leeren
        txtName.Text = String.Empty
        txtMassnahme.Text = String.Empty
        'Katalog speichern, da hier das zu addeirende Element nicht existiert, Prüfung manuell
        DBLayer.SaveHauptKatalog(m_ds, newRow, m_RundgangBewertungsArt)
    End Sub

    Private Sub txt_TextChanged(sender As Object, e As Controls.TextChangedEventArgs)
        ' Button zum Hinzufügen nur aktivieren, wenn beide Textfelder gefüllt sind
        If txtName.Text <> String.Empty _
            AndAlso txtMassnahme.Text <> String.Empty _
            AndAlso cmbObergruppen.Text <> String.Empty Then
            btnAddFreeText.IsEnabled = True
        Else
            btnAddFreeText.IsEnabled = False
        End If
    End Sub

    Private Sub cmbObergruppenFilter_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        UpdateFilter()
    End Sub

    Private Sub cmbObergruppen_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        ' Button zum Hinzufügen nur aktivieren, wenn beide Textfelder gefüllt sind
        If txtName.Text <> String.Empty _
            AndAlso txtMassnahme.Text <> String.Empty _
            AndAlso cmbObergruppen.Text <> String.Empty Then
            btnAddFreeText.IsEnabled = True
        Else
            btnAddFreeText.IsEnabled = False
        End If
    End Sub

    Private Sub chkShowOwnKatalogoOnly_Click(sender As Object, e As EventArgs)
        UpdateFilter()
    End Sub

    ''' <summary>
    ''' Example: own-only ticked and group O'Brien selected gives "UID is not null and Obergruppe =
    ''' 'O''Brien'", with the quote doubled. Neither condition gives an empty filter.
    ''' </summary>
    Private Sub UpdateFilter()
        With chkShowOwnKatalogoOnly
            Dim filter As New List(Of String)
            If .IsChecked Then
                filter.Add("UID is not null")
            End If
            If cmbObergruppenFilter.SelectedValue <> "Alle Obergruppen" Then
                filter.Add("Obergruppe = '" & CStr(cmbObergruppenFilter.SelectedValue).Replace("'", "''") & "'")
            End If
            dvfPruefungen.ManualFilter = String.Join(" and ", filter)
        End With
    End Sub

    Private Sub Button_Click(sender As Object, e As Windows.RoutedEventArgs)
        Dim row As DataRowView = CType(dgPruefungen.SelectedItem, DataRowView)
        ' The database entry is removed first. Because every row was accepted, Delete then leaves
        ' the row in the table with state Deleted, which btnOK_Click skips.
        DBLayer.DeleteHauptKatalog(m_ds, row.Row)
        row.Delete()
    End Sub

End Class
