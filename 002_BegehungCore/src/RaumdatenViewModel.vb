' Presents one room-data row, plus the window and door lists of the same room, for the element
' history ID chosen within a fixed section. Setting ElementHistID reloads everything through
' LoadData. After that, any edit to the bound row is saved at once through the row view's
' PropertyChanged handler. The m_RejectEvents flag is raised during construction, loading and
' saving so that changes made by the code itself do not trigger that automatic save.
Imports System.Data
Imports System.ComponentModel

Partial Public Class RaumdatenViewModel
   Inherits BaseViewModel
   Implements INotifyPropertyChanged
   Private m_AbschnittID As Guid
   Private m_ElementHistID As Guid
   Private m_RejectEvents As Boolean
   ''' <summary>
   ''' WithEvents rebinds the PropertyChanged handler to whichever row view the Raumdaten setter
   ''' stores, so assigning Nothing also detaches it.
   ''' </summary>
   Private WithEvents m_Raumdaten As DataRowView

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

   Public Property Raumdaten As DataRowView
      Get
         Return m_Raumdaten
      End Get
      Set(value As DataRowView)
         m_Raumdaten = Value
         OnPropertyChanged("Raumdaten")
      End Set
   End Property

   Private m_Fenster As DataView
   Public Property Fenster As DataView
      Get
         Return m_Fenster
      End Get
      Set(value As DataView)
         m_Fenster = Value
         OnPropertyChanged("Fenster")
      End Set
   End Property

   Private m_Tueren As DataView
   Public Property Tueren As DataView
      Get
         Return m_Tueren
      End Get
      Set(value As DataView)
         m_Tueren = Value
         OnPropertyChanged("Tueren")
      End Set
   End Property

   Public Property FileName As String

   Private m_IsDirty As Boolean = False
   Private m_Arten As DataView
   Public Property Arten As DataView
      Get
         Return m_Arten
      End Get
      Set(value As DataView)
         m_Arten = value
         OnPropertyChanged("Arten")
      End Set
   End Property

   Public Sub New(AbschnittID As Guid, FileName As String)
      m_RejectEvents = True
      m_AbschnittID = AbschnittID
      Me.FileName = FileName

      LoadComboData(FileName)
      m_RejectEvents = False
   End Sub

   Private Sub LoadComboData(Filename As String)
   End Sub

   Public Sub LoadData()
      m_RejectEvents = True

      ' Nothing on a Guid is Guid.Empty, so both IDs must be non-empty. Otherwise the current data
      ' stays as it is.
      If ElementHistID <> Guid.Empty AndAlso m_AbschnittID <> Nothing Then
         Dim dt As DataTable = DBLayer.SelectRaumdatenByElementID(DBLayer.DataSource, m_AbschnittID, ElementHistID)
         If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            ' A row without an ID has no stored record yet. Its Boolean columns get False instead
            ' of DBNull, and AcceptChanges keeps these defaults from counting as edits.
            If IsDBNull(dt.Rows(0)("ID")) Then
               For Each col As DataColumn In dt.Columns
                  If col.DataType = GetType(Boolean) Then dt.Rows(0)(col) = False
               Next
               dt.AcceptChanges()
            End If
            ' Only the first returned row is bound.
            Raumdaten = dt.DefaultView(0)
         Else
            Raumdaten = Nothing
         End If

         ' The window and door lists are looked up through the room ID, independently of whether a
         ' room-data row was found.
         Dim RaumID As String = DBLayer.SelectRaumID(DBLayer.DataSource, ElementHistID)
         Fenster = DBLayer.SelectFenster(DBLayer.DataSource, RaumID).DefaultView
         Tueren = DBLayer.SelectTueren(DBLayer.DataSource, RaumID).DefaultView

         m_IsDirty = False
         RaiseCanExecuteChanged()
      End If
      m_RejectEvents = False

   End Sub

   ''' <summary>
   ''' Events stay rejected while saving so that AcceptChanges cannot re-enter this method. Finally
   ''' clears the flag even when the save throws.
   ''' </summary>
   Private Sub OnSave(param As Object)
      m_RejectEvents = True
      Try
         DBLayer.SaveRaumdaten(DBLayer.DataSource, Raumdaten.Row)
         Raumdaten.Row.AcceptChanges()
         m_IsDirty = False
         RaiseElementSaved()
      Finally
         m_RejectEvents = False
      End Try
   End Sub

   Private m_CommandBewertet As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object) = New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnBewertet, AddressOf OnCanBewertet)
   Public ReadOnly Property CommandBewertet As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
      Get
         Return m_CommandBewertet
      End Get
   End Property

   Private Sub OnBewertet(param As Object)
      If Raumdaten Is Nothing Then Return
      ' Stamping the current time changes the row, which goes through the PropertyChanged handler
      ' and so is saved immediately.
      Raumdaten.Row("Bewertet") = Now
   End Sub

   Private Function OnCanBewertet(param As Object) As Boolean
      Return Raumdaten IsNot Nothing
   End Function

   ''' <summary>
   ''' Only the Bewertet command depends on state here, so its availability follows whether
   ''' Raumdaten is set.
   ''' </summary>
   Private Sub RaiseCanExecuteChanged()
      m_CommandBewertet.RaiseCanExecuteChanged()
   End Sub

   Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
   Private Sub OnPropertyChanged(Name As String)
      RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(Name))
   End Sub

   Private Sub m_Raumdaten_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles m_Raumdaten.PropertyChanged
      If Not m_RejectEvents Then OnSave(Nothing)
   End Sub
End Class
