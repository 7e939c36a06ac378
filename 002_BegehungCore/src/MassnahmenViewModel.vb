' Loads the measures for one section and element history into a DataView and shows them one at a
' time through a 1-based index that next/prev/new/delete commands move. Any edit a bound control
' makes to a row raises the table's RowChanged event, and OnMassnahmeRowChanged answers it by
' writing every added or modified row to the database at once. The flag m_RejectEvents stops that
' save while data loads and while OnSave itself writes key columns back into rows. ElementHistID
' must be set to load the list, because setting it calls LoadData. LoadComboData runs first, in
' the constructor, because LoadData's status filter reads the Stati lookup.
Imports System.ComponentModel
Imports Microsoft.Practices.Prism.Commands
Imports XMLStructure
Imports TORTERIO.BLL

Public Class MassnahmenViewModel
    Inherits BaseViewModel
    Implements INotifyPropertyChanged

    Private m_AbschnittID As Guid
    Private m_ElementHistID As Guid
    ''' <summary>
    ''' Starts True so no RowChanged save can run before the constructor has loaded the lookup data.
    ''' </summary>
    Private m_RejectEvents As Boolean = True

    Private WithEvents m_Massnahmen As DataView


    Private m_Prioritaeten As DataView
    Private m_Stati As DataView
    Private m_Typen As DataView
    ''' <summary>
    ''' Maps each person number to its display text, filled by LoadComboData.
    ''' </summary>
    Private m_Personen As Dictionary(Of String, String)

    Private m_MassnahmeDaten As DataRowView
    ''' <summary>
    ''' 1-based position in Massnahmen, where 0 means no measure is selected.
    ''' </summary>
    Private m_ActualMassnahmeIndex As Integer
    ''' <summary>
    ''' Kept by hand rather than read from Massnahmen.Count, so OnNew and OnDelete must adjust it
    ''' themselves.
    ''' </summary>
    Private m_MassnahmeCount As Integer

    Private m_ExcludeId As String = String.Empty
    Private m_RefId As String = String.Empty

    Private m_CommandNext As New DelegateCommand(Of Object)(AddressOf OnNext, AddressOf OnCanNext)
    Private m_CommandPrev As New DelegateCommand(Of Object)(AddressOf OnPrev, AddressOf OnCanPrev)
    Private m_CommandNew As New DelegateCommand(Of Object)(AddressOf OnNew, AddressOf OnCanNew)
    Private m_CommandDelete As New DelegateCommand(Of Object)(AddressOf OnDelete, AddressOf OnCanDelete)
    Private m_CommandErsatzMassnahme As New DelegateCommand(Of Object)(AddressOf OnErsatzMassnahme, AddressOf OnCanErsatzMassnahme)

    Public Property ElementHistID() As Guid
        Get
            Return m_ElementHistID
        End Get
        Set(ByVal value As Guid)
            m_ElementHistID = value
            ' Changing the element reloads the list and moves to its first or referenced measure,
            ' so command states are refreshed after the load.
            LoadData()
            RaiseCanExecuteChanged()
            OnPropertyChanged("ElementHistID")
        End Set
    End Property

    Public Property Massnahmen() As DataView
        Get
            Return m_Massnahmen
        End Get
        Set(ByVal value As DataView)
            m_Massnahmen = value
            OnPropertyChanged("Massnahmen")
        End Set
    End Property

    Public Property Prioritaeten() As DataView
        Get
            Return m_Prioritaeten
        End Get
        Set(ByVal value As DataView)
            m_Prioritaeten = value
            OnPropertyChanged("Prioritaeten")
        End Set
    End Property

    Public Property Stati() As DataView
        Get
            Return m_Stati
        End Get
        Set(ByVal value As DataView)
            m_Stati = value
            OnPropertyChanged("Stati")
        End Set
    End Property

    Public Property Typen() As DataView
        Get
            Return m_Typen
        End Get
        Set(ByVal value As DataView)
            m_Typen = value
            OnPropertyChanged("Typen")
        End Set
    End Property

    Public Property Personen() As Dictionary(Of String, String)
        Get
            Return m_Personen
        End Get
        Set(ByVal value As Dictionary(Of String, String))
            m_Personen = value
            OnPropertyChanged("Personen")
        End Set
    End Property


    Public Property MassnahmeDaten() As DataRowView
        Get
            Return m_MassnahmeDaten
        End Get
        Set(ByVal value As DataRowView)
            m_MassnahmeDaten = value
            OnPropertyChanged("MassnahmeDaten")
        End Set
    End Property

    Public Property ActualMassnahmeIndex() As Integer
        Get
            Return m_ActualMassnahmeIndex
        End Get
        Set(ByVal value As Integer)
            m_ActualMassnahmeIndex = value
            ' Only an index from 1 to MassnahmeCount selects a row, because the view is read
            ' 0-based: with 3 measures, index 3 shows Massnahmen(2), while 0 or 4 clears
            ' MassnahmeDaten. The row is read again even when the index value has not changed.
            If value <= MassnahmeCount AndAlso value > 0 Then
                MassnahmeDaten = Massnahmen(m_ActualMassnahmeIndex - 1)
            Else
                MassnahmeDaten = Nothing
            End If
            OnPropertyChanged("ActualMassnahmeIndex")
        End Set
    End Property

    Public Property MassnahmeCount() As Integer
        Get
            Return m_MassnahmeCount
        End Get
        Set(ByVal value As Integer)
            m_MassnahmeCount = value
            OnPropertyChanged("MassnahmeCount")
        End Set
    End Property
    Public Property ExcludeId() As String
        Get
            Return m_ExcludeId
        End Get
        Set(ByVal value As String)
            m_ExcludeId = value
        End Set
    End Property
    Public Property RefId() As String
        Get
            Return m_RefId
        End Get
        Set(ByVal value As String)
            m_RefId = value
        End Set
    End Property

    Public Property FileName() As String

    Public Sub New(AbschnittID As Guid, FileName As String)
        Me.m_AbschnittID = AbschnittID
        Me.FileName = FileName
        If FileName <> String.Empty Then
        End If
        LoadComboData()
        m_RejectEvents = False
    End Sub

    ''' <summary>
    ''' the excludeID gives the name of the Thesaurus entry to be excluded.
    ''' (at the moment of this comment it is '3'= zurückgestellt)
    ''' </summary>
    ''' <param name="AbschnittID"></param>
    ''' <param name="FileName"></param>
    ''' <param name="excludeId"></param>
    ''' <param name="RefId">LIst of MAnaÃhmen will sotred by time and you will see the massnahme with this RefId on top</param>
    ''' <remarks></remarks>
    Public Sub New(AbschnittID As Guid, FileName As String, excludeId As String, RefId As String)
        Me.m_AbschnittID = AbschnittID
        Me.FileName = FileName
        Me.ExcludeId = excludeId
        Me.RefId = RefId
        LoadComboData()
        m_RejectEvents = False
    End Sub


    Private Sub LoadComboData()
        Prioritaeten = DBLayer.SelectLookupValues(DBLayer.DataSource, "Begehung", "Prioritaeten", "*").DefaultView
        Stati = DBLayer.SelectLookupValues(DBLayer.DataSource, "Begehung", "Stati", "*").DefaultView
        Typen = DBLayer.SelectLookupValues(DBLayer.DataSource, "Begehung", "Typen", "*").DefaultView

        Dim personenDict As New Dictionary(Of String, String)
        ' Each row may list several persons at once, with their numbers and their names in
        ' separate joined columns.
        Dim personenTable As DataTable = DBLayer.SelectRundgangPersonenByAbschnittID(DBLayer.DataSource, Me.m_AbschnittID)

        For Each dr As DataRow In personenTable.Rows
            Dim index As Integer = 0
            ' Numbers are split on ';' and names on ';' after " , " is replaced, and the two are
            ' paired by position. PNR "12;34" with IDENT "A , B" gives 12→A and 34→B. If a number
            ' appears in more than one row, the first name found for it is kept.
            Dim arr() As String = dr("PERSON_PNR").ToString.Split(";".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
            For Each pl As String In arr
                If Not personenDict.ContainsKey(pl) Then
                    personenDict.Add(pl, Replace(dr("PERSON_IDENT").ToString, " , ", ";").Split(";".ToCharArray)(index))
                End If
                index += 1
            Next
        Next
        Personen = personenDict
    End Sub
    Public Sub LoadData()
        ' Blocks saving while the table is built and converted and while the first row is selected
        ' or a blank one is added.
        m_RejectEvents = True
        Dim dt As DataTable = DBLayer.SelectMassnahmen(DBLayer.DataSource, m_AbschnittID, ElementHistID, ExcludeId)
        ' The date columns arrive as text. They are renamed and replaced by DateTime columns of
        ' the same name, so bound controls get real dates.
        dt.Columns("ddat").ColumnName = "ddat_old"
        dt.Columns("edat").ColumnName = "edat_old"
        dt.Columns.Add("ddat", GetType(DateTime))
        dt.Columns.Add("edat", GetType(DateTime))
        For Each dr As DataRow In dt.Rows
            ' Only 14-character values are converted. A value that FromX14Date rejects leaves the
            ' new column DBNull and does not stop the load.
            If Not IsDBNull(dr("ddat_old")) AndAlso dr("ddat_old").ToString.Trim.Length = 14 Then
                Try
                    dr("ddat") = FMCommon.FromX14Date(dr("ddat_old").ToString)
                Catch ex As Exception

                End Try
            End If
            If Not IsDBNull(dr("edat_old")) AndAlso dr("edat_old").ToString.Trim.Length = 14 Then
                Try
                    dr("edat") = FMCommon.FromX14Date(dr("edat_old").ToString)
                Catch ex As Exception

                End Try
            End If
        Next
        ' Commits the date conversion so those rows are not marked modified and picked up by the
        ' next OnSave.
        dt.AcceptChanges()
        ' The handler is attached only after the table is prepared, so later user edits reach
        ' OnSave.
        AddHandler dt.RowChanged, AddressOf OnMassnahmeRowChanged
        ' With an ExcludeId, measures whose status has the lookup NAME '3' are filtered out of the
        ' view. A measure without a status, such as the blank row below, stays in it.
        If ExcludeId <> String.Empty Then
            Dim dra() As DataRow = Stati.Table.Select("NAME = '3'")
            If dra.Length > 0 Then
                Dim Zurueckgestellt As Guid = CType(dra(0).Item("ID"), Guid)
                ' The filter compares the status ID Guid as text and lets rows with no status
                ' through.
                Massnahmen = New DataView(dt, "STATUS IS NULL OR STATUS <> '" & Zurueckgestellt.ToString & "'", String.Empty, DataViewRowState.CurrentRows)
            End If
        Else
            Massnahmen = dt.DefaultView
        End If
        MassnahmeCount = Massnahmen.Count
        ' Points at the first measure before the optional RefId search runs.
        ActualMassnahmeIndex = If(MassnahmeCount > 0, 1, 0)
        If MassnahmeCount = 0 Then
            ' An empty list gets one blank measure. With m_RejectEvents still True, that row is
            ' not saved yet, and MassnahmeCount becomes 1.
            OnNew(Nothing)

        End If
        If RefId <> String.Empty AndAlso MassnahmeCount > 0 Then
            For i As Integer = 0 To MassnahmeCount - 1
                ' Selects the measure whose ID matches RefId. If none matches, the index set above
                ' (1) stays.
                If Massnahmen(i).Item("ID").ToString = RefId Then
                    ActualMassnahmeIndex = i + 1
                    Exit For
                End If
            Next
        Else
            ActualMassnahmeIndex = If(MassnahmeCount > 0, 1, 0)
        End If
        m_RejectEvents = False
    End Sub

    Private Sub OnSave(ByVal param As Object)
        ' The assignments to the rows below would raise RowChanged again. The flag keeps OnSave
        ' from calling itself, and Finally clears it even when a save throws.
        m_RejectEvents = True
        Try
            ' Only rows that are added or modified are saved, and deleted rows are left out.
            Dim ChangedRowsView As New DataView(Massnahmen.Table, "", "", DataViewRowState.Added Or DataViewRowState.ModifiedCurrent)
            For Each drv As DataRowView In ChangedRowsView
                drv.Item("RG_EL_HIST_ID") = ElementHistID
                drv.Item("RG_ABSCHN_ID") = m_AbschnittID

                If IsDBNull(drv.Item("Status")) Then
                    ' A measure saved without a status gets the first status of the lookup view.
                    drv.Item("Status") = Stati(0).Item("ID")
                End If

                ' The ID returned by the database is written back into the row, so a new row keeps
                ' its key for later saves.
                drv.Item("ID") = DBLayer.SaveMassnahme(DBLayer.DataSource, drv.Row)
            Next
            ' Marks the rows as unchanged so the next edit saves only what changed since.
            Massnahmen.Table.AcceptChanges()
            RaiseElementSaved()
        Finally
            m_RejectEvents = False
        End Try
    End Sub

    ''' <summary>
    ''' Next Command
    ''' </summary>
    ''' <remarks></remarks>

    Public ReadOnly Property CommandNext() As DelegateCommand(Of Object)
        Get
            Return Me.m_CommandNext
        End Get
    End Property

    Private Sub OnNext(ByVal param As Object)
        ' The setter loads the new row, and the command states are then refreshed so next/prev
        ' enable correctly at the ends.
        ActualMassnahmeIndex += 1
        RaiseCanExecuteChanged()
    End Sub

    Private Function OnCanNext(ByVal param As Object) As Boolean
        ' With 3 measures, next is enabled at indices 1 and 2 only.
        Return ActualMassnahmeIndex < MassnahmeCount
    End Function

    ''' <summary>
    ''' Prev Command
    ''' </summary>
    ''' <remarks></remarks>

    Public ReadOnly Property CommandPrev() As DelegateCommand(Of Object)
        Get
            Return Me.m_CommandPrev
        End Get
    End Property

    Private Sub OnPrev(ByVal param As Object)
        ActualMassnahmeIndex -= 1
        RaiseCanExecuteChanged()
    End Sub

    Private Function OnCanPrev(ByVal param As Object) As Boolean
        Return ActualMassnahmeIndex > 1
    End Function

    ''' <summary>
    ''' New Command
    ''' </summary>
    ''' <remarks></remarks>


    Public ReadOnly Property CommandNew() As DelegateCommand(Of Object)
        Get
            Return Me.m_CommandNew
        End Get
    End Property

    Private Sub OnNew(ByVal param As Object)
        Dim dr As DataRow = Massnahmen.Table.NewRow
        ' When the command is used, m_RejectEvents is False, so adding the row raises RowChanged
        ' and OnSave stores the blank measure right away with the default status. The view has to
        ' show the new row as its last entry, because the index is set to the new count.
        Massnahmen.Table.Rows.Add(dr)
        Massnahmen.Table.AcceptChanges()
        MassnahmeCount += 1
        ActualMassnahmeIndex = MassnahmeCount
        RaiseCanExecuteChanged()
    End Sub

    Private Function OnCanNew(ByVal param As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Delete Command
    ''' </summary>
    ''' <remarks></remarks>

    Public ReadOnly Property CommandDelete() As DelegateCommand(Of Object)
        Get
            Return Me.m_CommandDelete
        End Get
    End Property

    Private Sub OnDelete(ByVal param As Object)
        If MsgBox("Soll die Massnahme wirklich gelöscht werden?", CType(MsgBoxStyle.Question + MsgBoxStyle.YesNo, MsgBoxStyle), "Massnahme löschen...") = MsgBoxResult.Yes Then
            ' Setting the status raises RowChanged, so OnSave writes the row with an empty status
            ' Guid before it is deleted from the local table.
            MassnahmeDaten.Item("Status") = Guid.Empty
            MassnahmeDaten.Delete()
            ' AcceptChanges removes the deleted row from the table, so the positions in the view
            ' close up.
            Massnahmen.Table.AcceptChanges()
            MassnahmeCount -= 1
            ' Stays on position 1 and otherwise steps back one. Deleting the 3rd of 3 leaves index
            ' 2, and deleting the 1st shows the former 2nd. The setter reloads MassnahmeDaten even
            ' when it assigns the same value again.
            If ActualMassnahmeIndex = 1 Then
                ActualMassnahmeIndex = 1
            Else
                ActualMassnahmeIndex -= 1
            End If
        End If
        RaiseCanExecuteChanged()
    End Sub

    Private Function OnCanDelete(ByVal param As Object) As Boolean
        Return MassnahmeDaten IsNot Nothing
    End Function

    ''' <summary>
    ''' Commands have their can-execute state checked again only when this is called, so every
    ''' change to the index or the count must be followed by it.
    ''' </summary>
    Private Sub RaiseCanExecuteChanged()
        CommandNext.RaiseCanExecuteChanged()
        CommandPrev.RaiseCanExecuteChanged()
        CommandNew.RaiseCanExecuteChanged()
        CommandDelete.RaiseCanExecuteChanged()
        CommandErsatzMassnahme.RaiseCanExecuteChanged()
    End Sub

    ''' <summary>
    ''' ErsatzMassnahme Command
    ''' </summary>
    ''' <remarks></remarks>

    Public ReadOnly Property CommandErsatzMassnahme() As DelegateCommand(Of Object)
        Get
            Return Me.m_CommandErsatzMassnahme
        End Get
    End Property

    Private Sub OnErsatzMassnahme(ByVal param As Object)
        ' The dialog gets this view model passed in as well as the section ID.
        Dim vm As New MassnahmenErsatzViewModel(m_AbschnittID, Me)
        Dim wnd As New ucMassnahmenErsatz With {.DataContext = vm}
        wnd.ShowDialog()
    End Sub

    Private Function OnCanErsatzMassnahme(ByVal param As Object) As Boolean
        ' Enabled only when ExcludeId still holds String.Empty (compared by reference) and there
        ' is more than one measure.
        If Me.ExcludeId Is String.Empty AndAlso MassnahmeCount > 1 Then
            Return True
        End If
        Return False
    End Function

#Region "INOTIFYPROPERTYCHANGED IMPLEMENTATION"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub OnPropertyChanged(ByVal Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub

#End Region

#Region "DATATABLE HANDLERS"
    Private Sub OnMassnahmeRowChanged(sender As Object, e As DataRowChangeEventArgs)
        ' Only edits made outside loading and saving start a save.
        If Not m_RejectEvents Then
            OnSave(Nothing)
        End If
    End Sub
#End Region
End Class
