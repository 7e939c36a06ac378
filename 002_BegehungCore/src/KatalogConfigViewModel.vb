' Backs the catalog configuration screen by loading Pruefungsarten and Bewertungsarten through
' DBLayer, with each selection driving the next load. Choosing a Pruefungsart reloads Pruefungen
' and its Obergruppe filter list, choosing a Bewertungsart reloads BewertungsElemente, and
' choosing a BewertungsElement marks the shown Pruefung rows with IS_ASSIGNED and SORT. Edits to
' Pruefungen rows raise RowChanged, which saves every added or modified row through OnSave.
' m_RejectEvents suppresses that save while the class writes to rows itself. Four Prism
' DelegateCommands create, assign, unassign and delete Pruefungen, and the selection setters
' re-query their CanExecute.
Imports System.Collections.Generic

Public Class KatalogConfigViewModel
    Inherits ViewModelBase

    Private m_Bewertungsarten As DataView
    Private m_SelectedBewertungsart As DataRowView
    Private m_Pruefungen As DataView
    Private m_SelectedPruefung As DataRowView
    Private m_SelectedPruefungen As IList
    Private m_Pruefungsarten As DataView
    Private m_SelectedPruefungsart As DataRowView
    Private m_BewertungsElemente As DataView
    Private m_SelectedBewertungsElement As DataRowView
    Private m_Obergruppen As List(Of String)
    Private m_ObergruppenFilter As List(Of String)
    Private m_SelectedObergruppeFilter As String
    Private m_CreatePruefungCommand As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
    Private m_AssignPruefungCommand As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
    Private m_UnAssignPruefungCommand As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
    Private m_SetDeletedCommand As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
    ''' <summary>
    ''' True while this class itself writes to Pruefungen rows, so OnRowChanged skips the automatic
    ''' save for those writes.
    ''' </summary>
    Private m_RejectEvents As Boolean

