' Shows the measurements for one section and element history in an editable DataView and saves
' each row as soon as it changes. Setting ElementHistID calls LoadData, which attaches the table
' handlers. A row change calls OnSave, and a deletion first sets an IsDeleted flag on the row. The
' flag m_RejectEvents blocks saving during loading and while OnSave writes key columns back into
' rows.
Imports System.ComponentModel
Imports Microsoft.Practices.Prism.Commands

Public Class MessungenViewModel
    Inherits BaseViewModel
    Implements INotifyPropertyChanged

    Private m_AbschnittID As Guid
    Private m_ElementHistID As Guid
    ''' <summary>
    ''' Starts True so no save runs until the constructor has loaded the lookups.
    ''' </summary>
    Private m_RejectEvents As Boolean = True

    Private WithEvents m_Messungen As DataView
    Private m_Einheiten As DataView
    Private m_Messarten As DataView

    Public Property ElementHistID() As Guid
        Get
            Return m_ElementHistID
        End Get
        Set(ByVal value As Guid)
            m_ElementHistID = value
            LoadData()
            RaiseCanExecuteChanged()
            OnPropertyChanged("ElementHistID")
        End Set
    End Property

    Public Property Messungen() As DataView
        Get
            Return m_Messungen
        End Get
        Set(ByVal value As DataView)
            m_Messungen = value
            OnPropertyChanged("Messungen")
        End Set
    End Property
    Public Property Einheiten() As DataView
        Get
            Return m_Einheiten
        End Get
        Set(ByVal value As DataView)
            m_Einheiten = value
            OnPropertyChanged("Einheiten")
        End Set
    End Property

    Public Property Messarten() As DataView
        Get
            Return m_Messarten
        End Get
        Set(ByVal value As DataView)
            m_Messarten = value
            OnPropertyChanged("Messarten")
        End Set
    End Property

    Public Property FileName() As String

    Public Sub New(AbschnittID As Guid, FileName As String)
        m_AbschnittID = AbschnittID
        Me.FileName = FileName
        LoadComboData()
        m_RejectEvents = False
    End Sub

    Private Sub LoadComboData()
        Einheiten = DBLayer.SelectLookupValues(DBLayer.DataSource, "Begehung", "Einheiten", "*").DefaultView
        Messarten = DBLayer.SelectLookupValues(DBLayer.DataSource, "Begehung", "Messarten", "*").DefaultView
    End Sub

    Public Sub LoadData()
        m_RejectEvents = True
        Dim dt As DataTable = DBLayer.SelectMessungen(DBLayer.DataSource, m_AbschnittID, ElementHistID)
        ' Handlers go on each newly loaded table. Edits to rows from an earlier element's table
        ' still reach them if those rows change.
        AddHandler dt.RowChanged, AddressOf OnMessungRowChanged
        AddHandler dt.RowDeleting, AddressOf OnMessungRowDeleting
        Messungen = dt.DefaultView
        m_RejectEvents = False
    End Sub

    Private Sub OnSave(ByVal param As Object)
        m_RejectEvents = True
        Try
            ' Saves only added or modified rows, stamping each with the current element and
            ' section and writing back the ID the database returns.
            Dim ChangedRowsView As New DataView(Messungen.Table, "", "", DataViewRowState.Added Or DataViewRowState.ModifiedCurrent)
            For Each drv As DataRowView In ChangedRowsView
                drv.Item("RG_EL_HIST_ID") = ElementHistID
                drv.Item("RG_ABSCHN_ID") = m_AbschnittID
                drv.Item("ID") = DBLayer.SaveMessung(DBLayer.DataSource, drv.Row)
            Next
            ' Marks the rows as unchanged so the same rows are not saved again on the next edit.
            Messungen.Table.AcceptChanges()
            RaiseElementSaved()
        Finally
            m_RejectEvents = False
        End Try
    End Sub

#Region "INOTIFYPROPERTYCHANGED IMPLEMENTATION"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub OnPropertyChanged(ByVal Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub

    ''' <summary>
    ''' Has no body, because this class exposes no commands whose state would need refreshing.
    ''' </summary>
    Friend Sub RaiseCanExecuteChanged()
    End Sub

#End Region

#Region "DATATABLE HANDLERS"
    Private Sub OnMessungRowChanged(sender As Object, e As DataRowChangeEventArgs)
        If Not m_RejectEvents Then
            OnSave(Nothing)
        End If
    End Sub
    Private Sub OnMessungRowDeleting(sender As Object, e As DataRowChangeEventArgs)
        If Not m_RejectEvents Then
            ' Setting the flag raises RowChanged while the row is still in the table, so OnSave
            ' writes the row with IsDeleted set before the deletion completes.
            e.Row.Item("IsDeleted") = True
        End If
    End Sub

#End Region

End Class
