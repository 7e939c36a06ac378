' Shows and auto-saves the first Geraete row found for an element history entry. Setting
' ElementHistID loads that row through DBLayer into GeraeteDaten. Because the field is declared
' WithEvents, each PropertyChanged raised by the current row view runs OnSave. OnSave writes back
' only the columns whose current value differs from the original, then accepts the row.
' m_RejectEvents blocks saves while loading or saving.
Imports System.ComponentModel

Partial Public Class GeraeteViewModel
    Inherits BaseViewModel
    Implements INotifyPropertyChanged

    Private m_ElementHistID As Guid
    Private m_RejectEvents As Boolean = True
    Private m_IsDirty As Boolean = False
    Public Property ElementHistID() As Guid
        Get
            Return m_ElementHistID
        End Get
        Set(ByVal Value As Guid)
            m_ElementHistID = Value
            LoadData()
            RaiseCanExecuteChanged()
            OnPropertyChanged("ElementHistID")
        End Set
    End Property
    ''' <summary>
    ''' WithEvents rewires the PropertyChanged handler whenever GeraeteDaten is assigned, so only
    ''' the current row view can trigger saves.
    ''' </summary>
    Private WithEvents m_GeraeteDaten As DataRowView
    Public Property GeraeteDaten() As DataRowView
        Get
            Return m_GeraeteDaten
        End Get
        Set(ByVal value As DataRowView)
            m_GeraeteDaten = value
            OnPropertyChanged("GeraeteDaten")
        End Set
    End Property

    Public Property FileName As String

    Public Sub New(ByVal FileName As String)
        Me.FileName = FileName
        m_RejectEvents = False
    End Sub

    Public Sub LoadData()
        m_RejectEvents = True
        ' With an empty Guid nothing is read, and GeraeteDaten keeps its previous value.
        If ElementHistID <> Guid.Empty Then
            Dim geraeteTABLE As DataTable = DBLayer.SelectGeraeteByElementID(DBLayer.DataSource, ElementHistID)
            ' When no row is found, GeraeteDaten is cleared.
            If Not geraeteTABLE Is Nothing AndAlso geraeteTABLE.Rows.Count > 0 Then
                GeraeteDaten = geraeteTABLE.DefaultView.Item(0)
            Else
                GeraeteDaten = Nothing
            End If
            m_IsDirty = False
            RaiseCanExecuteChanged()
        End If
        m_RejectEvents = False
    End Sub

    Private Sub OnSave(ByVal param As Object)
        m_RejectEvents = True
        Try
            ' Each changed column is written as the element's data entry of that name.
            For Each col As DataColumn In GeraeteDaten.Row.Table.Columns
                ' Compares each column's Original and Current versions. For example, a column X
                ' changed from "A" to "B" sends UpdateElementDaten(…, "X", "B"). Values are sent
                ' as strings.
                If Not GeraeteDaten.Row(col, DataRowVersion.Original).Equals(GeraeteDaten.Row(col)) Then DBLayer.UpdateElementDaten(DBLayer.DataSource, ElementHistID, col.ColumnName, GeraeteDaten.Row(col).ToString)
            Next
            ' Accepting the row makes the current values the new originals, so the next save sends
            ' only later edits.
            GeraeteDaten.Row.AcceptChanges()
            m_IsDirty = False
            RaiseElementSaved()
        Finally
            m_RejectEvents = False
        End Try
    End Sub

    Private Sub RaiseCanExecuteChanged()
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub OnPropertyChanged(ByVal Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub

    Private Sub m_Raumdaten_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles m_GeraeteDaten.PropertyChanged
        ' Edits made during LoadData or OnSave are ignored here.
        If m_RejectEvents Then Exit Sub
        OnSave(Nothing)
    End Sub
End Class