#Region "Properties"

    ''' <summary>
    ''' Exposes m_ds, the same data source that this class passes to DBLayer.
    ''' </summary>
    Public ReadOnly Property DataSource As TORTERIO.XMLStructure.TORTERIODataSource
        Get
            Return m_ds
        End Get
    End Property
    Public Property Bewertungsarten As DataView
        Get
            Return m_Bewertungsarten
        End Get
        Set(value As DataView)
            m_Bewertungsarten = value
            OnPropertyChanged("Bewertungsarten")
        End Set
    End Property

    Public Property SelectedBewertungsart As DataRowView
        Get
            Return m_SelectedBewertungsart
        End Get
        Set(value As DataRowView)
            ' The element list is reloaded before CanExecute is re-queried, because
            ' OnCanCreatePruefung reads SelectedBewertungsart.
            m_SelectedBewertungsart = value
            LoadBewertungsElemente()
            RaiseCanExecuteChanged()
            OnPropertyChanged("SelectedBewertungsart")
        End Set
    End Property

    Public Property Pruefungen As DataView
        Get
            Return m_Pruefungen
        End Get
        Set(value As DataView)
            m_Pruefungen = value
            OnPropertyChanged("Pruefungen")
        End Set
    End Property

    Public Property SelectedPruefung As DataRowView
        Get
            Return m_SelectedPruefung
        End Get
        Set(value As DataRowView)
            m_SelectedPruefung = value
            AssignPruefungCommand.RaiseCanExecuteChanged()
            UnAssignPruefungCommand.RaiseCanExecuteChanged()
            SetDeletedCommand.RaiseCanExecuteChanged()
            OnPropertyChanged("SelectedPruefung")
        End Set
    End Property

    Public Property SelectedPruefungen As IList
        Get
            Return m_SelectedPruefungen
        End Get
        Set(value As IList)
            ' Re-querying CanExecute runs OnCanSetDeleted, which calls DBLayer.IsPruefungAssigned
            ' once per selected row until it finds an assigned one.
            m_SelectedPruefungen = value
            AssignPruefungCommand.RaiseCanExecuteChanged()
            UnAssignPruefungCommand.RaiseCanExecuteChanged()
            SetDeletedCommand.RaiseCanExecuteChanged()
            OnPropertyChanged("SelectedPruefungen")

        End Set
    End Property

    Public Property Pruefungsarten As DataView
        Get
            Return m_Pruefungsarten
        End Get
        Set(value As DataView)
            m_Pruefungsarten = value
            OnPropertyChanged("Pruefungsarten")
        End Set
    End Property

    Public Property SelectedPruefungsart As DataRowView
        Get
            Return m_SelectedPruefungsart
        End Get
        Set(value As DataRowView)
            m_SelectedPruefungsart = value
            ' Reloading Pruefungen also rebuilds the Obergruppe lists, resets the filter to all
            ' groups and reapplies the assignment marks.
            LoadPruefungen()
            OnPropertyChanged("SelectedPruefungsart")
        End Set
    End Property

    Public Property BewertungsElemente As DataView
        Get
            Return m_BewertungsElemente
        End Get
        Set(value As DataView)
            m_BewertungsElemente = value
            OnPropertyChanged("BewertungsElemente")
        End Set
    End Property

    Public Property SelectedBewertungsElement As DataRowView
        Get
            Return m_SelectedBewertungsElement
        End Get
        Set(value As DataRowView)
            m_SelectedBewertungsElement = value
            ' Re-marks every visible Pruefung as assigned or not for the newly chosen element.
            LoadAssigns()
            OnPropertyChanged("SelectedBewertungsElement")
        End Set
    End Property

    Public Property Obergruppen As List(Of String)
        Get
            Return m_Obergruppen
        End Get
        Set(value As List(Of String))
            m_Obergruppen = value
            OnPropertyChanged("Obergruppen")
        End Set
    End Property

    Public Property ObergruppenFilter As List(Of String)
        Get
            Return m_ObergruppenFilter
        End Get
        Set(value As List(Of String))
            m_ObergruppenFilter = value
            OnPropertyChanged("ObergruppenFilter")
        End Set
    End Property

    Public Property SelectedObergruppeFilter As String
        Get
            Return m_SelectedObergruppeFilter
        End Get
        Set(value As String)
            m_SelectedObergruppeFilter = value
            ' Applies the new choice to Pruefungen.RowFilter at once, so Pruefungen must already
            ' be set before this setter runs.
            FilterPruefungen()
            OnPropertyChanged("SelectedObergruppeFilter")
        End Set
    End Property
#End Region

#Region "Constructor"

    Public Sub New(ds As TORTERIO.XMLStructure.TORTERIODataSource)
        MyBase.New(ds)
        ' The commands are created before the loads below, because the selection setters those
        ' loads trigger call RaiseCanExecuteChanged on them and would fail on an unset command.
        m_CreatePruefungCommand = New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnCreatePruefung, AddressOf OnCanCreatePruefung)
        m_AssignPruefungCommand = New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnAssignPruefung, AddressOf OnCanAssignPruefung)
        m_UnAssignPruefungCommand = New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnUnAssignPruefung, AddressOf OnCanUnAssignPruefung)
        m_SetDeletedCommand = New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnSetDeleted, AddressOf OnCanSetDeleted)
        ' Pruefungsarten load first, so Pruefungen exists before the Bewertungsart selection
        ' re-queries OnCanCreatePruefung.
        LoadPruefungssarten()
        LoadBewertungsarten()

    End Sub

#End Region

#Region "Load and Filter Data"

    Private Sub LoadBewertungsarten()
        Bewertungsarten = DBLayer.SelectEvalScale(m_ds).DefaultView
        ' The first row becomes the selection. An empty result leaves nothing selected, so no
        ' BewertungsElemente are loaded.
        If Bewertungsarten IsNot Nothing AndAlso Bewertungsarten.Count > 0 Then
            SelectedBewertungsart = Bewertungsarten(0)
        End If
    End Sub

    Private Sub LoadPruefungssarten()
        Pruefungsarten = DBLayer.SelectPruefungsarten(m_ds).DefaultView
        If Pruefungsarten IsNot Nothing AndAlso Pruefungsarten.Count > 0 Then
            SelectedPruefungsart = Pruefungsarten(0)
        End If
    End Sub

    Private Sub LoadBewertungsElemente()
        ' When the selection is cleared, the previous BewertungsElemente view is kept unchanged.
        If SelectedBewertungsart IsNot Nothing Then
            BewertungsElemente = DBLayer.SelectBewertungselemente(m_ds, SelectedBewertungsart("RG_BEWERTUNGSART_ID")).DefaultView
        End If
    End Sub

    Private Sub LoadPruefungen()
        ' Indexes SelectedPruefungsart directly, so it must not be Nothing here.
        Dim dt = DBLayer.SelectHauptkatalogByArt(m_ds, SelectedPruefungsart("ID"), ModernMain.UserID)
        ' Subscribes to the freshly loaded table so that later user edits to its rows are saved
        ' through OnRowChanged.
        AddHandler dt.RowChanged, AddressOf OnRowChanged
        Pruefungen = dt.DefaultView
        Dim rows = From dr As DataRow In dt.Rows Select dr Select Obergruppe = dr("Obergruppe").ToString
        ' DBNull groups become empty strings and are dropped. For example, rows with Obergruppe B,
        ' empty, A and B yield the sorted distinct list A, B.
        Obergruppen = (From Obergruppe In rows Where Obergruppe <> String.Empty Distinct Select Obergruppe).OrderBy(Function(x) x).ToList
        ' A copy is made so that inserting the sentinel entry does not change Obergruppen. The
        ' filter list for the example becomes "Alle Obergruppen", A, B.
        Dim filter = New List(Of String)(Obergruppen)
        filter.Insert(0, "Alle Obergruppen")
        ObergruppenFilter = filter
        ' This is set after Pruefungen is assigned, because the setter filters that view, and
        ' before LoadAssigns, so all rows are visible when they are marked.
        SelectedObergruppeFilter = "Alle Obergruppen"
        LoadAssigns()
    End Sub

    Private Sub FilterPruefungen()
        ' The sentinel text is compared literally, so it must match the entry inserted in
        ' LoadPruefungen.
        If SelectedObergruppeFilter = "Alle Obergruppen" Then
            Pruefungen.RowFilter = ""
        Else
            ' Single quotes are doubled for the RowFilter expression language, so O'Neil becomes
            ' Obergruppe = 'O''Neil'.
            Pruefungen.RowFilter = "Obergruppe = '" & Replace(SelectedObergruppeFilter, "'", "''") & "'"
        End If
    End Sub

    Private Sub LoadAssigns()
        m_RejectEvents = True
        If SelectedBewertungsElement IsNot Nothing AndAlso Pruefungen IsNot Nothing Then
            ' Only the part before the first underscore is used for the lookup. A source of X_Y
            ' becomes X, and one without an underscore is used whole.
            Dim BewertungselementSource = SelectedBewertungsElement("BEW_ELEMENT_SOURCE").ToString
            If BewertungselementSource.Contains("_") Then
                BewertungselementSource = BewertungselementSource.Substring(0, BewertungselementSource.IndexOf("_"))
            End If
            Dim dt = DBLayer.SelectAssignedPruefungen(m_ds, BewertungselementSource, SelectedBewertungsElement("BEW_ELEMENT_ID"), SelectedBewertungsElement("RG_BEWERTUNGSART_ID"))
            ' This iterates the DataView, so while an Obergruppe filter is active only the visible
            ' rows are reset and marked.
            For Each p As DataRowView In Pruefungen
                p("IS_ASSIGNED") = False
                p("SORT") = DBNull.Value
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    For Each dr As DataRow In dt.Rows
                        ' IDs are compared as lower-cased strings, so IDs that differ only in
                        ' letter case still match. If several assigned rows match, the last one's
                        ' SORT wins.
                        If dr("RG_PRUEFUNG_ID").ToString.ToLower = p("ID").ToString.ToLower Then
                            p("IS_ASSIGNED") = True
                            p("SORT") = dr("SORT")
                        End If
                    Next
                End If
            Next
        End If
        m_RejectEvents = False
    End Sub

#End Region

#Region "Commands"

    Public ReadOnly Property CreatePruefungCommand As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_CreatePruefungCommand
        End Get
    End Property

    Private Sub OnCreatePruefung(param As Object)
        ' AddNew gives a DataRowView whose Row is then added to the table explicitly.
        Dim new_row = Pruefungen.AddNew
        new_row("ART") = SelectedPruefungsart("ID")
        new_row("NAME") = "Neue Prüfung"
        new_row("IS_ASSIGNED") = False
        ' With m_RejectEvents False, adding the row raises RowChanged, so OnRowChanged saves it at
        ' once and OnSave writes the returned ID back.
        Pruefungen.Table.Rows.Add(new_row.Row)
    End Sub

    Private Function OnCanCreatePruefung(param As Object) As Boolean
        ' Creation needs a chosen Bewertungsart and Pruefungsart and a loaded Pruefungen view,
        ' because the new row takes its ART from the Pruefungsart.
        If SelectedBewertungsart IsNot Nothing AndAlso
            SelectedPruefungsart IsNot Nothing AndAlso
            Pruefungen IsNot Nothing Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Only the create command depends on SelectedBewertungsart. This is called from that
    ''' property's setter.
    ''' </summary>
    Private Sub RaiseCanExecuteChanged()
        CreatePruefungCommand.RaiseCanExecuteChanged()
    End Sub

    Public ReadOnly Property AssignPruefungCommand As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_AssignPruefungCommand
        End Get
    End Property

    Private Sub OnAssignPruefung(param As Object)
        m_RejectEvents = True
        ' Each selected row that is not yet assigned gets assigned, so rows already assigned are
        ' skipped and a repeated call does nothing for them.
        For Each new_row As DataRowView In SelectedPruefungen
            If new_row("IS_ASSIGNED") = False Then
                DBLayer.AssignPruefung(m_ds, SelectedBewertungsElement("BEW_ELEMENT_SOURCE").ToString, SelectedBewertungsElement("BEW_ELEMENT_ID").ToString, SelectedBewertungsart("RG_BEWERTUNGSART_ID"), new_row("ID"))
                new_row("IS_ASSIGNED") = True
            End If

        Next
        m_RejectEvents = False
        ' Assigned Pruefungen cannot be deleted, so the delete command's availability is
        ' re-queried after assigning.
        SetDeletedCommand.RaiseCanExecuteChanged()
    End Sub

    Private Function OnCanAssignPruefung(param As Object) As Boolean
        If SelectedBewertungsElement IsNot Nothing AndAlso SelectedPruefungen IsNot Nothing AndAlso SelectedPruefungen.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public ReadOnly Property UnAssignPruefungCommand As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_UnAssignPruefungCommand
        End Get
    End Property

    Private Sub OnUnAssignPruefung(param As Object)
        m_RejectEvents = True
        For Each new_row As DataRowView In SelectedPruefungen
            ' Only assigned rows are unassigned, and their SORT is cleared to match the unmarked
            ' state LoadAssigns would produce.
            If new_row("IS_ASSIGNED") = True Then
                DBLayer.UnAssignPruefung(m_ds, SelectedBewertungsElement("BEW_ELEMENT_SOURCE").ToString, SelectedBewertungsElement("BEW_ELEMENT_ID").ToString, SelectedBewertungsart("RG_BEWERTUNGSART_ID"), new_row("ID"))
                new_row("IS_ASSIGNED") = False
                new_row("SORT") = DBNull.Value
            End If
        Next
        m_RejectEvents = False
    End Sub

    Private Function OnCanUnAssignPruefung(param As Object) As Boolean
        If SelectedBewertungsElement IsNot Nothing AndAlso SelectedPruefungen IsNot Nothing AndAlso SelectedPruefungen.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public ReadOnly Property SetDeletedCommand As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_SetDeletedCommand
        End Get
    End Property

    Private Sub OnSetDeleted(param As Object)
        m_RejectEvents = True
        ' Rows are only flagged here. OnSave then writes each flagged row through SaveHauptKatalog
        ' and removes it locally.
        For Each new_row As DataRowView In SelectedPruefungen
            new_row("IsDeleted") = True
        Next
        OnSave(Nothing)
        m_RejectEvents = False
    End Sub

    Private Function OnCanSetDeleted(param As Object) As Boolean
        ' Deletion is refused when nothing is selected or when DBLayer reports any selected
        ' Pruefung as assigned.
        If m_SelectedPruefungen IsNot Nothing AndAlso SelectedPruefungen.Count > 0 Then
            For Each new_row As DataRowView In SelectedPruefungen
                If DBLayer.IsPruefungAssigned(m_ds, new_row("ID")) Then
                    Return False
                End If
            Next
            Return True
        Else
            Return False
        End If

    End Function

    Private Sub OnRowChanged(sender As Object, e As DataRowChangeEventArgs)
        ' Skips changes made by the class itself, including the ID writes inside OnSave, which
        ' would otherwise call OnSave again.
        If m_RejectEvents Then
            Exit Sub
        End If
        OnSave(Nothing)
    End Sub

    Private Sub OnSave(param As Object)
        m_RejectEvents = True
        Try
            If Pruefungen IsNot Nothing Then
                ' This view contains only added or modified rows, so unchanged rows are not sent
                ' to DBLayer.
                Dim dv_changes As New DataView(Pruefungen.Table, "", "", DataViewRowState.Added Or DataViewRowState.ModifiedCurrent)
                For Each new_row As DataRowView In dv_changes
                    ' The key returned by SaveHauptKatalog is written back, which gives newly
                    ' created rows their ID.
                    new_row("ID") = DBLayer.SaveHauptKatalog(DBLayer.DataSource, new_row.Row)
                    ' The sort position is stored only for assigned rows that have a SORT value,
                    ' and only while a BewertungsElement is selected.
                    If new_row("IS_ASSIGNED") AndAlso Not IsDBNull(new_row("SORT")) AndAlso SelectedBewertungsElement IsNot Nothing Then
                        DBLayer.SetPruefungAssignSort(m_ds, SelectedBewertungsElement("BEW_ELEMENT_SOURCE").ToString, SelectedBewertungsElement("BEW_ELEMENT_ID").ToString, SelectedBewertungsart("RG_BEWERTUNGSART_ID"), new_row("ID"), new_row("SORT").ToString)
                    End If
                    ' A flagged row has already been saved with IsDeleted set before it is deleted
                    ' locally.
                    If Not IsDBNull(new_row("IsDeleted")) AndAlso new_row("IsDeleted") Then
                        new_row.Delete()
                    End If
                Next
                ' AcceptChanges marks all rows unchanged and removes deleted ones, so the next
                ' save does not resend them.
                Pruefungen.Table.AcceptChanges()
            End If
        Finally
            ' Finally clears the flag even when a save fails, so later user edits are still saved.
            m_RejectEvents = False
        End Try
    End Sub

#End Region

#Region "Overrides"

    ''' <summary>
    ''' Returns an empty string, so wherever this object is shown as text nothing is displayed.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return ""
    End Function

#End Region

End Class
