' Shows a selectable list of objects, properties or installations for one inspection round
' identified by m_RG_ID, and stores the checked installations as element data of that round. The
' constructor picks the list by list type. That list becomes m_ElementsTable, which the grid, the
' column generator and the OK handler all share. OK writes each newly checked HID as a numbered
' HID_n history entry. When ORIG_HID and TYPE_UID columns exist, it also writes element filter
' entries and then applies the filter as a task. Only the installation list type persists
' anything; the other list types just close.
Imports TORTERIO.Wpf.Controls
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls

Public Class RGAssignments

#Region "member variables"

    Private m_ds As TORTERIO.XMLStructure.TORTERIODataSource
    ''' <summary>
    ''' Chooses both which list LoadList builds and whether cmdOK_Click writes anything.
    ''' </summary>
    Private m_ListType As ucRGList.ListTypes
    Private m_ListName As String
    ''' <summary>
    ''' Set by LoadLiegObjList or LoadAnlagenListe and read later by the column generator and the OK
    ''' handler; it stays Nothing for any list type LoadList does not handle.
    ''' </summary>
    Private m_ElementsTable As System.Data.DataTable
    Private m_RG_ID As System.Guid

    ''' <summary>
    ''' Holds the task that ApplyFilter creates; its continuation closes the progress window and
    ''' reports the result.
    ''' </summary>
    Private m_TaskApplyFilter As TORTERIO.BLL.TaskHelper(Of Object)

#End Region

#Region "constructor"

    Public Sub New(ds As TORTERIO.XMLStructure.TORTERIODataSource, listType As ucRGList.ListTypes, listName As String, rg_id As System.Guid)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        m_ds = ds
        m_RG_ID = rg_id
        m_ListType = listType
        m_ListName = listName

        ' InitializeComponent must run first, because LoadList assigns dgElements and dvfElements.
        LoadList()

    End Sub

#End Region

#Region "Sub RGAssignments_Loaded"
    Private Sub RGAssignments_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        dgElements.FontSize = 14
    End Sub


#End Region

#Region "Sub cmdOK_Click"
    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs)
        If m_ListType = ucRGList.ListTypes.Anlagenliste Then
            Dim tblRG As System.Data.DataTable = DBLayer.SelectRundgang(m_ds, m_RG_ID)
            ' When the round is released (status FREIGEGEBEN), existing HID entries, filters and
            ' round elements are kept and only new HIDs are appended; otherwise they are deleted
            ' first.
            Dim updateMode As Boolean = False
            If tblRG IsNot Nothing AndAlso tblRG.Rows.Count > 0 Then
                If CInt(tblRG.Rows(0).Item("STATUSNUM")) = TORTERIO.Types.RGSTATI.FREIGEGEBEN Then
                    updateMode = True
                End If
            End If
            If updateMode = False Then
                DBLayer.DeleteElementDatenMulti(m_ds, m_RG_ID, "HID")
            End If

            ' Without ORIG_HID and TYPE_UID no element filter can be written. In that case the
            ' else branch only stores the new HID entries, numbered on from the highest HID_n.
            If m_ElementsTable.Columns.Contains("ORIG_HID") AndAlso
               m_ElementsTable.Columns.Contains("TYPE_UID") Then
                Dim RGElements = (From dr As System.Data.DataRow In m_ElementsTable.Rows
                                  Where dr("IsChecked") = True
                                  Select New With {
                      .HID = dr("HID").ToString,
                      .ORIG_HID = dr("ORIG_HID").ToString,
                      .TYPE_UID = dr("TYPE_UID").ToString}).Distinct()

                If updateMode = False Then
                    DBLayer.DeleteRGElementFilterDOXFromRG(m_ds, m_RG_ID)
                End If

                Dim ElNr As Integer = 0
                Dim ElDatenTable = DBLayer.SelectElementDatenHistorieByElementId(m_ds, m_RG_ID)
                If ElDatenTable IsNot Nothing AndAlso ElDatenTable.Rows.Count > 0 Then
                    ' Numbering continues after the highest stored suffix, e.g. HID_0 and HID_3
                    ' give ElNr 4; since the maximum is taken, the string sort order does not
                    ' matter.
                    Dim hidRows = ElDatenTable.Select("EL_DATEN_NAME like 'HID_%'", "EL_DATEN_NAME")
                    If hidRows IsNot Nothing AndAlso hidRows.Length > 0 Then
                        For Each hidRow In hidRows
                            ' CInt fails on a name after HID_ that is not a number.
                            Dim rgElNr As Integer = CInt(hidRow("EL_DATEN_NAME").ToString.Replace("HID_", ""))
                            If rgElNr + 1 > ElNr Then
                                ElNr = rgElNr + 1
                            End If
                        Next
                    End If
                End If

                For Each el In RGElements
                    ' A HID already stored as a value is skipped, so saving twice adds nothing;
                    ' single quotes are doubled to keep the DataTable filter expression valid.
                    Dim foundRequest() As System.Data.DataRow = ElDatenTable.Select($"EL_DATEN_WERT = '{el.HID.Replace("'", "''")}'")
                    If foundRequest Is Nothing OrElse foundRequest.Length = 0 Then
                        DBLayer.InsertElementHistData(m_ds, m_RG_ID, "HID_" & ElNr, "HID", el.HID, m_RG_ID)
                        ' The TYPE_UID text is parsed with New Guid, which throws on a malformed
                        ' value before further rows are written.
                        DBLayer.InsertRGElementFilterDOX(m_ds, m_RG_ID, el.ORIG_HID, New Guid(el.TYPE_UID), False)
                        ' The counter advances only on insert, so suffixes stay contiguous, e.g.
                        ' 4, 5, 6 for three new HIDs.
                        ElNr = ElNr + 1
                    End If
                Next

                If updateMode = False Then
                    'nur, wenn nicht freigegeben wird benötigt, dass die Elemente gelöscht werden
                    'ein Rundgang wird nach der Freigabe auch auf nicht mehr vorhandene Elemete geprüft.
                    DBLayer.DeleteRGElemente(m_ds, m_RG_ID)
                End If
                ' Starts the filter application after all inserts and deletions, so it sees the
                ' final set of filter entries.
                ApplyFilter()

            Else
                ' Distinct on plain strings removes rows with the same HID, so each HID is written
                ' once.
                Dim RGElements = (From dr As System.Data.DataRow In m_ElementsTable.Rows
                                  Where dr("IsChecked") = True
                                  Select HID = dr("HID").ToString).Distinct()

                Dim ElNr As Integer = 0
                Dim ElDatenTable = DBLayer.SelectElementDatenHistorieByElementId(m_ds, m_RG_ID)
                If ElDatenTable IsNot Nothing Then
                    For Each hidRow In ElDatenTable.Select("EL_DATEN_NAME like 'HID_%'")
                        ' Same numbering as above; with no HID_ rows ElNr stays 0, and HID_2 alone
                        ' gives 3.
                        ElNr = Math.Max(ElNr, CInt(hidRow("EL_DATEN_NAME").ToString.Replace("HID_", "")) + 1)
                    Next
                End If
                For Each el In RGElements
                    ' Unlike the other branch, a missing history table is tolerated and every
                    ' checked HID is inserted.
                    If ElDatenTable IsNot Nothing AndAlso ElDatenTable.Select($"EL_DATEN_WERT = '{el.Replace("'", "''")}'").Length > 0 Then
                        Continue For
                    End If

                    DBLayer.InsertElementHistData(m_ds, m_RG_ID, "HID_" & ElNr, "HID", el, m_RG_ID)
                    ElNr = ElNr + 1

                Next
            End If
        End If
        ' Closes right after ApplyFilter returns, without waiting for the task; the result appears
        ' later as a message box.
        Me.Close()
    End Sub
#End Region

#Region "ApplyFilter"
    ''' <summary>
    ''' Element Filter werden auf die Elemente angewendet 
    ''' </summary>
    Private Sub ApplyFilter()
        Try
            ' The progress window is closed in the continuation whether or not the work failed.
            Dim progress = TORTERIO.WProgress.ShowProgress("Element werden übernommen.")

            ' The first lambda does the work; the second gets the finished task and reports the
            ' outcome.
            Me.m_TaskApplyFilter = TORTERIO.BLL.TaskHelper(Of Object).Create(
                                    Function([token] As CancellationToken)
                                        DBLayer.ApplyElementFilter(m_ds, m_RG_ID)
                                        Return Nothing
                                    End Function,
                                    Function([task] As Task(Of Object))
                                        progress.Close()
                                        If [task].IsFaulted Then
                                            ' The task's exception wraps the real error, so its
                                            ' InnerException message is shown.
                                            TORTERIO.LogHandler.ShowError(GetType(EditRGElementsViewModel), "Fehler beim anwenden des Elementsfilters." + vbNewLine + [task].Exception.InnerException.Message, [task].Exception.InnerException)
                                        Else
                                            MsgBox("Elemente wurden erfolgreich übernommen.", MsgBoxStyle.Information, "Elemente zuweisen...")
                                        End If
                                        Return Nothing
                                    End Function)
        Catch ex As Exception
            ' Reached by errors raised while showing progress or creating the task.
            TORTERIO.LogHandler.ShowError(GetType(EditRGElementsViewModel), "Fehler beim anwenden des Elementsfilters." + vbNewLine + ex.Message, ex)
        End Try
    End Sub

