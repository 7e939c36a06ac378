' Backs an edit form for a single test record of the element given by ElementHistID, held as one
' DataRowView that saves itself on every field change. LoadData fills two fixed choice lists and
' the quick-select list of inspectors, then reads the record, creating a defaulted row when none
' exists. The shared m_RejectEvents flag is raised during loading and saving so that row changes
' made by the code itself do not start another save.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports DOX.Framework.Core.ModuleLayers.WI
Imports Begehung.Core.DBLayer

Public Class EPruefViewModel
    Inherits BaseViewModel
    Implements INotifyPropertyChanged
    Private Declare Function GetDesktopWindow Lib "USER32.DLL" () As IntPtr

#Region "Constructors"
    ''' <summary>
    ''' Assigns the backing fields directly, so nothing is loaded here; data appears once
    ''' ElementHistID is set or LoadData is called.
    ''' </summary>
    Public Sub New(ElementID As Guid, ElementTypeID As Integer, Element As RundgangElement)
        MyBase.New()

        m_ElementHistID = ElementID
        m_ElementTypeID = ElementTypeID
        Me.Element = Element
    End Sub
#End Region

#Region "Props"
    Private m_ElementHistID As Guid
    Public Property ElementHistID As Guid
        Get
            Return m_ElementHistID
        End Get
        Set(value As Guid)
            m_ElementHistID = value
            ' Reloads before notifying, so bindings that react to the change already see the new
            ' record.
            LoadData()
            OnPropertyChanged(NameOf(ElementHistID))
        End Set
    End Property

    Private m_ElementTypeID As Integer
    Public Property ElementTypeID As Integer
        Get
            Return m_ElementTypeID
        End Get
        Set(value As Integer)
            m_ElementTypeID = value
            OnPropertyChanged(NameOf(ElementTypeID))
        End Set
    End Property

    Public Property Element As RundgangElement

#Region "Citect Prüfung"

    ''' <summary>
    ''' Declared WithEvents so that field edits made through this row view reach
    ''' EPruefData_PropertyChanged and are saved at once.
    ''' </summary>
    Private WithEvents m_EPruefData As DataRowView
    Public Property EPruefData As DataRowView
        Get
            Return m_EPruefData
        End Get
        Set(value As DataRowView)
            m_EPruefData = value
            OnPropertyChanged(NameOf(EPruefData))
        End Set
    End Property


    Private m_PrueferQuickSelected As DataRowView
    Private m_PrueferQuickSelect As DataView
    Public Property PrueferQuickSelect As DataView
        Get
            Return m_PrueferQuickSelect
        End Get
        Set(value As DataView)
            m_PrueferQuickSelect = value
            OnPropertyChanged(NameOf(PrueferQuickSelect))
        End Set
    End Property

    Public Property PruefArt As Object
        Get
            Return m_PruefArt
        End Get
        Set(value As Object)
            m_PruefArt = value
            OnPropertyChanged(NameOf(PruefArt))
        End Set
    End Property
    Private m_PruefArt As Object

    Public Property PruefGrund As Object
        Get
            Return m_PruefGrund
        End Get
        Set(value As Object)
            m_PruefGrund = value
            OnPropertyChanged(NameOf(PruefGrund))
        End Set
    End Property
    Private m_PruefGrund As Object

#End Region

#End Region

#Region "Private Decls"
    Private m_RejectEvents As Boolean
#End Region

#Region "Functions"
    Public Sub LoadData()
        ' Suppresses autosave while the lists and the record are loaded and a default row may be
        ' filled in.
        m_RejectEvents = True
        GetCmbData()
        GetQuickPruefer()
        Dim table = SelectEPruefData(DataSource, ElementHistID)
        If table IsNot Nothing Then
            ' With no stored record, a new row is prepared with the current time, Elektrisch and
            ' Betrieb, and every Boolean column still DBNull is set to False so check boxes bind
            ' to a real value; the row is only added to the table here and is written by OnSave
            ' after the first edit.
            If (table.Rows.Count = 0) Then
                Dim row = table.NewRow()
                row("PRUEF_DAT") = Now
                row("PRUEF_ART") = GePruefArt.Elektrisch
                row("PRUEF_GRUND") = GePruefGrund.Betrieb
                For Each col As DataColumn In table.Columns
                    If col.DataType Is GetType(Boolean) AndAlso IsDBNull(row(col)) Then
                        row(col) = False
                    End If
                Next
                table.Rows.Add(row)
            End If
            ' Only the first row of the default view is edited; if the query returned Nothing, the
            ' previous EPruefData stays in place.
            EPruefData = table.DefaultView(0)
        End If
        m_RejectEvents = False
    End Sub

    Private Sub GetCmbData()
        ' Anonymous Name/Value pairs for combo boxes, with Value holding the enum as Integer;
        ' labels differ from enum names, e.g. Wiederkehrend is Betrieb.
        PruefArt = {New With {.Name = "Elektrisch", .Value = CInt(GePruefArt.Elektrisch)}, New With {.Name = "Mechanisch", .Value = CInt(GePruefArt.Mechanisch)}}
        PruefGrund = {New With {.Name = "Eingangsprüfung", .Value = CInt(GePruefGrund.Anlage)}, New With {.Name = "Instandsetzung", .Value = CInt(GePruefGrund.Instandsetzung)}, New With {.Name = "Wiederkehrend", .Value = CInt(GePruefGrund.Betrieb)}}
    End Sub

    Private Sub GetQuickPruefer()
        ' A Nothing result clears the list rather than keeping the previous one.
        Dim table = SelectEPruefQuickPruefer(DataSource)
        If table IsNot Nothing Then
            PrueferQuickSelect = table.DefaultView
        Else
            PrueferQuickSelect = Nothing
        End If
    End Sub

    Private Sub OnSave(param As Object)
        ' Events stay suppressed while saving so row changes during the save do not start another
        ' save; Finally clears the flag even if SaveEPruef throws, in which case RaiseElementSaved
        ' is skipped.
        m_RejectEvents = True
        Try
            SaveEPruef(DataSource, EPruefData.Row, ElementHistID)

            RaiseElementSaved()
        Finally
            m_RejectEvents = False
        End Try

    End Sub

#End Region

#Region "INotifyPropertyChanged Interface"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub OnPropertyChanged(Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub
#End Region

#Region "Events"
    Private Sub EPruefData_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles m_EPruefData.PropertyChanged
        ' Each field change outside LoadData and OnSave saves the whole row immediately.
        If Not m_RejectEvents Then OnSave(Nothing)
    End Sub

#End Region

End Class
