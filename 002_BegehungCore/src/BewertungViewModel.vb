' Backs a view for rating the checks of one element. It loads the element's check rows and, for a
' selected check answered NEIN, that check's measure rows plus a dropdown of measure texts. Edits
' to either table are written to the database automatically: RowChanged handlers call OnSave
' unless m_RejectEvents is set, and loads and the save itself set that flag while they change
' rows. Commands open dialogs for the catalog, element assignment, images and person selection,
' add or delete measures and checks, and then reload the affected views. ElementHistID is the
' entry point, because its setter fills Pruefungen, which LoadNames and OnSave read.
Imports Microsoft.Practices.Prism.Commands
Imports System.ComponentModel
Imports System.Windows
Imports TORTERIO.XMLStructure
Imports System.Data
Imports TORTERIO.BLL
Imports System.Windows.Forms
Imports TORTERIO.BLL.FMBegehung
Partial Public Class BewertungViewModel
    Inherits BaseViewModel
    Implements INotifyPropertyChanged
#Region "fields"

    ''' <summary>
    ''' Key used to read assignments and element names, and to find the row whose CRUID and
    ''' RG_TYP_ID drive the measure dropdown and the responsible-person config.
    ''' </summary>
    Private m_RgId As Guid
    Private m_AbschnittID As Guid
    Private m_ElementHistID As Guid
    ''' <summary>
    ''' While True, the RowChanged and RowDeleting handlers do nothing, so loading and saving can
    ''' write into the tables without starting another OnSave.
    ''' </summary>
    Private m_RejectEvents As Boolean
    Dim m_UserID As Integer?

#End Region

#Region "Properties"

    ''' <summary>
    ''' Setting it reloads the checks and their name columns for that element, then refreshes the
    ''' add command before notifying.
    ''' </summary>
    Property ElementHistID As Guid
        Get
            Return m_ElementHistID
        End Get
        Set(value As Guid)
            m_ElementHistID = value
            LoadData()
            RaiseCanExecuteChanged()
            OnPropertyChanged("ElementHistID")
        End Set
    End Property
    Private WithEvents m_Pruefungen As DataView
    Property Pruefungen As DataView
        Get
            Return m_Pruefungen
        End Get
        Set(value As DataView)
            m_Pruefungen = value
            OnPropertyChanged("Pruefungen")
        End Set
    End Property
    Private m_SelectedPruefung As DataRowView
    ''' <summary>
    ''' Setting a selection reloads its measures; a null or non-NEIN selection clears Massnahmen and
    ''' the dropdown, which disables the add command.
    ''' </summary>
    Property SelectedPruefung As DataRowView
        Get
            Return m_SelectedPruefung
        End Get
        Set(value As DataRowView)
            m_SelectedPruefung = value
            LoadMassnahmen()
            OnPropertyChanged("SelectedPruefung")
            CommandDeleteElement.RaiseCanExecuteChanged()
        End Set
    End Property
    Private m_SelectedMassnahme As DataRowView
    Property SelectedMassnahme As DataRowView
        Get
            Return m_SelectedMassnahme
        End Get
        Set(value As DataRowView)
            m_SelectedMassnahme = value
            OnPropertyChanged("SelectedMassnahme")
            CommandDeleteMassnahme.RaiseCanExecuteChanged()
        End Set
    End Property
    Private m_SelectedMassnahmen As IEnumerable(Of DataRowView)

    ''' <summary>
    ''' Multi-selection from the measure grid; the assign-person command is enabled only while it
    ''' holds at least one row.
    ''' </summary>
    Property SelectedMassnahmen As IEnumerable(Of DataRowView)
        Get
            Return m_SelectedMassnahmen
        End Get
        Set(value As IEnumerable(Of DataRowView))
            m_SelectedMassnahmen = value
            OnPropertyChanged("SelectedMassnahmen")
            CommandAssignVerantw.RaiseCanExecuteChanged()
        End Set
    End Property
    Private WithEvents m_Massnahmen As DataView
    Property Massnahmen As DataView
        Get
            Return m_Massnahmen
        End Get
        Set(value As DataView)
            m_Massnahmen = value
            OnPropertyChanged("Massnahmen")
        End Set
    End Property
    'for DataPopulate
    Private m_PruefungsMassnahmen As DataView
    ''' <summary>
    ''' Rows for the measure-text dropdown, with a "Keine" entry at index 0 whenever any texts
    ''' exist.
    ''' </summary>
    Public Property PruefungsMassnahmen As DataView
        Get
            Return m_PruefungsMassnahmen
        End Get
        Set(value As DataView)
            m_PruefungsMassnahmen = value
            OnPropertyChanged("PruefungsMassnahmen")
        End Set
    End Property
    Private _SelectedPRMassnahme As DataRowView
    ''' <summary>
    ''' Raises no change notification; LoadMassnahmen sets it directly to the first real dropdown
    ''' entry.
    ''' </summary>
    Property SelectedPRMassnahme As DataRowView
        Get
            Return _SelectedPRMassnahme
        End Get
        Set(value As DataRowView)
            _SelectedPRMassnahme = value
        End Set
    End Property
    Private _ShowElementAssign As Boolean
    ''' <summary>
    ''' The setter sends no notification; LoadData raises it by hand after setting it.
    ''' </summary>
    Property ShowElementAssign As Boolean
        Get
            Return _ShowElementAssign
        End Get
        Set(value As Boolean)
            _ShowElementAssign = value
        End Set
    End Property

    Private m_Stati As DataView
    Property Stati As DataView
        Get
            Return m_Stati
        End Get
        Set(value As DataView)
            m_Stati = value
            OnPropertyChanged("Stati")
        End Set
    End Property
    ''' <summary>
    ''' Type key passed on to SelectElementPruefungen and to the catalog window.
    ''' </summary>
    Private m_Art As Guid
    Private _FileName As String
    Public Property FileName As String
        Get
            Return _FileName
        End Get
        Set(value As String)
            _FileName = value
        End Set
    End Property