#End Region

#Region "Sub cmdCancel_Click"

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

#End Region

#Region "Sub LoadList"

    ''' <summary>
    ''' Any other list type leaves the grid without a source and m_ElementsTable Nothing.
    ''' </summary>
    Private Sub LoadList()
        Select Case m_ListType
            Case ucRGList.ListTypes.Liegenschaftsliste
                LoadLiegObjList()
            Case ucRGList.ListTypes.Anlagenliste
                LoadAnlagenListe()
        End Select
    End Sub

#End Region

#Region "Sub LoadLiegObjList"

    Private Sub LoadLiegObjList()
        Dim tblObjLiegList As System.Data.DataTable = TORTERIO.BLL.FMObjektLayer.GetAlleObjekteMitLiegenschaften(m_ds, False, "")

        Dim tblLiegList As System.Data.DataTable = TORTERIO.BLL.FMObjektLayer.GetAlleLiegenschaftenFakeObjekte(m_ds, False, "")

        ' Merge adds the property pseudo-object rows to the object table, so one list shows both.
        tblObjLiegList.Merge(tblLiegList)

        Dim tblObjLiegListView As New System.Data.DataView(tblObjLiegList, "", "Objekttyp,Wirtschaftskoerper,ObjektBezeichnung,Adresse", DataViewRowState.CurrentRows)
        ' ToTable copies the rows in the view's sort order, so the sort by type, economic unit,
        ' name and address becomes the table's own order.
        tblObjLiegList = tblObjLiegListView.ToTable()

        Dim mgr As Secure.Interface.ISecurityProvider = TORTERIO.PlugInLib.PlugInManager.Instance.SecurityProvider()

        Dim secPolicy As Secure.Interface.ISecurityPolicy = mgr.GetInheritedSecPolicy("Begehung")
        ' Rows are checked per project only above group level 100; at or below it, every row is
        ' kept.
        If secPolicy.GroupLevel > 100 Then

            ' Select() returns an array snapshot, so rows can be deleted inside the loop.
            For Each dr As DataRow In tblObjLiegList.Select()
                ' Each row is checked against the policy for its own RKVID; rows without read
                ' permission are marked deleted.
                Dim secPolicyDataset As Secure.Interface.ISecurityPolicy = mgr.GetInheritedSecPolicyProjectDependend("Begehung", dr.Item("RKVID").ToString)
                If secPolicyDataset.AllowRead = False Then
                    dr.Delete()
                End If
            Next
        End If
        ' AcceptChanges removes the rows marked deleted from the table.
        tblObjLiegList.AcceptChanges()

        m_ElementsTable = tblObjLiegList

        Dim filteredView As DataView = tblObjLiegList.DefaultView

        dgElements.ItemsSource = filteredView
        dvfElements.DataSource = filteredView

    End Sub

#End Region

#Region "Sub LoadAnlagenListe"
    Private Sub LoadAnlagenListe()
        Dim tblAnlagen As System.Data.DataTable = DBLayer.SelectAnlagenliste(m_ds, m_ListName)
        If tblAnlagen IsNot Nothing Then
            tblAnlagen.Columns.Add("IsChecked", GetType(Boolean))
            tblAnlagen.Columns("IsChecked").SetOrdinal(0)
            ' The caption is a space, not empty, so dgElements_AutoGeneratingColumn keeps the
            ' checkbox column while hiding empty-caption columns.
            tblAnlagen.Columns("IsChecked").Caption = " "

            ' Rows whose HID is already stored for the round start checked.
            Dim RGElements As List(Of String) = (From dr As System.Data.DataRow In DBLayer.SelectElementDatenMulti(m_ds, m_RG_ID, "HID").Rows
                                                 Select EL_DATEN_WERT = dr("EL_DATEN_WERT").ToString).Distinct.ToList
            For Each dr As System.Data.DataRow In tblAnlagen.Rows
                If RGElements.Contains(dr("HID").ToString) Then
                    dr("IsChecked") = True
                Else
                    dr("IsChecked") = False
                End If
            Next
            ' Marks the preset check states as unchanged.
            tblAnlagen.AcceptChanges()

            ' Clearing columns lets auto-generation rebuild them for the new table.
            Me.dgElements.Columns.Clear()

            m_ElementsTable = tblAnlagen


            Dim filteredView As DataView = tblAnlagen.DefaultView
            filteredView.Sort = "HID"

            dgElements.ItemsSource = filteredView
            dvfElements.DataSource = filteredView

        End If

    End Sub

#End Region

#Region "Sub dgElements_AutoGeneratingColumn"
    Private Sub dgElements_AutoGeneratingColumn(sender As Object, e As DataGridAutoGeneratingColumnEventArgs)

        Dim col As System.Data.DataColumn = Me.m_ElementsTable.Columns(e.PropertyName)
        ' DataColumn.Caption defaults to the column name, so only an explicitly blanked caption
        ' hides a column.
        If col.Caption = String.Empty Then
            ' Auto-generation cancelled
            e.Cancel = True
            Return
        Else

            e.Column.Header = col.Caption
        End If

    End Sub

#End Region


End Class

#Region "Class FilterListTemplateSelector"

''' <summary>
''' Picks a row template from the FILTER_TYP column, ignoring case: "rkv" and "dox" map to their
''' templates. Other values and non-DataRowView items return Nothing.
''' </summary>
Public Class FilterListTemplateSelector
    Inherits System.Windows.Controls.DataTemplateSelector

    Public Property RKVElementTemplate As DataTemplate
    Public Property DOXElementTemplate As DataTemplate


    Public Overrides Function SelectTemplate(item As Object, container As DependencyObject) As DataTemplate
        Dim template As DataTemplate = Nothing

        If TypeOf item Is DataRowView Then
            Select Case CStr(CType(item, DataRowView)("FILTER_TYP")).ToLower
                Case "rkv"
                    template = Me.RKVElementTemplate

                Case "dox"
                    template = Me.DOXElementTemplate

            End Select

        End If
        Return template
    End Function
End Class

#End Region
