' Lists the MT definitions of one element together with their instances, preparing both tables for
' display. Setting ElementHistID runs LoadData, which adds computed columns to each definition
' row, queries that definition's instances, formats their dates and stores the instance table
' inside the definition row. Selecting a definition then exposes its stored instance table through
' MTInstances without another query.
Imports System.ComponentModel
Imports Begehung.Core.DBLayer

Public Class MTListViewModel
    Inherits BaseViewModel
    Implements INotifyPropertyChanged

#Region "Private Decls"
    Private m_AbschnittID As Guid
    Private m_ElementHistID As Guid
    Private m_RejectEvents As Boolean = True

#End Region

#Region "Constructors"
    Public Sub New(AbschnittID As Guid, FileName As String)
        MyBase.New()

        m_AbschnittID = AbschnittID
        Me.FileName = FileName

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
            ' Rebuilds both tables from the database on every assignment.
            LoadData()
            OnPropertyChanged(NameOf(ElementHistID))
        End Set
    End Property

    Private WithEvents m_MTDefinitions As DataView
    Public Property MTDefinitions As DataView
        Get
            Return m_MTDefinitions
        End Get
        Set(value As DataView)
            m_MTDefinitions = value
            OnPropertyChanged(NameOf(MTDefinitions))
        End Set
    End Property

    Private m_SelectedDefinition As DataRowView
    Public Property SelectedDefinition As DataRowView
        Get
            Return m_SelectedDefinition
        End Get
        Set(value As DataRowView)
            m_SelectedDefinition = value
            ' Takes the instance table prepared in LoadData from this row; no query is made.
            LoadInstances()
            OnPropertyChanged(NameOf(SelectedDefinition))
        End Set
    End Property

    Private WithEvents m_MTInstances As DataView
    Public Property MTInstances As DataView
        Get
            Return m_MTInstances
        End Get
        Set(value As DataView)
            m_MTInstances = value
            OnPropertyChanged(NameOf(MTInstances))
        End Set
    End Property

    Public Property FileName As String

#End Region

#Region "Functions"
    Public Sub LoadData()
        Dim tblDefinitions = SelectMTDefinitions(DataSource, ElementHistID)
        ' INSTANCES holds each definition's child DataTable; the other three carry display values
        ' derived from its instances.
        tblDefinitions.Columns.Add("INSTANCES", GetType(DataTable))
        tblDefinitions.Columns.Add("INS_DATEMT", GetType(String))
        tblDefinitions.Columns.Add("ChoiceTypeTextShort", GetType(String))
        tblDefinitions.Columns.Add("INS_STATUSCOLOR", GetType(System.Windows.Media.Color))

        For Each row As DataRow In tblDefinitions.Rows
            Dim tblInstances = SelectMTInstances(DataSource, ElementHistID, row("ASSIGN_UID"))
            For Each rowInstance As DataRow In tblInstances.Rows
                ' Only instances in state Offen feed the definition's date and colour; with
                ' several, the last one wins, and with none both stay DBNull. Since the text is
                ' exactly Offen here, GetColorForMTState yields Green.
                If (rowInstance("INS_STATE").ToString() = "Offen") Then
                    row("INS_DATEMT") = rowInstance("INS_DATEMT").ToString()
                    row("INS_STATUSCOLOR") = GetColorForMTState(rowInstance("INS_STATE").ToString())
                End If
                ' Dates are converted with FromX14Date and shown as day.month.year; the instance
                ' table must already contain the FORMATTED columns, and INS_DATEPROCESSED may be
                ' DBNull.
                rowInstance("INS_DATEMTFORMATTED") = TORTERIO.BLL.FMCommon.FromX14Date(rowInstance("INS_DATEMT")).ToString("dd.MM.yyyy")
                rowInstance("INS_DATEREMINDFORMATTED") = TORTERIO.BLL.FMCommon.FromX14Date(rowInstance("INS_DATEREMIND")).ToString("dd.MM.yyyy")
                If Not IsDBNull(rowInstance("INS_DATEPROCESSED")) Then
                    rowInstance("INS_DATEPROCESSEDFORMATTED") = TORTERIO.BLL.FMCommon.FromX14Date(rowInstance("INS_DATEPROCESSED")).ToString("dd.MM.yyyy")
                End If
            Next
            ' Accepts the written display values so they are not treated as pending edits of the
            ' instance table.
            tblInstances.AcceptChanges()
            row("INSTANCES") = tblInstances

            ' Without a CHOICE_TYPE column, ChoiceTypeTextShort stays DBNull.
            If (tblDefinitions.Columns.Contains("CHOICE_TYPE")) Then
                row("ChoiceTypeTextShort") = GetChoiceTypeTextShort(row("CHOICE_TYPE"))
            End If
        Next
        tblDefinitions.AcceptChanges()
        MTDefinitions = tblDefinitions.DefaultView

    End Sub

    Private Function GetColorForMTState(state As String) As System.Windows.Media.Color
        ' Compared in lower case, so Offen and offen give the same colour; any other state falls
        ' through and returns the default Color value.
        Select Case state.ToLower()
            Case "inaktiv"
                Return System.Windows.Media.Colors.LightGray
            Case "offen"
                Return System.Windows.Media.Colors.Green
            Case "abgeschlossen"
                Return System.Windows.Media.Colors.Blue
            Case "abgebrochen"
                Return System.Windows.Media.Colors.LightGray
        End Select
    End Function

    Private Function GetChoiceTypeTextShort(ChoiceType As Guid) As String
        ' Maps three fixed GUIDs to one-letter codes; every other value gives an empty string.
        Select Case ChoiceType
            Case New Guid("65B9A76C-3180-41A7-B1E0-5677420F518D")
                Return "V"
            Case New Guid("7CB72D91-FDDF-4FA2-BF3A-121F702EE8C1")
                Return "M"
            Case New Guid("2B38D2C4-333B-4F56-A728-EDDB4CEA6FF1")
                Return "A"
            Case Else
                Return String.Empty
        End Select
    End Function

    Public Sub LoadInstances()
        ' The cell is cast back to the DataTable stored by LoadData; no selection gives no
        ' instance view.
        MTInstances = If(SelectedDefinition Is Nothing, Nothing, CType(SelectedDefinition("INSTANCES"), DataTable).DefaultView)
    End Sub

#End Region

#Region "INotifyPropertyChanged Interface"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub OnPropertyChanged(Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub
#End Region

End Class
