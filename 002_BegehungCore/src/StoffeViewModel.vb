' Binds the first device row stored for an element and writes each edit straight back to the
' database. Setting ElementHistID loads the row, and each PropertyChanged from that DataRowView
' calls OnSave. OnSave sends only the changed columns and then accepts the row. m_RejectEvents is
' raised around construction, loading and saving, so the row changes those steps make do not start
' another save.
Imports Microsoft.VisualBasic.CompilerServices
Imports System.ComponentModel

Partial Public Class StoffeViewModel
    Inherits BaseViewModel
    Implements INotifyPropertyChanged

#Region "Instanzvariablen"
    Private m_ElementHistID As Guid
    ''' <summary>
    ''' While True, edits reported by the bound row do not trigger a save; it is set and cleared
    ''' around every load and save.
    ''' </summary>
    Private m_RejectEvents As Boolean
    Private m_IsDirty As Boolean = False
#End Region


#Region "Properties"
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

    Public Property FileName() As String

#End Region

#Region "Konstruktoren"
    Public Sub New(ByVal FileName As String)
        MyBase.New()
        Me.m_RejectEvents = True
        Me.FileName = FileName
        If FileName <> String.Empty Then

        End If
        Me.m_RejectEvents = False

    End Sub

#End Region

#Region "Methoden"
    Public Sub LoadData()
        Me.m_RejectEvents = True
        ' Comparing a Guid with Nothing means comparing with Guid.Empty, so an unset ID leaves
        ' GeraeteDaten and the dirty flag unchanged.
        If ElementHistID <> Nothing Then
            Dim dt_Raumdaten As DataTable = DBLayer.SelectGeraeteByElementID(DBLayer.DataSource, ElementHistID)
            If dt_Raumdaten IsNot Nothing AndAlso dt_Raumdaten.Rows.Count > 0 Then
                ' Only the first device row is edited; with no rows, none is bound.
                Me.GeraeteDaten = dt_Raumdaten.DefaultView.Item(0)

            Else
                Me.GeraeteDaten = Nothing
            End If
            Me.m_IsDirty = False
            RaiseCanExecuteChanged()
        End If
        Me.m_RejectEvents = False
    End Sub
    Private Sub OnSave(ByVal param As Object)
        Me.m_RejectEvents = True
        Try
            ' Each changed column is written as the element's data entry of that name; AcceptChanges
            ' then marks the row Unchanged, and m_IsDirty is cleared to match.
            For Each col As DataColumn In Me.GeraeteDaten.Row.Table.Columns
                If Not Me.GeraeteDaten.Row(col, DataRowVersion.Original).Equals(Me.GeraeteDaten.Row(col)) Then DBLayer.UpdateElementDaten(DBLayer.DataSource, Me.ElementHistID, col.ColumnName, Me.GeraeteDaten.Row(col).ToString)
            Next
            Me.GeraeteDaten.Row.AcceptChanges()
            Me.m_IsDirty = False

            RaiseElementSaved()
        Finally
            Me.m_RejectEvents = False
        End Try
    End Sub

    Private Sub RaiseCanExecuteChanged()
    End Sub


#End Region

#Region "Events"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub OnPropertyChanged(ByVal Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub

    ''' <summary>
    ''' Each edit made through the bound row saves at once. For example, changing one column writes
    ''' only that value and marks the row unchanged again.
    ''' </summary>
    Private Sub m_Raumdaten_PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Handles m_GeraeteDaten.PropertyChanged
        If Me.m_RejectEvents = False Then
            OnSave(Nothing)
        End If
    End Sub


#End Region

End Class