#End Region

#Region "Construktor"
    ''' <summary>
    ''' Lookup data is loaded with events suppressed; element data loads only later, when
    ''' ElementHistID is set.
    ''' </summary>
    Sub New(ByVal rgId As Guid, AbschnittID As Guid, FileName As String, Art As Guid, userID As Integer?)
        m_RgId = rgId
        m_RejectEvents = True
        m_AbschnittID = AbschnittID
        Me.FileName = FileName
        m_Art = Art
        LoadComboData()
        m_RejectEvents = False
        m_UserID = userID

    End Sub
    Private Sub LoadComboData()
        'ComboBoxes
        Stati = DBLayer.SelectLookupValues(DBLayer.DataSource, "Begehung", "Stati", "*").DefaultView
    End Sub
    ''' <summary>
    ''' Reads the checks of the current element; for a row with NEIN set and HasMassnahmen false,
    ''' the flag is recomputed from the database so the grid shows whether measures exist.
    ''' </summary>
    Public Sub LoadData()
        m_RejectEvents = True
        Dim dt As DataTable = DBLayer.SelectElementPruefungen(DBLayer.DataSource, ElementHistID, m_Art)
        For Each dr As DataRow In dt.Rows
            If dr("NEIN") AndAlso Not dr("HasMassnahmen") Then
                dr("HasMassnahmen") = DBLayer.HasPruefungMassnahmen(DBLayer.DataSource, dr("rg_pruef_id"))
            End If
        Next
        ' Accepting here makes the recomputed flags count as unchanged, so OnSave, which saves
        ' only Added or Modified rows, does not write them back; the handler is attached
        ' afterwards for the same reason.
        dt.AcceptChanges()
        AddHandler dt.RowChanged, AddressOf OnPruefungenRowChanged
        Pruefungen = dt.DefaultView
        LoadNames()
        m_RejectEvents = False
        ShowElementAssign = True
        OnPropertyChanged("ShowElementAssign")
    End Sub

    ''' <summary>
    ''' Adds two display columns to the check table: ASSIGNED_ELEMENTS_TEXT lists the names of the
    ''' elements assigned to a check, and ORIGIN_ELEMENT_TEXT names the check's own element. Names
    ''' come from element history rows whose EL_DATEN_NAME is NAME, keyed by RG_EL_HIST_ID, and the
    ''' first one per key wins.
    ''' </summary>
    Public Sub LoadNames()
        Dim dt As DataTable = Pruefungen.Table
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            If Not dt.Columns.Contains("ASSIGNED_ELEMENTS_TEXT") Then dt.Columns.Add("ASSIGNED_ELEMENTS_TEXT")
            If Not dt.Columns.Contains("ORIGIN_ELEMENT_TEXT") Then dt.Columns.Add("ORIGIN_ELEMENT_TEXT")
            Dim elNames As New Dictionary(Of Guid, String)
            'assigns nicht ID1 von Pruefung, elNames ID2 von Element
            Dim assigns As DataTable = DBLayer.SelectAssigns(DBLayer.DataSource, DBLayer.AssignXIDs.PruefungToElement, m_RgId, String.Empty, String.Empty)
            For Each ElementRow As DataRow In DBLayer.SelectElementDatenHistorie(DBLayer.DataSource, m_RgId).Select("EL_DATEN_NAME='NAME'")
                If Not elNames.ContainsKey(ElementRow("RG_EL_HIST_ID")) Then elNames.Add(ElementRow("RG_EL_HIST_ID"), ElementRow("EL_DATEN_WERT"))
            Next
            For Each drPr As DataRow In dt.Rows
                Dim elemNames As String = ""
                ' Assign rows match on ID1 = check id; ID2 holds the assigned element's history
                ' id.
                Dim assignRows As DataRow() = assigns.Select("ID1='" & drPr("RG_PRUEF_ID").ToString & "'")
                If Not assignRows Is Nothing AndAlso assignRows.Length > 0 Then
                    For i As Integer = 0 To assignRows.Length - 1
                        Dim assignRow As DataRow = assignRows(i)
                        Dim elemHistId As New Guid(assignRow("ID2").ToString)
                        If elNames.ContainsKey(elemHistId) Then
                            elemNames &= elNames(elemHistId) & ";"
                        End If
                        ' Caps the list at four names: after the fourth (i = 3), if more rows
                        ' follow, the rest are summarized and the loop stops. With 6 assignments
                        ' the text becomes "A;B;C;D;+2 weitere"; with exactly 4, all four names
                        ' are shown. Ids without a name are skipped but still counted.
                        If i > 2 AndAlso i < assignRows.Length - 1 Then
                            elemNames &= "+" & (assignRows.Length - i - 1).ToString & " weitere"
                            Exit For
                        End If
                    Next
                    drPr("ASSIGNED_ELEMENTS_TEXT") = elemNames.TrimEnd(";")
                End If

                'Original element
                Dim elName As String = Nothing
                ' Left Nothing when the origin element has no NAME entry, or the check is not recorded yet (no element id).
                If Not IsDBNull(drPr("RG_EL_HIST_ID")) Then elNames.TryGetValue(drPr("RG_EL_HIST_ID"), elName)
                drPr("ORIGIN_ELEMENT_TEXT") = elName
            Next
            ' Accepting keeps the added display columns from being treated as pending changes by
            ' OnSave.
            dt.AcceptChanges()
        End If
    End Sub

    ''' <summary>
    ''' Loads measures only when the selected check has NEIN = 1; otherwise both measure views are
    ''' cleared.
    ''' </summary>
    Public Sub LoadMassnahmen()
        If Not SelectedPruefung Is Nothing AndAlso SelectedPruefung("NEIN") = 1 Then
            m_RejectEvents = True
            Dim dt As DataTable = DBLayer.SelectMassnahmenForPruefung(DBLayer.DataSource, SelectedPruefung("rg_pruef_id"))
            ' The stored date stays under ddatx14, and a DateTime column named ddat takes its
            ' place, filled through FromX14Date when the stored text is not blank, so the grid can
            ' bind a real date.
            dt.Columns("ddat").ColumnName = "ddatx14"
            dt.Columns.Add("ddat", GetType(DateTime))
            For Each dr As DataRow In dt.Rows
                If dr("ddatx14").ToString.Trim() <> String.Empty Then
                    dr("ddat") = TORTERIO.BLL.FMCommon.FromX14Date(dr("ddatx14"))
                End If
            Next
            ' From here on, edits to measure rows save automatically and deletions mark the row
            ' IsDeleted.
            AddHandler dt.RowChanged, AddressOf OnMassnahmeRowChanged
            AddHandler dt.RowDeleting, AddressOf OnMassnahmeRowDeleting
            Massnahmen = dt.DefaultView
            m_RejectEvents = False


            'PruefungsMassnahmen fuer DropDown grid
            Dim rgTable As DataTable = DBLayer.SelectRundgang(DBLayer.DataSource, m_RgId)
            ' Needs at least one row for the current round; its CRUID is passed with the check row
            ' to select the dropdown texts.
            Dim pruefMassnTable As DataTable = DBLayer.SelectPruefungsMassnahmen(DBLayer.DataSource, SelectedPruefung.Row, CInt(rgTable.Rows(0)("CRUID")))

            ' The "Keine" row is only added when real texts exist, so index 1 is then the first
            ' real text. For example, with 3 texts the view has 4 rows and the default is the
            ' first of the 3.
            If pruefMassnTable.Rows.Count > 0 Then
                Dim newRowa As DataRow = pruefMassnTable.NewRow
                newRowa("TEXT") = "Keine"
                newRowa("IS_EDITABLE") = True
                pruefMassnTable.Rows.InsertAt(newRowa, 0)
                pruefMassnTable.AcceptChanges()
                PruefungsMassnahmen = pruefMassnTable.DefaultView
                SelectedPRMassnahme = PruefungsMassnahmen(1)
            Else
                PruefungsMassnahmen = Nothing
                SelectedPRMassnahme = Nothing
            End If

        Else
            Massnahmen = Nothing
            PruefungsMassnahmen = Nothing
        End If
        RaiseCanExecuteChanged()
    End Sub
    ''' <summary>
    ''' Saves pending measure rows, then pending check rows, with events suppressed so the writes
    ''' here do not recurse through the row handlers.
    ''' </summary>
    Private Sub OnSave(param As Object)
        m_RejectEvents = True
        Dim addedRowsMassnahmen As DataView
        Dim elemPruefView As DataView
        Dim noElement As Boolean = True
        Try
            If Not Massnahmen Is Nothing Then
                ' Only new or edited measure rows are saved; deleted rows are excluded, and
                ' OnDeleteMassnahme removes those from the database directly.
                addedRowsMassnahmen = New DataView(Massnahmen.Table, "", "", DataViewRowState.Added Or DataViewRowState.ModifiedCurrent)
                If addedRowsMassnahmen.Count > 0 Then
                    noElement = False
                    For Each drv As DataRowView In addedRowsMassnahmen
                        If IsDBNull(drv("RG_EL_HIST_ID")) Then
                            drv("RG_EL_HIST_ID") = ElementHistID
                        End If
                        If IsDBNull(drv("RG_PRUEF_KATALOG_ID")) Then
                            drv("RG_PRUEF_KATALOG_ID") = SelectedPruefung("RG_PRUEF_KATALOG_ID")
                        End If
                        ' Setting the flag modifies the selected check row, so the check save
                        ' below also picks it up.
                        If Not SelectedPruefung("HasMassnahmen") Then
                            SelectedPruefung("HasMassnahmen") = True
                        End If
                        If IsDBNull(drv("Status")) Then
                            ' Defaults to the first status when none was chosen; an empty status
                            ' list leaves the status unset.
                            Try 'if nothing selected assign the first value
                                drv("Status") = Stati(0)("ID")
                                drv("Status_Text") = Stati(0)("VALUE_STR")
                            Catch ex As Exception
                                'nichts
                            End Try
                        End If
                        Dim newId As Guid = DBLayer.SaveMassnahme(DBLayer.DataSource, drv.Row)
                        ' New rows receive the id returned by SaveMassnahme, so later saves of the
                        ' same row update it.
                        If IsDBNull(drv("ID")) Then drv("ID") = newId
                    Next
                    Massnahmen.Table.AcceptChanges()
                End If
            End If
            ' Checks are saved against the current element, and each row is stamped with that
            ' element id afterwards.
            elemPruefView = New DataView(Pruefungen.Table, "", "", DataViewRowState.Added Or DataViewRowState.ModifiedCurrent)
            If elemPruefView.Count > 0 Then
                For Each drv As DataRowView In elemPruefView
                    DBLayer.SaveElementPruefung(DBLayer.DataSource, drv.Row, ElementHistID)
                    drv("RG_EL_HIST_ID") = ElementHistID
                Next
                Pruefungen.Table.AcceptChanges()
            End If
            RaiseElementSaved()
        Finally
            m_RejectEvents = False
        End Try
        ' Runs when no measure rows were saved, including when no measures are loaded, so the
        ' measures follow the selected check's current NEIN value.
        If noElement Then LoadMassnahmen()
    End Sub
