' Loads the measure rows for one element history ID and a status lookup list, and exposes both as
' DataViews for binding. The constructor stores the section ID and file name and fills Stati once.
' Measures load only when ElementHistID is set, because that setter calls LoadData. Setters raise
' PropertyChanged with the property name so bound views pick up the new DataView.
Imports System.ComponentModel

Public Class MassnahmenUebersichtViewModel
    Inherits BaseViewModel
    Implements INotifyPropertyChanged


    Private m_AbschnittID As Guid
    Private m_ElementHistID As Guid
    Private m_RejectEvents As Boolean
    Private WithEvents m_Massnahmen As DataView
    Private m_Stati As DataView
    Public Property FileName As String


    ''' <summary>
    ''' Every assignment, even of the same value, runs a new database query through LoadData before
    ''' PropertyChanged for ElementHistID is raised.
    ''' </summary>
    Public Property ElementHistID() As Guid
        Get
            Return m_ElementHistID
        End Get
        Set(value As Guid)
            m_ElementHistID = value

            ' Runs before the ElementHistID notification, so listeners see Massnahmen already
            ' replaced; Massnahmen raises its own PropertyChanged first.
            LoadData()

            RaiseCanExecuteChanged()

            OnPropertyChanged("ElementHistID")
        End Set
    End Property

    Public Property Massnahmen() As DataView
        Get
            Return m_Massnahmen
        End Get
        Set(value As DataView)
            m_Massnahmen = value

            OnPropertyChanged("Massnahmen")
        End Set
    End Property

    Public Property Stati() As DataView
        Get
            Return m_Stati
        End Get
        Set(value As DataView)
            m_Stati = value

            OnPropertyChanged("Stati")
        End Set
    End Property

    ''' <summary>
    ''' Only the status list loads here; Massnahmen stays Nothing until ElementHistID is assigned.
    ''' </summary>
    Public Sub New(AbschnittID As Guid, ByVal FileName As String)
        m_RejectEvents = True
        m_AbschnittID = AbschnittID
        Me.FileName = FileName

        LoadComboData()

        m_RejectEvents = False
    End Sub

    Private Sub LoadComboData()
        Stati = DBLayer.SelectLookupValues(DBLayer.DataSource, "Begehung", "Stati", "*").DefaultView
    End Sub

    Public Sub LoadData()
        Dim myDataTable As DataTable

        m_RejectEvents = True

        ' The query key is the ElementHistID property, so LoadData must follow that assignment to
        ' return the matching rows.
        myDataTable = DBLayer.SelectMassnahmenForFlaechenKategorien(DBLayer.DataSource, ElementHistID)

        ' Assigning through the property rather than the field raises PropertyChanged, so bound
        ' grids switch to the new view.
        Massnahmen = myDataTable.DefaultView

        m_RejectEvents = False
    End Sub

    Private Sub OnSave(param As Object)
        m_RejectEvents = True


        m_RejectEvents = False
    End Sub

    Public Event PropertyChanged(obj As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Private Sub OnPropertyChanged(Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub

    Private Sub RaiseCanExecuteChanged()
    End Sub

End Class
