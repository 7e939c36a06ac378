' Keeps the Arbeitsmittel rows of one element history entry in step with the database. Setting
' ElementHistID calls LoadData, which reads a fresh table through DBLayer and hooks its row
' events. After that, each committed row change runs OnSave, which inserts Added rows and updates
' Modified rows, then accepts all changes. m_RejectEvents is True while the constructor, LoadData
' and OnSave run, so their own edits do not start another save.
Imports System.ComponentModel

Partial Public Class ArbeitsmittelViewModel
    Inherits BaseViewModel
    Implements INotifyPropertyChanged

    Private m_AbschnittID As Guid
    Private m_ElementHistID As Guid
    ''' <summary>
    ''' Starts True so nothing raised before the constructor finishes can trigger a save.
    ''' </summary>
    Private m_RejectEvents As Boolean = True

    Public Property ElementHistID() As Guid
        Get
            Return m_ElementHistID
        End Get
        Set(ByVal Value As Guid)
            ' The field is set before LoadData runs because LoadData reads the ID through the
            ' property getter.
            m_ElementHistID = Value
            LoadData()
            RaiseCanExecuteChanged()
            OnPropertyChanged("ElementHistID")
        End Set
    End Property

    Private WithEvents m_ArbeitsmittelListe As DataView
    Public Property ArbeitsmittelListe() As DataView
        Get
            Return m_ArbeitsmittelListe
        End Get
        Set(ByVal Value As DataView)
            m_ArbeitsmittelListe = Value
            OnPropertyChanged("ArbeitsmittelListe")
        End Set
    End Property

    Private m_Taetigkeiten As DataView
    Public Property Taetigkeiten As DataView
        Get
            Return m_Taetigkeiten
        End Get
        Set(ByVal Value As DataView)
            m_Taetigkeiten = Value
            OnPropertyChanged("Taetigkeiten")
        End Set
    End Property

    Public Property FileName As String

    Public Sub New(ByVal AbschnittID As Guid, ByVal FileName As String)
        Me.m_AbschnittID = AbschnittID
        Me.FileName = FileName

        LoadComboData()

        ' Row events are honoured only after the lookup list is loaded.
        m_RejectEvents = False
    End Sub

    Private Sub LoadComboData()
        Taetigkeiten = DBLayer.SelectLookupValues(DBLayer.DataSource, "Begehung", "Taetigkeiten", "*").DefaultView
    End Sub

    Public Sub LoadData()
        m_RejectEvents = True

        Dim arbeitsmittelTable As DataTable = DBLayer.SelectArbeitsmittel(DBLayer.DataSource, ElementHistID)
        ' Handlers are attached to each newly loaded table, so edits to the current list always
        ' reach OnSave.
        AddHandler arbeitsmittelTable.RowChanged, AddressOf OnArbeitsmittelRowChanged
        AddHandler arbeitsmittelTable.RowDeleting, AddressOf OnArbeitsmittelRowDeleting
        Me.ArbeitsmittelListe = arbeitsmittelTable.DefaultView

        m_RejectEvents = False
    End Sub

    Private Sub OnSave(ByVal param As Object)
        m_RejectEvents = True
        Try
            'New Rows
            For Each row As DataRowView In New DataView(Me.ArbeitsmittelListe.Table, "", "", DataViewRowState.Added)
                ' An empty AMOUNT defaults to 1 before the insert, and an empty CE is sent as
                ' False.
                If IsDBNull(row("AMOUNT")) Then row("AMOUNT") = 1
                ' Writing the returned ID back raises RowChanged, but m_RejectEvents is True here,
                ' so no nested save starts.
                row("ID") = DBLayer.InsertArbeitsmittel(DBLayer.DataSource, ElementHistID, row("NAME").ToString, CStr(row("AMOUNT")), CBool(If(IsDBNull(row("CE")), False, row("CE"))), row("Bemerkung").ToString, row("AM"))
            Next row

            'Modified
            For Each row As DataRowView In New DataView(Me.ArbeitsmittelListe.Table, "", "", DataViewRowState.ModifiedCurrent)
                DBLayer.UpdateArbeitsmittel(DBLayer.DataSource, row("ID"), row("NAME").ToString, CStr(row("AMOUNT")), CBool(If(IsDBNull(row("CE")), False, row("CE"))), row("Bemerkung").ToString, row("AM"), CBool(row("IsDeleted")))
            Next row

            ' Marks every row Unchanged, so the next save sends only rows edited after this point.
            Me.ArbeitsmittelListe.Table.AcceptChanges()
            RaiseElementSaved()
        Finally
            m_RejectEvents = False
        End Try
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub OnPropertyChanged(ByVal Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub

    Private Sub RaiseCanExecuteChanged()
    End Sub

    ''' <summary>
    ''' Any committed change to any row saves all pending Added and ModifiedCurrent rows, not only
    ''' the row that changed.
    ''' </summary>
    Private Sub OnArbeitsmittelRowChanged(sender As Object, e As DataRowChangeEventArgs)
        If m_RejectEvents Then Exit Sub
        OnSave(Nothing)
    End Sub

    Private Sub OnArbeitsmittelRowDeleting(sender As Object, e As DataRowChangeEventArgs)
        If m_RejectEvents Then Exit Sub
        ' Sets the IsDeleted flag on the row as it is being deleted, unless events are being
        ' rejected.
        e.Row("IsDeleted") = True
    End Sub

End Class
