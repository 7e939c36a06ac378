' Manages the assessment of one element: three check flags stored as element data and, when
' Pruef_Nein is set, an editable list of Massnahmen for the section given at construction. Setting
' ElementHistID loads the flags and the list; setting any flag writes all three back and saves
' pending Massnahmen rows at once. Edits in the list reach OnSave through RowChanged handlers
' attached to each newly loaded table, and the shared m_RejectEvents flag mutes those handlers
' while the code itself loads or changes rows. CommandAddMassnahme is enabled only while a list
' exists.
Imports System.ComponentModel
Imports Microsoft.Practices.Prism.Commands
Imports Begehung.Core.DBLayer
Public Class ElementBewertungViewModel
    Inherits BaseViewModel
    Implements INotifyPropertyChanged

#Region "Private Decls"
    Private m_AbschnittID As Guid
    Private m_ElementHistID As Guid

    ''' <summary>
    ''' Starts True so nothing raised while the constructor loads the status lookup triggers a save;
    ''' the constructor clears it at the end.
    ''' </summary>
    Private m_RejectEvents As Boolean = True
#End Region

#Region "Constructors"
    Public Sub New(AbschnittID As Guid, FileName As String)
        MyBase.New()

        m_AbschnittID = AbschnittID
        Me.FileName = FileName

        LoadComboData()

        m_RejectEvents = False
    End Sub
#End Region

#Region "Props"
    Public Property ElementHistID As Guid
        Get
            Return m_ElementHistID
        End Get
        Set(value As Guid)
            m_ElementHistID = value
            LoadData()
            ' Loading may create or drop the Massnahmen list, which decides whether
            ' CommandAddMassnahme can execute.
            RaiseCanExecuteChanged()
            OnPropertyChanged(NameOf(ElementHistID))
        End Set
    End Property

    Private WithEvents m_Pruefungen As DataView
    Public Property Pruefungen As DataView
        Get
            Return m_Pruefungen
        End Get
        Set(value As DataView)
            m_Pruefungen = value
            OnPropertyChanged(NameOf(Pruefungen))
        End Set
    End Property

    Private m_SelectedPruefung As DataRowView
    Public Property SelectedPruefung As DataRowView
        Get
            Return m_SelectedPruefung
        End Get
        Set(value As DataRowView)
            m_SelectedPruefung = value
            ' Reloads the list for the current element; LoadMassnahmen depends on Pruef_Nein and
            ' ElementHistID, not on the selected row.
            LoadMassnahmen()
            OnPropertyChanged(NameOf(SelectedPruefung))
        End Set
    End Property

    Private WithEvents m_Massnahmen As DataView
    Public Property Massnahmen As DataView
        Get
            Return m_Massnahmen
        End Get
        Set(value As DataView)
            m_Massnahmen = value
            OnPropertyChanged(NameOf(Massnahmen))
        End Set
    End Property

    Public Property Stati As DataView
        Get
            Return m_Stati
        End Get
        Set(value As DataView)
            m_Stati = value
            OnPropertyChanged(NameOf(Stati))
        End Set
    End Property
    Private m_Stati As DataView

#End Region

    ''' <summary>
    ''' Raised explicitly from LoadMassnahmen; True only when a list is loaded and holds at least
    ''' one row.
    ''' </summary>
    Public ReadOnly Property HasMassnahmen As Boolean
        Get
            If m_Massnahmen IsNot Nothing AndAlso m_Massnahmen.Count > 0 Then
                Return True
            End If
            Return False
        End Get
    End Property

    Public Property Pruef_Ja As Boolean
        Get
            Return m_Pruef_Ja
        End Get
        Set(value As Boolean)
            m_Pruef_Ja = value
            OnPropertyChanged(NameOf(Pruef_Ja))
            ' Every assignment saves all three flags without checking m_RejectEvents, which is why
            ' LoadData writes the backing fields. Example: checking Pruef_Nein with no list loaded
            ' leaves reloadData True in OnSave, so LoadMassnahmen then loads the list and the add
            ' command becomes enabled.
            OnSave(Nothing)
        End Set
    End Property
    Private m_Pruef_Ja As Boolean

    Public Property Pruef_Nein As Boolean
        Get
            Return m_Pruef_Nein
        End Get
        Set(value As Boolean)
            m_Pruef_Nein = value
            OnPropertyChanged(NameOf(Pruef_Nein))
            OnSave(Nothing)
        End Set
    End Property
    Private m_Pruef_Nein As Boolean

    Public Property KeinePruefung As Boolean
        Get
            Return m_KeinePruefung
        End Get
        Set(value As Boolean)
            m_KeinePruefung = value
            OnPropertyChanged(NameOf(KeinePruefung))
            OnSave(Nothing)
        End Set
    End Property
    Private m_KeinePruefung As Boolean