#End Region

#Region "Commands"

    Private m_CommandAddMassnahme As DelegateCommand(Of Object) = New DelegateCommand(Of Object)(AddressOf OnAddMassnahme, AddressOf OnCanAddMassnahme)
    Public ReadOnly Property CommandAddMassnahme() As DelegateCommand(Of Object)
        Get
            Return m_CommandAddMassnahme
        End Get
    End Property
    ''' <summary>
    ''' Adds one measure row for the selected check's own element and one for each other element
    ''' assigned to that check. Each row is prefilled from the selected dropdown text, the
    ''' responsible persons read from element data under the configured key, and the element name.
    ''' Nothing is added while no dropdown entry is selected.
    ''' </summary>
    Private Sub OnAddMassnahme(ByVal param As Object)
        Dim persistent_Person = "[BGH].[RG_FMS_Person]"

        ' The SqlCE source takes the person table name without the separate schema brackets.
        If TypeOf (DBLayer.DataSource) Is TORTERIOSqlCEServerDS Then
            persistent_Person = "[BGH.RG_FMS_Person]"
        End If
        Dim assigns As DataTable = DBLayer.SelectAssigns(DBLayer.DataSource, DBLayer.AssignXIDs.PruefungToElement, m_RgId, SelectedPruefung("RG_PRUEF_ID").ToString, String.Empty)
        Dim t As TORTERIO.BLL.FMBegehung.RundgangArt = DBLayer.SelectRundgang(DBLayer.DataSource, m_RgId).Rows(0)("RG_TYP_ID")
        ' Config value per round type that names the element data field holding the responsible
        ' persons' numbers; an empty value means no prefill.
        Dim sMassnVerantwXinit As String = DBLayer.SelectConfig(DBLayer.DataSource, DBLayer.ConfigKeys.MassnahmeVerantwortlicher, t)
        If Not SelectedPRMassnahme Is Nothing Then
            Dim newRow As DataRowView = Massnahmen.AddNew
            ' "Keine" or an empty text leaves mn1 unset, so the user types the text.
            If SelectedPRMassnahme("TEXT").ToString <> "Keine" AndAlso SelectedPRMassnahme("TEXT").ToString <> String.Empty Then

                newRow("mn1") = SelectedPRMassnahme("TEXT").ToString
                newRow("IS_EDITABLE") = SelectedPRMassnahme("IS_EDITABLE")
            End If

            newRow("RG_EL_HIST_ID") = SelectedPruefung("RG_EL_HIST_ID")

            If sMassnVerantwXinit <> String.Empty Then
                Dim sPNR As String = DBLayer.SelectElementDaten(Of String)(DBLayer.DataSource, SelectedPruefung("RG_EL_HIST_ID"), sMassnVerantwXinit)
                If sPNR <> String.Empty Then
                    newRow("Pers_durch_pnr") = sPNR
                    newRow("Pers_durch_Name") = FMPerson.PNRs2Names(DBLayer.DataSource, sPNR, ";", persistent_Person)
                End If
            End If

            newRow("Elementname") = DBLayer.SelectElementDaten(Of String)(DBLayer.DataSource, SelectedPruefung("RG_EL_HIST_ID"), "NAME")
            ' Committing the row raises RowChanged, which saves it immediately unless events are
            ' suppressed.
            newRow.EndEdit()
        End If
        If Not assigns Is Nothing Then
            Dim pruefAssigns As DataRow() = assigns.Select("ID1='" & SelectedPruefung("RG_PRUEF_ID").ToString & "'")
            For Each dr As DataRow In pruefAssigns
                ' Skips the assignment that points back at the check's own element, which was
                ' handled above.
                If Not SelectedPRMassnahme Is Nothing AndAlso Guid.Parse(dr("id2")) <> CType(SelectedPruefung("RG_EL_HIST_ID"), Guid) Then
                    Dim ElemID As Guid = New Guid(dr("ID2").ToString)
                    Dim newRow As DataRowView = Massnahmen.AddNew
                    If Not SelectedPRMassnahme Is Nothing Then
                        If SelectedPRMassnahme("TEXT").ToString <> "Keine" AndAlso SelectedPRMassnahme("TEXT").ToString <> String.Empty Then

                            newRow("mn1") = SelectedPRMassnahme("TEXT").ToString
                            newRow("IS_EDITABLE") = SelectedPRMassnahme("IS_EDITABLE")
                        End If


                        newRow("RG_EL_HIST_ID") = ElemID
                        If sMassnVerantwXinit <> String.Empty Then
                            Dim sPNR As String = DBLayer.SelectElementDaten(Of String)(DBLayer.DataSource, ElemID, sMassnVerantwXinit)
                            If sPNR <> String.Empty Then
                                newRow("Pers_durch_pnr") = sPNR
                                newRow("Pers_durch_Name") = FMPerson.PNRs2Names(DBLayer.DataSource, sPNR, ";", persistent_Person)
                            End If
                        End If
                        newRow("Elementname") = DBLayer.SelectElementDaten(Of String)(DBLayer.DataSource, ElemID, "NAME")
                    End If
                    newRow.EndEdit()
                End If
            Next
        End If
        RaiseCanExecuteChanged()
    End Sub

    ''' <summary>
    ''' Enabled only while measures are loaded, that is, while a check answered NEIN is selected.
    ''' </summary>
    Private Function OnCanAddMassnahme(ByVal param As Object) As Boolean
        If Not Massnahmen Is Nothing Then
            Return True
        Else
            Return False
        End If
    End Function

    Private m_CommandKatalog As DelegateCommand(Of Object) = New DelegateCommand(Of Object)(AddressOf OnKatalog, AddressOf OnCanKatalog)
    Public ReadOnly Property CommandKatalog() As DelegateCommand(Of Object)
        Get
            Return m_CommandKatalog
        End Get
    End Property
    ''' <summary>
    ''' Opens the catalog maximized and scaled with the main window's transform; on a positive
    ''' result the checks are reloaded.
    ''' </summary>
    Private Sub OnKatalog(ByVal param As Object)
        'Katalog Form anzeigen
        Dim wnd As New Katalog(DBLayer.DataSource, ElementHistID, m_Art, m_UserID, m_RgId)
        If TypeOf wnd.Content Is FrameworkElement Then
            'resize windows with resolution
            CType(wnd.Content, FrameworkElement).LayoutTransform = ModernMain.ScaleTransform
        End If
        wnd.WindowState = WindowState.Maximized
        If wnd.ShowDialog Then
            LoadData()
            RaiseCanExecuteChanged()
        End If
    End Sub
    Private Function OnCanKatalog(ByVal param As Object) As Boolean
        Return True
    End Function


    Private m_CommandSelectElements As DelegateCommand(Of Object) = New DelegateCommand(Of Object)(AddressOf OnSelectElements, AddressOf OnCanSelectElements)
    Public ReadOnly Property CommandSelectElements() As DelegateCommand(Of Object)
        Get
            Return m_CommandSelectElements
        End Get
    End Property
    ''' <summary>
    ''' Shows the round's element tree with checkboxes, pre-checking the elements currently assigned
    ''' to the selected check, then brings the assignments in line with the checked set.
    ''' </summary>
    Private Sub OnSelectElements(ByVal param As Object)
        Dim wnd As New ElementTreeWindow
        wnd.ucElementTree.FilterRGId = m_RgId
        wnd.ucElementTree.ShowCheckbox = True
        Dim pruefId As String = m_SelectedPruefung("RG_PRUEF_ID").ToString
        Dim items As IEnumerable = Nothing

        Dim Assigns As DataTable = DBLayer.SelectAssigns(DBLayer.DataSource, DBLayer.AssignXIDs.PruefungToElement, m_RgId, pruefId, String.Empty)
        ' Runs once the tree has loaded: flattens it with IterH and checks each element whose
        ' ElemHistId matches an assignment's ID2, comparing lower-case strings.
        AddHandler wnd.ucElementTree.LoadTreeCompleted, Sub(sender As Object, e As EventArgs)

                                                            Dim ElementTree As IEnumerable = wnd.ucElementTree.trvRundgaenge.ItemsSource
                                                            items = TORTERIO.BLL.FMCommon.IterH(Of RundgangBase)(ElementTree, Function(e2) e2.Items)
                                                            For Each element As Object In Assigns.Rows
                                                                Dim elemeToCheck As RundgangElement = items.Cast(Of Object).Where(Function(item) CBool(If(TypeOf item Is RundgangElement, CType(item, RundgangElement).ElemHistId.ToString.ToLower = element("ID2").ToString().ToLower(), False))).FirstOrDefault()
                                                                elemeToCheck.IsChecked = True
                                                            Next

                                                        End Sub
        If wnd.ShowDialog() Then
            Dim selectedElements As List(Of Object) = items.Cast(Of Object).Where(Function(item) CBool(item.IsChecked)).ToList()

            ' Checked elements without an assignment get one inserted; for those already assigned,
            ' the in-memory row is deleted, which marks them as kept.
            For i As Integer = selectedElements.Count - 1 To 0 Step -1
                Dim group As RundgangElement = CType(selectedElements(i), RundgangElement)
                Dim Castarr As DataRow() = Assigns.Select("ID2='" & group.ElemHistId.ToString & "'")
                If Castarr.Length = 0 Then 'Do Insert
                    DBLayer.InsertAssign(DBLayer.DataSource, System.Guid.NewGuid, m_RgId, DBLayer.AssignXIDs.PruefungToElement, pruefId, group.ElemHistId.ToString, Nothing)
                Else
                    Castarr(0).Delete()
                End If

            Next
            ' Apply changes:
            Assigns.AcceptChanges()

            ' After accepting, only assignments whose element was unchecked remain; for each, the
            ' measures for that element and catalog check are deleted, then the assignment itself.
            ' For example, with {A, B} assigned and {B, C} checked, C is inserted, B's row is
            ' dropped and A is removed.
            For Each row As Object In Assigns.Rows

                Dim CrPruefId As String = DBLayer.SelectPruefungKatalogId(DBLayer.DataSource, New Guid(row("ID1").ToString()))
                DBLayer.DeleteMassnahmenForElementPruefung(DBLayer.DataSource, New Guid(row("ID2").ToString()), New Guid(CrPruefId))
                DBLayer.DeleteAssign(DBLayer.DataSource, row("ASSIGN_UID"))

            Next

            ' Refreshes the name columns and the measures so that new and removed assignments
            ' show.
            LoadNames()
            LoadMassnahmen()
        End If

    End Sub
    Private Function OnCanSelectElements(ByVal param As Object) As Boolean
        Return True
    End Function

    Private m_CommandImages As DelegateCommand(Of Object) = New DelegateCommand(Of Object)(AddressOf OnImages, AddressOf OnCanImages)
    Public ReadOnly Property CommandImages() As DelegateCommand(Of Object)
        Get
            Return m_CommandImages
        End Get
    End Property
    Private Function OnCanImages(ByVal param As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Needs a selected check with an element id; the parameter "ADDIMAGE" goes straight to adding
    ''' an image without opening the image window.
    ''' </summary>
    Private Sub OnImages(ByVal param As Object)
        If Not m_SelectedPruefung Is Nothing AndAlso Not IsDBNull(m_SelectedPruefung("RG_EL_HIST_ID")) Then
            'Images Form anzeigen
            Dim wnd As New Window
            Dim iVM As New ImagesViewModel(New Guid(m_SelectedPruefung("RG_EL_HIST_ID").ToString), New Guid(m_SelectedPruefung("RG_PRUEF_ID").ToString))
            If Not param Is Nothing AndAlso TypeOf (param) Is String AndAlso param = "ADDIMAGE" Then
                iVM.OnAddImage(Nothing)
                Return
            End If
            Dim iUC As New ucImages
            iUC.DataContext = iVM
            wnd.Content = iUC
            wnd.Width = 800
            wnd.Height = 600
            wnd.WindowState = WindowState.Maximized
            wnd.ShowDialog()
        End If

    End Sub
    Private m_CommandDeleteElement As DelegateCommand(Of Object) = New DelegateCommand(Of Object)(AddressOf OnDeleteElement, AddressOf OnCanDeleteElement)
    Public ReadOnly Property CommandDeleteElement() As DelegateCommand(Of Object)
        Get
            Return m_CommandDeleteElement
        End Get
    End Property
    Private Function OnCanDeleteElement(ByVal param As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' The parameter is the check row. After confirmation, if the row has measures, every measure
    ''' in the loaded Massnahmen table is deleted, then the check itself. The checks are reloaded
    ''' whether or not the user confirmed.
    ''' </summary>
    Private Sub OnDeleteElement(ByVal param As Object)
        If Not param Is Nothing Then
            If MsgBox("Wollen Sie das ausgewählte Element und zugewiesenen Massnahmen wirklich löschen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Löschen...") = MsgBoxResult.Yes Then
                'MASSNAHME
                If Not IsDBNull(param("HasMassnahmen")) AndAlso param("HasMassnahmen") Then
                    For Each dr As DataRow In Massnahmen.Table.Rows

                        DBLayer.DeleteMassnahme(DBLayer.DataSource, dr("ID"))
                    Next
                End If
                'Element Delete
                DBLayer.DeleteElementPruefung(DBLayer.DataSource, param("RG_EL_HIST_ID"), param("RG_PRUEF_KATALOG_ID"))
            End If
            LoadData()
            RaiseCanExecuteChanged()
        End If
    End Sub

    Private m_CommandDeleteMassnahme As DelegateCommand(Of Object) = New DelegateCommand(Of Object)(AddressOf OnDeleteMassnahme, AddressOf OnCanDeleteMassnahme)
    Public ReadOnly Property CommandDeleteMassnahme() As DelegateCommand(Of Object)
        Get
            Return m_CommandDeleteMassnahme
        End Get
    End Property
    Private Function OnCanDeleteMassnahme(ByVal param As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Deletes the measure in the database first, then removes the row; the RowDeleting handler
    ''' marks it IsDeleted, and OnSave's filter never sees deleted rows.
    ''' </summary>
    Private Sub OnDeleteMassnahme(ByVal param As Object)
        If Not param Is Nothing Then
            If MsgBox("Wollen Sie diese Massnahme wirklich löschen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Löschen...") = MsgBoxResult.Yes Then
                DBLayer.DeleteMassnahme(DBLayer.DataSource, param("ID"))
                param.Delete()
            End If
            RaiseCanExecuteChanged()
        End If
    End Sub
    Private m_CommandAssignVerantw As DelegateCommand(Of Object) = New DelegateCommand(Of Object)(AddressOf OnAssignVerantw, AddressOf OnCanAssignVerantw)
    Public ReadOnly Property CommandAssignVerantw() As DelegateCommand(Of Object)
        Get
            Return m_CommandAssignVerantw
        End Get
    End Property
    Private Function OnCanAssignVerantw(ByVal param As Object) As Boolean
        Return Not (SelectedMassnahmen Is Nothing) AndAlso SelectedMassnahmen.Count > 0
    End Function

    ''' <summary>
    ''' Sets the person selector's shared table names for the data source, then on OK writes the
    ''' chosen numbers and resolved names into every selected measure. Errors are shown through the
    ''' log handler.
    ''' </summary>
    Private Sub OnAssignVerantw(ByVal param As Object)
        Try
            Dim persistent_Person = "[BGH].[RG_FMS_PERSON]"
            Dim persistent_PersonTyp = "[BGH].[RG_FMS_PERSON_TYP]"


            If TypeOf (DBLayer.DataSource) Is TORTERIOSqlCEServerDS Then
                ' For SqlCE, "[BGH].[RG_FMS_PERSON]" becomes "[BGH.RG_FMS_PERSON]".
                TORTERIO.BLL.Persons.PersonSelector.TableName = persistent_Person.Replace("].[", ".")
                Persons.PersonSelector.TypTableName = persistent_PersonTyp.Replace("].[", ".")
            Else
                Persons.PersonSelector.TableName = persistent_Person
                Persons.PersonSelector.TypTableName = persistent_PersonTyp
            End If

            Dim PersonSel As New Persons.PersonSelector("", 1, DBLayer.DataSource, 2, 0, 0, Nothing)
            If PersonSel.ShowSelector(Nothing) = DialogResult.OK Then
                For Each row As DataRowView In SelectedMassnahmen
                    row("Pers_durch_pnr") = PersonSel.PNRs
                    ' The table names are static and are set again whenever they differ from the
                    ' bracketed names, before names are resolved with them.
                    If Not Persons.PersonSelector.TableName = persistent_Person Then
                        If TypeOf (DBLayer.DataSource) Is TORTERIOSqlCEServerDS Then
                            Persons.PersonSelector.TableName = persistent_Person.Replace("].[", ".")
                        Else
                            Persons.PersonSelector.TableName = persistent_Person
                        End If
                    End If
                    If Not Persons.PersonSelector.TypTableName = persistent_PersonTyp Then
                        If TypeOf (DBLayer.DataSource) Is TORTERIOSqlCEServerDS Then
                            Persons.PersonSelector.TypTableName = persistent_PersonTyp.Replace("].[", ".")
                        Else
                            Persons.PersonSelector.TypTableName = persistent_PersonTyp
                        End If
                    End If
                    If PersonSel.PNRs <> String.Empty Then
                        ' Numbers are split on ";" and names are joined with " , "; an empty
                        ' selection clears the name.
                        row("Pers_durch_name") = TORTERIO.BLL.FMPerson.PNRs2Names(DBLayer.DataSource, PersonSel.PNRs, ";", TORTERIO.BLL.Persons.PersonSelector.TableName, " , ")
                    Else
                        row("Pers_durch_name") = ""
                    End If
                Next
            End If
        Catch ex As Exception
            TORTERIO.LogHandler.ShowError(GetType(BewertungViewModel), "Fehler beim Zuweisen.", ex)
        End Try

    End Sub
#End Region

#Region "Methoden"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub OnPropertyChanged(ByVal Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub

    ''' <summary>
    ''' Only the add command depends on loaded state; the other commands refresh from their own
    ''' selection setters.
    ''' </summary>
    Private Sub RaiseCanExecuteChanged()
        CommandAddMassnahme.RaiseCanExecuteChanged()
    End Sub
    ''' <summary>
    ''' While events are not suppressed, any change to a check row saves all pending checks and
    ''' measures.
    ''' </summary>
    Private Sub OnPruefungenRowChanged(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        If Not m_RejectEvents Then
            OnSave(Nothing)
        End If
    End Sub
    Private Sub OnMassnahmeRowChanged(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        If Not m_RejectEvents Then
            OnSave(Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Flags the row as deleted just before it is removed; this is skipped during loads and saves.
    ''' </summary>
    Private Sub OnMassnahmeRowDeleting(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        If Not m_RejectEvents Then
            e.Row("IsDeleted") = True
        End If
    End Sub
#End Region

End Class
