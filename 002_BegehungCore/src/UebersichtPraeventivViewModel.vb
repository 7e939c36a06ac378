' Supplies a bindable DataView of the rows SelectUebersichtPraeventiv returns for the m_RgId
' passed to the constructor, plus a status lookup list. The constructor stores the IDs and file
' name and loads Stati. The main list loads when ElementHistID is set, which calls LoadData.
' LoadData queries by m_RgId, not by ElementHistID, so any assignment reloads the same key.
' Setters raise PropertyChanged with the property name so bound views refresh.
Imports System.ComponentModel

Public Class UebersichtPraeventivViewModel
    Inherits BaseViewModel
    Implements INotifyPropertyChanged

    Private m_RgId As Guid
    Private m_AbschnittID As Guid
    Private m_ElementHistID As Guid
    Private m_RejectEvents As Boolean
    Private WithEvents m_Pruefungen As DataView
    Private m_Stati As DataView
    Public Property FileName As String

    ''' <summary>
    ''' Assigning this does not change what LoadData queries; it only triggers a reload for m_RgId,
    ''' followed by the notification.
    ''' </summary>
    Public Property ElementHistID() As Guid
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

    Public Property Pruefungen() As DataView
        Get
            Return m_Pruefungen
        End Get
        Set(value As DataView)
            m_Pruefungen = value

            OnPropertyChanged("Pruefungen")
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
    ''' rgId is the key for every later LoadData call, and no other member changes m_RgId.
    ''' </summary>
    Public Sub New(rgId As Guid, AbschnittID As Guid, ByVal FileName As String)
        m_RgId = rgId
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

        myDataTable = DBLayer.SelectUebersichtPraeventiv(DBLayer.DataSource, m_RgId)

        ' Set through the property so PropertyChanged for Pruefungen reaches bound controls.
        Pruefungen = myDataTable.DefaultView

        m_RejectEvents = False
    End Sub


    Public Event PropertyChanged(obj As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Private Sub OnPropertyChanged(Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub

    Private Sub RaiseCanExecuteChanged()
    End Sub

End Class
