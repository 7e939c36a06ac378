' Manages the list of activities recorded for one element history ID within a section, along with
' the lookup lists that fill its choice fields. The lookups are loaded once in the constructor.
' LoadData fetches the activity table and attaches row handlers to it, so that any row change
' saves every added or modified row. A row being deleted is first flagged IsDeleted.
' m_RejectEvents suppresses these handlers while the code itself loads or writes rows.
Imports System.Data
Imports System.ComponentModel

Partial Public Class TaetigkeitenViewModel
   Inherits BaseViewModel
   Implements INotifyPropertyChanged
   Private m_AbschnittID As Guid
   Private m_ElementHistID As Guid
   Private m_RejectEvents As Boolean

   Public Property ElementHistID As Guid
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

   Private WithEvents m_TaetigkeitenListe As DataView
   Public Property TaetigkeitenListe As DataView
      Get
         Return m_TaetigkeitenListe
      End Get
      Set(value As DataView)
         m_TaetigkeitenListe = value
         OnPropertyChanged("TaetigkeitenListe")
      End Set
   End Property

   Private m_Taetigkeiten As DataView
   Public Property Taetigkeiten As DataView
      Get
         Return m_Taetigkeiten
      End Get
      Set(value As DataView)
         m_Taetigkeiten = value
         OnPropertyChanged("Taetigkeiten")
      End Set
   End Property

   Private m_Haeufigkeiten As DataView
   Public Property Haeufigkeiten As DataView
      Get
         Return m_Haeufigkeiten
      End Get
      Set(value As DataView)
         m_Haeufigkeiten = value
         OnPropertyChanged("Haeufigkeiten")
      End Set
   End Property

   Private m_Dauern As DataView
   Public Property Dauern As DataView
      Get
         Return m_Dauern
      End Get
      Set(value As DataView)
         m_Dauern = value
         OnPropertyChanged("Dauern")
      End Set
   End Property

   Private m_FromDate As Date
   Public Property FromDate As Date
      Get
         Return m_FromDate
      End Get
      Set(value As Date)
         m_FromDate = value
         OnPropertyChanged("FromDate")
      End Set
   End Property

   Private m_ToDate As Date
   Public Property ToDate As Date
      Get
         Return m_ToDate
      End Get
      Set(value As Date)
         m_ToDate = value
         OnPropertyChanged("ToDate")
      End Set
   End Property

   Public Property FileName As String

   Public Sub New(AbschnittID As Guid, FileName As String)
      m_RejectEvents = True
      m_AbschnittID = AbschnittID
      Me.FileName = FileName
      LoadComboData()
      m_RejectEvents = False
   End Sub

   Private Sub LoadComboData()
      ' The activity, frequency and duration lists are all read from the same lookup source under
      ' the same group. The "*" argument is passed through unchanged.
      Taetigkeiten = DBLayer.SelectLookupValues(DBLayer.DataSource, "Begehung", "Taetigkeiten", "*").DefaultView
      Haeufigkeiten = DBLayer.SelectLookupValues(DBLayer.DataSource, "Begehung", "Haeufigkeiten", "*").DefaultView
      Dauern = DBLayer.SelectLookupValues(DBLayer.DataSource, "Begehung", "Dauern", "*").DefaultView
   End Sub

   Public Sub LoadData()
      m_RejectEvents = True
      Dim dt As DataTable = DBLayer.SelectTaetigkeiten(DBLayer.DataSource, m_AbschnittID, ElementHistID)
      ' Each load attaches the handlers to the newly fetched table only.
      AddHandler dt.RowChanged, AddressOf OnTaetigkeitRowChanged
      AddHandler dt.RowDeleting, AddressOf OnTaetigkeitRowDeleting
      TaetigkeitenListe = dt.DefaultView

      m_RejectEvents = False
   End Sub

   Private Sub OnSave(param As Object)
      m_RejectEvents = True
      Try
         ' A separate view filtered by row state picks just the unsaved rows. For example, with
         ' five rows of which one is new and one edited, only those two are written. Rows that are
         ' still unchanged are skipped.
         For Each v As DataRowView In New DataView(TaetigkeitenListe.Table, "", "", DataViewRowState.Added Or DataViewRowState.ModifiedCurrent)
            v("RG_EL_HIST_ID") = ElementHistID
            v("RG_ABSCHN_ID") = m_AbschnittID
            ' The key returned by the save is written back, so a new row carries its stored ID.
            v("ID") = DBLayer.SaveTaetigkeit(DBLayer.DataSource, v.Row)
         Next
         ' Marking every row unchanged means the next save only picks up later edits.
         TaetigkeitenListe.Table.AcceptChanges()
         RaiseElementSaved()
      Finally
         m_RejectEvents = False
      End Try
   End Sub

   Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

   Private Sub OnPropertyChanged(Name As String)
      RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(Name))
   End Sub

   Private Sub RaiseCanExecuteChanged()
   End Sub

   Private Sub OnTaetigkeitRowChanged(sender As Object, e As DataRowChangeEventArgs)
      If Not m_RejectEvents Then OnSave(Nothing)
   End Sub

   Private Sub OnTaetigkeitRowDeleting(sender As Object, e As DataRowChangeEventArgs)
      If Not m_RejectEvents Then
         ' Setting the flag is itself a row change, so it raises RowChanged and reaches OnSave,
         ' which stores the flag.
         e.Row.Item("IsDeleted") = True
      End If

   End Sub

End Class
