' Backs an inspection-round findings screen: the constructor loads the round's element data,
' ratings, notes, findings, people, check intervals and history into DataViews and rows for
' binding. Handlers are attached to most of those tables, so any edit calls OnSave, which writes
' every section back through DBLayer. m_RejectEvents is the shared guard: it is set while loading
' and while saving, so that loads and rows written back do not start another save. The load order
' matters because LoadIntervall and LoadHistorie read RundgangRow and ElementData, which
' LoadRGDaten fills.
Imports System.ComponentModel
Imports Microsoft.Practices.Prism.Commands
Imports TORTERIO.XMLStructure

Public Class RundgangHTBefundungViewModel
    Implements INotifyPropertyChanged

    Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#Region "Members"
    Private m_RgId As Guid
    ''' <summary>
    ''' When True, every row-change handler returns without saving. It is set in the constructor and
    ''' inside OnSave.
    ''' </summary>
    Private m_RejectEvents As Boolean

    ''' <summary>
    ''' Keyed by EL_DATEN_NAME. LoadHistorie reads the LIEGID and OBJID entries from it.
    ''' </summary>
    Public Property ElementData As New Dictionary(Of String, ElementDaten)

    Public Property RundgangRow As DataRowView

    Public Property Mangel As Dictionary(Of String, Boolean)

    Public Property BefundMangel As Object

    Public Property ImagesViewModel As ImagesViewModel

    Public Property Auswertung As DataView

    Public Property Hinweise As DataView

    Public Property BefundRow As DataRowView

    Public Property Personen As New Dictionary(Of Integer, String)

    Public Property Intervall As DataRowView

    Public Property NextPruef As String

    Public Property Historie As DataView

    Public Property HistorieUser As DataView

#End Region

#Region "Command delegates"
    ''' <summary>
    ''' Bound command for an explicit save; OnSave ignores the parameter.
    ''' </summary>
    Private m_CommandSave As New DelegateCommand(Of Object)(AddressOf OnSave)
    Public ReadOnly Property CommandSave As DelegateCommand(Of Object)
        Get
            Return m_CommandSave
        End Get
    End Property