#Region "Functions"

    Public Property FileName As String

    Private Sub LoadComboData()
        ' Stati(0) later serves as the default status for new Massnahmen rows in OnSave.
        Stati = SelectLookupValues(DataSource, "Begehung", "Stati", "*").DefaultView
    End Sub

    Public Sub LoadData()
        m_RejectEvents = True

        ' Backing fields are set directly so the setters' save is bypassed; change notifications
        ' are raised by hand afterwards.
        m_Pruef_Ja = SelectElementDaten(Of Boolean)(DataSource, ElementHistID, "BGH_PRUEF_JA")
        m_Pruef_Nein = SelectElementDaten(Of Boolean)(DataSource, ElementHistID, "BGH_PRUEF_NEIN")
        m_KeinePruefung = SelectElementDaten(Of Boolean)(DataSource, ElementHistID, "BGH_PRUEF_KEINE")
        OnPropertyChanged(NameOf(Pruef_Ja))
        OnPropertyChanged(NameOf(Pruef_Nein))
        OnPropertyChanged(NameOf(KeinePruefung))

        LoadMassnahmen()

        m_RejectEvents = False

    End Sub

    Public Sub LoadMassnahmen()
        'Measures 
        If m_Pruef_Nein Then
            m_RejectEvents = True
            Dim tblMassnahmen = SelectMassnahmenWOHistory(DataSource, m_AbschnittID, ElementHistID, "")
            ' Handlers are attached to each freshly loaded table, so edits and deletions in the
            ' new list call back into this view model.
            AddHandler tblMassnahmen.RowChanged, AddressOf OnMassnahmeRowChanged
            AddHandler tblMassnahmen.RowDeleting, AddressOf OnMassnahmeRowDeleting
            Massnahmen = tblMassnahmen.DefaultView
            m_RejectEvents = False
        Else
            'no measures;
            Massnahmen = Nothing
        End If

        OnPropertyChanged(NameOf(HasMassnahmen))
        RaiseCanExecuteChanged()
    End Sub

    Private Sub OnSave(param As Object)
        m_RejectEvents = True
        Dim reloadData As Boolean = True
        Try
            ' Booleans are stored as their ToString text, True or False.
            UpdateElementDaten(DataSource, ElementHistID, "BGH_PRUEF_JA", Pruef_Ja.ToString())
            UpdateElementDaten(DataSource, ElementHistID, "BGH_PRUEF_NEIN", Pruef_Nein.ToString())
            UpdateElementDaten(DataSource, ElementHistID, "BGH_PRUEF_KEINE", KeinePruefung.ToString())

            If Massnahmen IsNot Nothing Then
                ' A separate view over the same table picks only new and modified rows; unchanged
                ' and deleted rows are skipped.
                Dim rowsToSave = New DataView(Massnahmen.Table, "", "", DataViewRowState.Added Or DataViewRowState.ModifiedCurrent)
                For Each rowView As DataRowView In rowsToSave
                    ' Any pending row cancels the reload at the end, so the list being edited
                    ' stays in place.
                    reloadData = False
                    ' Writing these columns raises RowChanged, which m_RejectEvents turns into a
                    ' no-op instead of a nested save.
                    If IsDBNull(rowView("RG_EL_HIST_ID")) Then
                        rowView("RG_EL_HIST_ID") = ElementHistID
                    End If
                    If IsDBNull(rowView("Status")) Then
                        ' If Stati is empty or the lookup fails, Status is left DBNull and the row
                        ' is saved anyway.
                        Try
                            rowView("Status") = Stati(0)("ID")
                        Catch ex As Exception

                        End Try

                    End If

                    Dim id As Guid = SaveMassnahme(DataSource, rowView.Row)
                    ' The ID returned by SaveMassnahme is kept only for rows that had none.
                    If IsDBNull(rowView("ID")) Then
                        rowView("ID") = id
                    End If
                Next
                ' Marks all rows unchanged so the next save does not send them again.
                Massnahmen.Table.AcceptChanges()
            End If
            RaiseElementSaved()
        Finally
            m_RejectEvents = False
        End Try

        ' Reached only when the save did not throw and no pending rows were found.
        If reloadData Then
            LoadMassnahmen()
        End If
    End Sub

#Region "CommandAddMassnahme"
    Private m_CommandAddMassnahme As New DelegateCommand(Of Object)(AddressOf OnAddMassnahme, AddressOf OnCanAddMassnahme)
    Public ReadOnly Property CommandAddMassnahme As DelegateCommand(Of Object)
        Get
            Return m_CommandAddMassnahme
        End Get
    End Property
    Private Sub OnAddMassnahme(param As Object)
        ' EndEdit commits the blank row to the table, raising RowChanged, so OnSave fills in
        ' RG_EL_HIST_ID and a default Status and saves it.
        Dim RowView As DataRowView = Massnahmen.AddNew()
        RowView.EndEdit()
    End Sub
    Private Function OnCanAddMassnahme(param As Object) As Boolean
        ' Adding needs a loaded list, which exists only if Pruef_Nein was set at the last load.
        If Massnahmen Is Nothing Then Return False
        Return True
    End Function
#End Region

#End Region

#Region "INotifyPropertyChanged Interface"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub OnPropertyChanged(Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub
#End Region

#Region "Command CanExecuteChanged"
    Private Sub RaiseCanExecuteChanged()
        CommandAddMassnahme.RaiseCanExecuteChanged()
    End Sub
#End Region

    Private Sub OnPruefungenRowChanged(sender As Object, e As DataRowChangeEventArgs)
        If Not m_RejectEvents Then
            OnSave(Nothing)
        End If
    End Sub

    Private Sub OnMassnahmeRowChanged(sender As Object, e As DataRowChangeEventArgs)
        If Not m_RejectEvents Then
            OnSave(Nothing)
        End If
    End Sub

    Private Sub OnMassnahmeRowDeleting(sender As Object, e As DataRowChangeEventArgs)
        If Not m_RejectEvents Then
            ' Sets the row's IsDeleted column as it is being removed, unless the code itself is
            ' changing rows.
            e.Row("IsDeleted") = True
        End If
    End Sub

End Class