#End Region

    Sub New(element As RundgangBase)
        ' Keeps handlers attached during loading from saving half-loaded data.
        m_RejectEvents = True

        m_RgId = element.RgId

        ' Must run first: LoadIntervall (through GetNextPruefYear) reads RundgangRow, and
        ' LoadHistorie reads ElementData.
        LoadRGDaten(DBLayer.DataSource)
        LoadRGMaxBewertung(DBLayer.DataSource)
        LoadAuswertung(DBLayer.DataSource)
        LoadHinweise(DBLayer.DataSource)
        LoadBefund(DBLayer.DataSource)
        LoadPersonen(DBLayer.DataSource)
        LoadIntervall(DBLayer.DataSource)
        LoadHistorie(DBLayer.DataSource)

        m_RejectEvents = False
    End Sub

    Private Sub LoadRGDaten(ds As TORTERIODataSource)
        Dim dt As DataTable
        dt = DBLayer.SelectElementDatenHistorieByElementId(ds, m_RgId)
        For Each row As DataRow In dt.Rows
            ' Dictionary.Add throws if two rows share the same EL_DATEN_NAME.
            ElementData.Add(row("EL_DATEN_NAME"), New ElementDaten(row("EL_DATEN_NAME"), row("EL_DATEN_ANZ_NAME"), row("EL_DATEN_WERT")))
        Next

        Dim dt2 As DataTable = DBLayer.SelectRundgang(ds, m_RgId)
        'Fire event if RundgangRow changed
        AddHandler dt2.RowChanged, AddressOf OnRundgangRowChanged
        RundgangRow = dt2.DefaultView(0)
    End Sub

    Private Sub LoadRGMaxBewertung(ds As TORTERIODataSource)
        Dim dt As DataTable
        dt = DBLayer.SelectRundgangMaxBewertung(ds, m_RgId)
        ' With no rows, Mangel stays Nothing rather than becoming an empty dictionary.
        If dt.Rows.Count > 0 Then
            Dim dr As DataRow
            dr = dt.Rows(0)
            Mangel = New Dictionary(Of String, Boolean)
            ' Holds only the first row's KZ, upper-cased, as the single key.
            Mangel.Add(dr("kz").ToString.ToUpper, True)
        End If
    End Sub

    Private Sub LoadAuswertung(ds As TORTERIODataSource)
        Dim dt As DataTable
        dt = DBLayer.SelectElementBewertungen(ds, m_RgId)

        ' With no ratings, Auswertung stays Nothing and no summary row is added.
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            Auswertung = dt.DefaultView

            Dim maxkz As String = ""
            Dim kosten As Double = 0
            For Each dr As DataRow In dt.Rows
                If Not IsDBNull(dr("KOSTEN")) Then
                    kosten += dr("KOSTEN")
                End If

                ' Compares as strings to find the highest rating letter. Example: rows with KZ "a"
                ' (cost 100), "B" (cost DBNull) and "c" (cost 50) give a summary row with KZ "C"
                ' and cost 150.
                If dr("KZ").ToString.ToUpper > maxkz Then
                    maxkz = dr("KZ").ToString.ToUpper
                End If

                'KZ Grossbuchstaben
                dr("KZ") = dr("KZ").ToString.ToUpper
            Next

            'Neue Zeile erstellen und Max-Bewertung eintragen
            Dim dr1 As DataRow = dt.NewRow
            dr1("KZ") = maxkz.ToUpper
            dr1("KOSTEN") = kosten
            dr1("EL_DATEN_WERT") = "Summe"

            ' The appended "Summe" row only lives in the DataView. No handler is attached to this
            ' table, so it is never saved.
            dt.Rows.Add(dr1)
        End If
    End Sub

    Private Sub LoadHinweise(ds As TORTERIODataSource)
        Dim dt As DataTable
        dt = DBLayer.SelectRundgangHinweise(ds, m_RgId)
        'Event vorbereiten
        AddHandler dt.RowChanged, AddressOf OnHinweiseRowChanged
        Hinweise = dt.DefaultView
    End Sub

    Private Sub LoadHistorie(ds As TORTERIODataSource)
        ' Throws KeyNotFoundException if LIEGID or OBJID was not loaded. Only the last three
        ' characters of OBJID are passed.
        Historie = DBLayer.SelectObjektHistorie(ds, ElementData("LIEGID").Value, Right(ElementData("OBJID").Value, 3)).DefaultView

        Dim dt As DataTable = DBLayer.SelectObjektHistorieUser(ds, m_RgId)
        AddHandler dt.RowChanged, AddressOf OnHistorieUserChanged
        ' Handling RowDeleted as well lets OnSave see rows removed in the grid.
        AddHandler dt.RowDeleted, AddressOf OnHistorieUserChanged
        HistorieUser = dt.DefaultView
    End Sub

    Private Sub LoadBefund(ds As TORTERIODataSource)
        Dim dt As DataTable
        dt = DBLayer.SelectRundgangBefund(ds, m_RgId)
        'Event vorbereiten
        AddHandler dt.RowChanged, AddressOf OnBefundRowChanged
        ' Expects exactly one findings row; an empty result makes Item(0) throw.
        BefundRow = dt.DefaultView.Item(0)
    End Sub

    Private Sub LoadPersonen(ds As TORTERIODataSource)
        Dim dt As DataTable
        dt = DBLayer.SelectRundgangPersonen(ds, m_RgId)
        For Each dr As DataRow In dt.Rows
            ' Keyed by person type, so two persons of the same type would make Add throw.
            Personen.Add(dr("RG_PERSONENTYP_ID"), dr("PERSON_IDENT"))
        Next
    End Sub

    Private Sub LoadIntervall(ds As TORTERIODataSource)
        Dim dt As New DataTable
        Dim column As DataColumn

        'Erstellen der Spalten
        column = dt.Columns.Add("PRUEF_INTERVALL2", GetType(Boolean))
        ' The caption holds the interval length in years that GetNextPruefYear adds to the start
        ' year.
        column.Caption = CStr(2)
        column = dt.Columns.Add("PRUEF_INTERVALL3", GetType(Boolean))
        column.Caption = CStr(3)
        column = dt.Columns.Add("PRUEF_INTERVALL5", GetType(Boolean))
        column.Caption = CStr(5)

        ' A single in-memory row of three check boxes, all cleared before the stored flags are
        ' read.
        dt.Rows.Add(False, False, False)
        Intervall = dt.DefaultView(0)

        For Each c As DataColumn In dt.Columns
            Intervall(c.ColumnName) = DBLayer.SelectElementDaten(Of Boolean)(ds, m_RgId, c.ColumnName)

            If CBool(Intervall(c.ColumnName)) = True Then
                ' If several flags are set, each pass rebuilds the same text, because
                ' GetNextPruefYear always uses the first checked column.
                _NextPruef = "Nächste Prüfung vorgeschlagen im Jahr " & GetNextPruefYear()
            End If
        Next

        ' AcceptChanges runs before the handler is attached, so loading the flags is not treated
        ' as a user edit.
        dt.AcceptChanges()
        AddHandler dt.RowChanged, AddressOf OnIntervallChanged
    End Sub

    Friend Sub InsertInitialAuswertung()
        Dim rgt As DataTable
        rgt = DBLayer.SelectRundgang(DBLayer.DataSource, m_RgId)
        Dim at As DataTable
        ' Looks up the round type's rating method, then its scale parts (bt), which are scanned in
        ' the loop below.
        at = DBLayer.SelectRundgangArten(DBLayer.DataSource, rgt.Rows(0)("RG_TYP_ID"))
        Dim bt As DataTable
        bt = DBLayer.SelectEvalScaleParts(DBLayer.DataSource, at.Rows(0)("RG_BEWERTUNGSART_ID"))

        Dim dt As DataTable
        dt = DBLayer.Analyse_RundgangsElementBewertungen(DBLayer.DataSource, m_RgId, Guid.Empty, "00000000-0000-0000-0000-000000000000")
        If dt.Rows.Count > 0 Then
            For Each dr As DataRow In dt.Rows
                ' Skips elements without a check count and elements that already have a rating, so
                ' repeated calls insert nothing twice.
                If Not IsDBNull(dr("pruef_anzahl")) Then
                    If Not DBLayer.BewertungExists(DBLayer.DataSource, dr("RG_EL_HIST_ID")) Then
                        Dim pr As Integer = dr("pruef_anzahl")
                        ' A DBNull count of checks done counts as 0.
                        Dim prg As Integer = If(IsDBNull(dr("preuf_anzahl_pruefungen")), 0, dr("preuf_anzahl_pruefungen"))
                        Dim kz As String = "C"
                        For Each btr As DataRow In bt.Rows
                            ' Reads the analysis column TEXT_<SORT> for each scale part. An "x"
                            ' picks that part's KZ; a number also replaces the required count.
                            ' Later parts overwrite earlier ones, so the last match wins, and with
                            ' no match kz stays "C".
                            Dim opt As String = dr("TEXT_" & btr("SORT").ToString).ToString.ToLower
                            If opt = "x" Then
                                kz = btr("KZ").ToString.ToUpper
                            ElseIf IsNumeric(opt) Then
                                pr = CInt(opt)
                                kz = btr("KZ").ToString.ToUpper
                            End If
                        Next
                        'Check on relevanz
                        If pr > prg Then
                            dr("KZ") = kz
                        Else
                            dr("KZ") = "A"
                        End If
                        'Need to get proper BewertungSkala_ID
                        Dim dr1() As DataRow = bt.Select("KZ='" & dr("KZ") & "'")
                        Dim el_tmpl_gid As Guid = DBLayer.SelectELTEMPLGIDByELTEMPLID(DBLayer.DataSource, dr("EL_TEMPL_UID"), m_RgId)
                        DBLayer.InsertElementBewertung(DBLayer.DataSource, dr("RG_EL_HIST_ID"), dr1(0)("RG_BEWERTUNGSART_SKALA_ID"), String.Empty, -1, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, el_tmpl_gid)
                    End If
                End If
            Next
        End If
    End Sub

#Region "Event logic"
    Private Sub OnHinweiseRowChanged(sender As Object, e As DataRowChangeEventArgs)
        If Not m_RejectEvents Then
            OnSave(Nothing)
        End If
    End Sub

    Private Sub OnRundgangRowChanged(sender As Object, e As DataRowChangeEventArgs)
        If Not m_RejectEvents Then
            OnSave(Nothing)
        End If
    End Sub

    Private Sub OnBefundRowChanged(sender As Object, e As DataRowChangeEventArgs)
        If Not m_RejectEvents Then
            OnSave(Nothing)
        End If
    End Sub

    Private Sub OnIntervallChanged(sender As Object, e As DataRowChangeEventArgs)
        If Not m_RejectEvents Then
            Dim c As Integer = 0
            ' Counts the checked intervals. A save only happens when exactly one is checked.
            For Each col As DataColumn In Intervall.Row.Table.Columns
                If CBool(Intervall(col.ColumnName)) = True Then
                    c += 1
                    Dim t = CInt(col.Caption)
                End If
            Next
            If c = 1 Then
                OnSave(Nothing)
            Else
                ' With none or several checked, the suggestion is cleared and nothing is saved
                ' until the choice is unique.
                _NextPruef = ""
            End If
            ' Raised here because OnSave and LoadIntervall assign the backing field directly,
            ' which does not notify the view.
            OnPropertyChanged("NextPruef")
        End If
    End Sub

    Private Sub OnHistorieUserChanged(sender As Object, e As DataRowChangeEventArgs)
        If Not m_RejectEvents Then
            OnSave(Nothing)
        End If
    End Sub

    Private Function GetNextPruefYear() As String
        Dim res As String

        ' Returns at the first checked column in column order. Example: start year Y with the
        ' 3-year box checked gives Y+3 as a string. If BEGINN_DT is not a Date, the current year
        ' is used instead.
        For Each col As DataColumn In Intervall.Row.Table.Columns
            If CBool(Intervall(col.ColumnName)) = True Then
                If TypeOf RundgangRow("BEGINN_DT") Is Date Then
                    res = CDate(RundgangRow("BEGINN_DT")).Year + CDbl(col.Caption)
                Else
                    res = Now.Year + CDbl(col.Caption)
                End If

                Return res
            End If
        Next

        ' With no box checked, the result is the base year itself.
        If TypeOf RundgangRow("BEGINN_DT") Is Date Then
            res = CDate(RundgangRow("BEGINN_DT")).Year
        Else
            res = Now.Year
        End If

        Return res
    End Function
#End Region

    Private Sub OnSave(param As Object)
        Try
            ' Writing ids back and deleting rows below fires the RowChanged handlers. This flag
            ' stops them from calling OnSave again.
            m_RejectEvents = True

            'Save Hinweise
            For Each Item As DataRowView In Hinweise
                ' A note with text or a responsible name is inserted if it has no id yet (the new
                ' id is stored in the row), and updated otherwise. A note with both fields empty
                ' is deleted from the database and the view only if it had been saved before.
                If Item("HINWEIS").ToString <> String.Empty OrElse Item("VERANTW_NAME").ToString <> String.Empty Then
                    If IsDBNull(Item("RG_HINWEIS_ID")) Then
                        Dim id As Guid = DBLayer.InsertRundgangHinweis(DBLayer.DataSource, m_RgId, Item("HINWEIS").ToString, Item("VERANTW_NAME").ToString)
                        Item("RG_HINWEIS_ID") = id
                    Else
                        DBLayer.UpdateRundgangHinweis(DBLayer.DataSource, Item("RG_HINWEIS_ID"), Item("HINWEIS").ToString, Item("VERANTW_NAME").ToString)
                    End If
                Else
                    'Löschen
                    If Not IsDBNull(Item("RG_HINWEIS_ID")) Then
                        DBLayer.DeleteRundgangHinweis(DBLayer.DataSource, Item("RG_HINWEIS_ID"))
                        Item.Delete()
                    End If
                End If
            Next

            'RG Beginndatum etc speichern
            DBLayer.UpdateRundgangDatum(DBLayer.DataSource, m_RgId, RundgangRow("BEGINN_DT"), RundgangRow("ENDE_DT"), RundgangRow("BEAUF_DT"), 0)

            'Speichern Befund
            DBLayer.UpdateRundgangBefund(DBLayer.DataSource, BefundRow.Row)

            'Save Prüfintervall
            For Each col As DataColumn In Intervall.Row.Table.Columns
                ' Checked intervals are inserted only if they do not exist yet. Unchecked ones are
                ' deleted, so the database follows the check boxes.
                If CBool(Intervall(col.ColumnName)) = True Then
                    'As long as there is no support for multiple Prüfintervall, kill the others
                    If DBLayer.SelectElementDaten(Of String)(DBLayer.DataSource, m_RgId, col.ColumnName) Is Nothing Then
                        DBLayer.InsertElementHistData(DBLayer.DataSource, m_RgId, col.ColumnName, col.ColumnName, Intervall(col.ColumnName), m_RgId)
                    End If
                Else
                    DBLayer.DeleteElementDaten(DBLayer.DataSource, m_RgId, col.ColumnName)
                End If
            Next

            'Save next Prüfung
            If Not DBLayer.SelectElementDaten(Of String)(DBLayer.DataSource, m_RgId, "NEXT_PRUEF") Is Nothing Then
                DBLayer.UpdateElementDaten(DBLayer.DataSource, m_RgId, "NEXT_PRUEF", GetNextPruefYear)
            Else
                DBLayer.InsertElementHistData(DBLayer.DataSource, m_RgId, "NEXT_PRUEF", "Nächste Prüfung", GetNextPruefYear, m_RgId)
            End If
            _NextPruef = "Nächste Prüfung vorgeschlagen im Jahr " & GetNextPruefYear()

            'Save Historie user
            For Each dr As DataRow In HistorieUser.Table.Rows
                Select Case dr.RowState
                    Case DataRowState.Added
                        dr("RG_OBJEKT_HISTORIE_ID") = DBLayer.InsertObjektHistorieUser(DBLayer.DataSource, m_RgId, dr("IM").ToString, dr("BIS").ToString, dr("EREIGNIS").ToString)
                    Case DataRowState.Deleted
                        ' A deleted row's current values cannot be read, so the id comes from the
                        ' Original version.
                        DBLayer.DeleteObjektHistorieUser(DBLayer.DataSource, dr("RG_OBJEKT_HISTORIE_ID", DataRowVersion.Original))
                    Case DataRowState.Modified
                        DBLayer.UpdateObjektHistorieUser(DBLayer.DataSource, dr("RG_OBJEKT_HISTORIE_ID"), dr("IM").ToString, dr("BIS").ToString, dr("EREIGNIS").ToString)
                End Select
            Next
            'Accept Changes
            HistorieUser.Table.AcceptChanges()


        Catch e As Exception
            ' Errors are reported to the user and not rethrown. Changes already written before the
            ' failure stay in the database.
            TORTERIO.LogHandler.ShowError(GetType(RundgangHTBefundungViewModel), "Die Daten konnten nicht gespeichert werden: " & e.Message, e)
        End Try
        ' Placed after the Try so event handling resumes even when the save failed.
        m_RejectEvents = False
    End Sub

    Private Sub OnPropertyChanged(ByVal Name As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(Name))
    End Sub
End Class
