' Loads Rundgang objects and their element histories from the active DBLayer data source into one
' shared list, which is shown both as a tree and as a drill-down list with a breadcrumb bar.
' Loading picks the source (the SQL Server source with the ids in Root.Rundgaenge, a single local
' .sdf file, or a combo of several files). It fills two per-round caches of room rows and element
' data, builds RundgangElement nodes recursively from parent ids, and then empties the caches.
' Dropping or inserting a template writes new history rows through DBLayer and adds the matching
' nodes to the in-memory tree in the same step. Search with next-hit cycling, delete/restore menus
' and switching between tree and list work on the same objects, and SelectedItem reports whichever
' view last changed selection.
Imports TORTERIO.XMLStructure
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports RKVView.BLL
Imports TORTERIO.BLL.Localization
Imports TORTERIO.BLL
Imports TORTERIO.BLL.FMBegehung
Imports Microsoft.Practices.Prism.Commands
Imports TORTERIO.Wpf.Controls
Imports System.ComponentModel
Imports System.Windows.Threading

''' <summary>
''' Interaktionslogik für ElementTree.xaml
''' </summary>
Partial Public Class ElementTree
    Inherits UserControl

    ''' <summary>
    ''' Raised at the end of a LoadRundgaenge pass that got through without an exception, after both
    ''' views are bound and selecting the first item was attempted; the combo-driven reload in
    ''' cmbRundgaenge_SelectionChanged does not raise it.
    ''' </summary>
    Public Event LoadTreeCompleted As EventHandler

#Region "Variables"
    ''' <summary>
    ''' Per round id, maps RG_EL_HIST_ID to the first Raumdaten row returned for that round's first
    ''' section. Filled by BuildRaumdatenCache, read by GetRundgangElementItem for type 10 labels,
    ''' and cleared after each build. GoThroughRundgangTable adds one entry per round with
    ''' Dictionary.Add, so the round id must not be present yet or Add throws.
    ''' </summary>
    Dim m_RaumdatenCache As New Dictionary(Of Guid, Dictionary(Of Guid, DataRow))
    ''' <summary>
    ''' Per round id, maps RG_EL_HIST_ID to that element's data as upper-cased data name to value
    ''' text, e.g. "NAME" to "Pumpe 1". GetRundgangElementItem looks entries up with Item, so every
    ''' element row being built needs an entry here or a KeyNotFoundException ends the load. It
    ''' follows the same clearing rule as the room cache.
    ''' </summary>
    Dim m_ElementDatenCache As New Dictionary(Of Guid, Dictionary(Of Guid, Dictionary(Of String, String)))
#End Region

#Region "Properties"
    ''' <summary>
    ''' Raised first thing by both the tree and the list selection handlers; listeners then read
    ''' SelectedItem to get the item from the view that raised it.
    ''' </summary>
    Public Event SelectedItemChanged As EventHandler

    ''' <summary>
    ''' Bound as the button command of txtFilter in ElementTree_Loaded; the parameter is ignored and
    ''' Search decides between a new search and moving to the next hit.
    ''' </summary>
    Private m_SearchCommand As New DelegateCommand(Of Object)(Sub(param)
                                                                  Search()
                                                              End Sub)

    ''' <summary>
    ''' The single list that both trvRundgaenge and lstRundgaenge show. A List sends no change
    ''' notices, so after its contents change the views only pick them up when their ItemsSource is
    ''' set again, which both load paths do.
    ''' </summary>
    Public Property Rundgaenge() As List(Of Rundgang) = New List(Of Rundgang)


    ''' <summary>
    ''' Returns the list view's selection when the last selection event came from lstRundgaenge,
    ''' otherwise the tree's; before any selection change the tree is used.
    ''' </summary>
    ReadOnly Property SelectedItem()
        Get
            If m_UseListSelectedItem Then
                Return lstRundgaenge.SelectedItem
            Else
                Return trvRundgaenge.SelectedItem
            End If
        End Get
    End Property

    ''' <summary>
    ''' When set, GoThroughRundgangTable skips every round row whose RG_ID differs, so only that
    ''' round is built; Nothing loads all rows.
    ''' </summary>
    Public Property FilterRGId As Guid?

    ''' <summary>
    ''' When True, each element built from the database by GetRundgangElementItem gets
    ''' CheckboxVisibility 255; nodes created by InsertElement are not touched.
    ''' </summary>
    Public Property ShowCheckbox As Boolean
#End Region

#Region "Methods"
    Dim m_ElementDict As New Dictionary(Of Guid, RundgangElement)
    Dim m_UseListSelectedItem As Boolean = False

    ''' <summary>
    ''' The design-mode check keeps the designer from opening data sources or reading files; the
    ''' search button is wired in both cases.
    ''' </summary>
    Private Sub ElementTree_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Not DesignerProperties.GetIsInDesignMode(Me) Then
            LoadRundgaenge()
            If Me.cmbRundgaenge.ItemsSource IsNot Nothing Then
                ' Only the multi-file branch of LoadRundgaenge gives the combo an ItemsSource;
                ' selecting index 0 raises the combo's SelectionChanged for the first file row.
                Me.cmbRundgaenge.SelectedIndex = 0
            End If
        End If
        ' Hooks Search to the MahApps text box button, so clicking it behaves like pressing Enter
        ' in txtFilter.
        MahApps.Metro.Controls.TextBoxHelper.SetButtonCommand(Me.txtFilter, m_SearchCommand)
    End Sub

    ''' <summary>
    ''' Public entry for a full reload; it goes through the same clearing, source choice and
    ''' rebinding as the initial load.
    ''' </summary>
    Public Sub ReloadRundgaenge()
        LoadRundgaenge()
    End Sub

    ''' <summary>
    ''' Builds one Rundgang per row of dt and appends it to Rundgaenge, storing FileName on each
    ''' (empty for the SQL Server source). For each kept row it finds the round's first section,
    ''' creates empty cache dictionaries, fills them and then builds the element tree. The order
    ''' matters: GetRundgangElementItem reads both caches with Item, so they must be filled before
    ''' BuildElementeTree runs.
    ''' </summary>
    Private Sub GoThroughRundgangTable(ByVal ds As TORTERIODataSource, ByVal dt As DataTable, Optional ByVal FileName As String = "")
        For Each mdr As DataRow In dt.Rows
            Dim RG_ID As Guid = New Guid(mdr.Item("RG_ID").ToString)
            If Me.FilterRGId IsNot Nothing AndAlso RG_ID <> Me.FilterRGId Then
                Continue For
            End If
            Dim BezStr As String = mdr("BESCHREIBUNG").ToString
            Dim BezStrLong As String = mdr("BESCHREIBUNG_LANG").ToString
            Dim ContentFrame As String = mdr("CONTENT_FRAME").ToString
            Dim RG As New Rundgang(FileName, RG_ID, BezStr, BezStrLong, ContentFrame, Nothing, CType(mdr("RG_TYP_ID"), RundgangArt))
            RG.BeginDate = CType(mdr("BEGINN_DT"), Date?)
            Rundgaenge.Add(RG)
            ' Stays Guid.Empty when the round has no section rows; that value is then used for the
            ' Raumdaten query and stored on each element as its section id.
            Dim AbschnittGUID As Guid = Guid.Empty

            Dim dtAbschnitt As DataTable = DBLayer.SelectRundgangAbschnitte(ds, RG_ID)
            ' Only the first section row is used; the loop exits right after reading it.
            For Each AbschnrowItem As DataRow In dtAbschnitt.Rows
                AbschnittGUID = New Guid(AbschnrowItem("RG_ABSCHN_ID").ToString)
                Exit For
            Next

            m_RaumdatenCache.Add(RG_ID, New Dictionary(Of Guid, DataRow))
            m_ElementDatenCache.Add(RG_ID, New Dictionary(Of Guid, Dictionary(Of String, String)))

            BuildRaumdatenCache(ds, RG_ID, AbschnittGUID)
            BuildElementDatenCache(ds, RG_ID)

            ' The round's element history; BuildElementeTree finds roots and children in this one
            ' table by RG_EL_HIST_PID.
            Dim rData As DataTable = DBLayer.SelectElementHistorieSorted(ds, RG.RgId)
            ' Without the parent-id column no hierarchy can be built, and the round is kept with
            ' no child elements.
            If rData.Columns.Contains("RG_EL_HIST_PID") Then
                BuildElementeTree(ds, RG, rData, AbschnittGUID, RG_ID)
            End If

        Next

    End Sub

    ''' <summary>
    ''' Full reload: drops old rounds, empties the caches, fills Rundgaenge from one of three
    ''' sources, rebinds both views, resets the breadcrumb and tries to select the first item. Any
    ''' exception is shown in a message box, and LoadTreeCompleted is then not raised.
    ''' </summary>
    Private Sub LoadRundgaenge()
        Try
            'Löschen der Rundgänge
            If Me.Rundgaenge IsNot Nothing Then
                ' ReleaseUpdateVisibility is called on every old round before the list is cleared;
                ' cmbRundgaenge_SelectionChanged does the same before its rebuild.
                Me.Rundgaenge.ForEach(Sub(rg) rg.ReleaseUpdateVisibility())
                Me.Rundgaenge.Clear()
            End If
            trvRundgaenge.ItemsSource = Nothing

            Me.m_RaumdatenCache.Clear()
            Me.m_ElementDatenCache.Clear()
            ' SQL Server branch: the checkbox rule comes from the first id in Root.Rundgaenge,
            ' then all rounds with ids in Root.Rundgaenge are built in one pass. An empty
            ' Root.Rundgaenge makes Item(0) throw into the catch.
            If DBLayer.DataSource IsNot Nothing AndAlso TypeOf DBLayer.DataSource Is TORTERIOSqlServerDS Then
                Dim dt As DataTable = DBLayer.SelectRundgang(DBLayer.DataSource, New Guid(Root.Rundgaenge.Item(0)))
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    ' Bestand rounds show the relevance checkbox, with its visibility read from a
                    ' resource, and start with it checked; any other round type hides and unchecks
                    ' it. The file branch and cmbRundgaenge_SelectionChanged repeat the same rule.
                    If dt.Rows.Item(0)("RG_TYP_ID") = RundgangArt.Bestand Then
                        Me.chkShowRelevante.Visibility = XamlResManVis.GetResourceVisibility("BGH.ElementTree.CheckBox.Visibility$SHOW_RELEVANTE")
                        Me.chkShowRelevante.IsChecked = True
                    Else
                        Me.chkShowRelevante.Visibility = Visibility.Collapsed
                        Me.chkShowRelevante.IsChecked = False
                    End If

                End If

                GoThroughRundgangTable(DBLayer.DataSource, DBLayer.SelectRundgaenge(DBLayer.DataSource, Root.Rundgaenge), "")
            Else
                Dim app As Application = Application.Current
                Dim Path As String = String.Empty
                ' The folder comes from the application property RGDataPath when present;
                ' otherwise it is AppData\RGData under the parent of the application base folder,
                ' so a base folder ...\bin\ gives ...\AppData\RGData beside bin.
                If app.Properties.Contains("RGDataPath") Then
                    Path = CStr(app.Properties.Item("RGDataPath"))
                Else
                    Dim dir As New IO.DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
                    Path = IO.Path.Combine(dir.Parent.FullName, "AppData\RGData")
                End If

                Dim Files() As String = IO.Directory.GetFiles(Path, "*.sdf")
                ' With exactly one file, that file becomes the global DBLayer.DataSource and its
                ' rounds load directly. When opening fails and LastError is set, the error is
                ' shown and the rest of the load is skipped, including binding and
                ' LoadTreeCompleted.
                If Files.Length = 1 Then
                    Dim RootTreeItem As New TreeViewItem
                    Dim ds As New TORTERIOSqlCEServerDS(Files(0))
                    DBLayer.DataSource = ds
                    If Not ds.OpenConnection Then
                        If ds.LastError IsNot Nothing Then
                            MsgBox(ds.LastError.ToString)
                            Exit Sub
                        End If
                    End If
                    Dim dt As DataTable = DBLayer.SelectRundgang(ds)
                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        If dt.Rows.Item(0)("RG_TYP_ID") = RundgangArt.Bestand Then
                            Me.chkShowRelevante.Visibility = XamlResManVis.GetResourceVisibility("BGH.ElementTree.CheckBox.Visibility$SHOW_RELEVANTE")
                            Me.chkShowRelevante.IsChecked = True
                        Else
                            Me.chkShowRelevante.Visibility = Visibility.Collapsed
                            Me.chkShowRelevante.IsChecked = False
                        End If
                    End If
                    GoThroughRundgangTable(ds, dt, Files(0))
                Else
                    ' With zero or several files nothing is loaded here. The combo is shown with
                    ' one row per file holding RG_ID, BESCHREIBUNG and the path, and the user's
                    ' choice is loaded in cmbRundgaenge_SelectionChanged; with zero files the
                    ' combo stays empty.
                    Me.cmbRundgaenge.Visibility = Visibility.Visible
                    Dim dtFiles As New DataTable
                    dtFiles.Columns.Add("RG_ID")
                    dtFiles.Columns.Add("RG_NAME")
                    dtFiles.Columns.Add("FILE")

                    For Each File As String In Files

                        Dim RootTreeItem As New TreeViewItem

                        Dim ds As New TORTERIOSqlCEServerDS(File)
                        ' Each file is opened in turn as the global data source, so after the loop
                        ' DBLayer.DataSource points at the last file until a combo selection
                        ' replaces it.
                        DBLayer.DataSource = ds
                        If Not ds.OpenConnection Then
                            If ds.LastError IsNot Nothing Then
                                MsgBox(ds.LastError.ToString)
                                Exit Sub
                            End If
                        End If
                        Dim dt As DataTable = DBLayer.SelectRundgang(ds)
                        ' Row 0 is read directly, so each file must contain at least one round
                        ' row.
                        dtFiles.Rows.Add(dt.Rows(0).Item("RG_ID").ToString, dt.Rows(0).Item("BESCHREIBUNG").ToString, File)
                    Next
                    dtFiles.AcceptChanges()
                    Me.cmbRundgaenge.ItemsSource = dtFiles.DefaultView
                End If

            End If
            'Löschen des Caches
            Me.m_RaumdatenCache.Clear()
            ' Together with the line above, this empties both caches. They are only read while
            ' trees are built, and the next build's Dictionary.Add calls need them without the
            ' round ids again.
            Me.m_ElementDatenCache.Clear()

            ' Both views show the same Rundgang instances, so state kept on those objects is
            ' shared between tree and list.
            Me.trvRundgaenge.ItemsSource = Rundgaenge
            lstRundgaenge.ItemsSource = Rundgaenge

            ' The breadcrumb restarts with a single button that shows all rounds in the list view.
            m_BCButtonDict.Clear()
            wpBreadCrumb.Children.Clear()
            Me.AddButtonToBreadCrumb(Me.Rundgaenge, TORTERIOResourceManager.SR.GetResource("BGH.Text$RUNDGAENGE"))

            ' ContainerFromItem returns Nothing while the view has not yet generated containers,
            ' as right after ItemsSource is replaced; the first item is then simply not selected.
            If trvRundgaenge.Items.Count > 0 Then
                Dim firstItem = CType(trvRundgaenge.ItemContainerGenerator.ContainerFromItem(trvRundgaenge.Items(0)), TreeViewItem)
                If firstItem IsNot Nothing Then
                    firstItem.IsSelected = True
                End If
            End If

            If lstRundgaenge.Items.Count > 0 Then
                Dim firstItem = CType(lstRundgaenge.ItemContainerGenerator.ContainerFromItem(lstRundgaenge.Items(0)), ListViewItem)
                If firstItem IsNot Nothing Then
                    firstItem.IsSelected = True
                End If
            End If
            RaiseEvent LoadTreeCompleted(Me, EventArgs.Empty)

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Fills rgId's room entry with one Raumdaten row per RG_EL_HIST_ID of section abschnId. When
    ''' several rows share an id, the first row returned is kept and later ones are ignored.
    ''' m_RaumdatenCache must already hold a dictionary for rgId.
    ''' </summary>
    Private Sub BuildRaumdatenCache(ds As TORTERIODataSource, rgId As Guid, abschnId As Guid)
        Dim dtRaumdaten As DataTable = DBLayer.SelectRaumdatenAll(ds, abschnId)
        For Each rRow As DataRow In dtRaumdaten.Rows
            Dim RGElHistId As Guid = New Guid(rRow.Item("RG_EL_HIST_ID").ToString)
            'RgElHistId ist der DictionaryKey
            If Not Me.m_RaumdatenCache.Item(rgId).ContainsKey(RGElHistId) Then
                Me.m_RaumdatenCache.Item(rgId).Add(RGElHistId, rRow)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Groups the round's element data rows by RG_EL_HIST_ID. An entry is created for every id
    ''' seen, even when all its rows have a null data name, so such elements still find an empty
    ''' dictionary later. Names are upper-cased, and for a repeated name the first value in result
    ''' order wins: rows ("Name","A") then ("NAME","B") give NAME to "A".
    ''' </summary>
    Private Sub BuildElementDatenCache(ds As TORTERIODataSource, rgId As Guid)
        Dim dtData As DataTable = DBLayer.SelectElementDatenHistorie(ds, rgId)
        Dim CacheRGDict As Dictionary(Of Guid, Dictionary(Of String, String)) = Me.m_ElementDatenCache.Item(rgId)

        For Each rRow As DataRow In dtData.Rows
            ' A direct cast, so the column must hold Guid values; BuildRaumdatenCache parses text
            ' instead.
            Dim RGElHistId As Guid = CType(rRow.Item("RG_EL_HIST_ID"), Guid)
            'RgElHistId ist der DictionaryKey
            If Not CacheRGDict.ContainsKey(RGElHistId) Then
                CacheRGDict.Add(RGElHistId, New Dictionary(Of String, String))
            End If

            Dim CacheElemDict As Dictionary(Of String, String) = CacheRGDict.Item(RGElHistId)

            If Not IsDBNull(rRow.Item("EL_DATEN_NAME")) Then
                If Not CacheElemDict.ContainsKey(rRow.Item("EL_DATEN_NAME").ToString.ToUpper) Then
                    CacheElemDict.Add(rRow!EL_DATEN_NAME.ToString.ToUpper, rRow!EL_DATEN_WERT.ToString)
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Entry for a whole round: reads the round's BEGINN_DT and RG_TYP_ID once from its first row
    ''' and hands them down, so the recursive overload never queries the round per element.
    ''' </summary>
    Private Sub BuildElementeTree(ds As TORTERIODataSource, Parent As RundgangBase, Elemente As DataTable, AbschnittGUID As Guid, rgId As Guid)

        Dim RundgangDT As DataTable = DBLayer.SelectRundgang(ds, rgId)
        BuildElementeTree(ds, Parent, Elemente, AbschnittGUID, rgId, CType(RundgangDT.Rows(0)("BEGINN_DT"), Date?), CType(RundgangDT.Rows(0)("RG_TYP_ID"), RundgangArt))
    End Sub

    ''' <summary>
    ''' Recursive builder. A Rundgang parent takes the rows with no parent id; a RundgangElement
    ''' takes the rows whose RG_EL_HIST_PID equals its ElemHistId. Both are sorted by EL_TYP_ID, and
    ''' every level filters the whole table again. Parent chains must not loop or the recursion
    ''' never ends, and other RundgangBase types get no children.
    ''' </summary>
    Private Sub BuildElementeTree(ds As TORTERIODataSource, Parent As RundgangBase, Elemente As DataTable, AbschnittGUID As Guid, rgId As Guid, rgBeginDat As Date?, rg_typ_id As RundgangArt)
        If TypeOf Parent Is Rundgang Then
            Dim drElem() As DataRow = Elemente.Select("RG_EL_HIST_PID IS NULL", "EL_TYP_ID")
            For Each dr As DataRow In drElem
                BuildChildrenTree(ds, dr, Parent, Elemente, AbschnittGUID, rgId, rgBeginDat, rg_typ_id)
            Next
        ElseIf TypeOf Parent Is RundgangElement Then
            Dim el As RundgangElement = CType(Parent, RundgangElement)
            ' The id goes into the filter expression as quoted text, which DataTable.Select
            ' compares against the Guid column.
            Dim drChildren() As DataRow = Elemente.Select("RG_EL_HIST_PID = '" & el.ElemHistId.ToString & "'", "EL_TYP_ID")
            For Each drChild As DataRow In drChildren
                BuildChildrenTree(ds, drChild, Parent, Elemente, AbschnittGUID, rgId, rgBeginDat, rg_typ_id)
            Next
        End If
    End Sub

    ''' <summary>
    ''' The node is added to Parent before its own children are built, so the tree grows top down,
    ''' with the new element as the next Parent.
    ''' </summary>
    Private Sub BuildChildrenTree(ds As TORTERIODataSource, dr As DataRow, Parent As RundgangBase, Elemente As DataTable, AbschnittGUID As Guid, rgid As Guid, rgBeginDat As Date?, rg_typ_id As RundgangArt)
        Dim curNewElement As RundgangElement = Me.GetRundgangElementItem(dr, ds, AbschnittGUID, rgid, Parent, rgBeginDat, rg_typ_id)
        Parent.Items.Add(curNewElement)
        BuildElementeTree(ds, curNewElement, Elemente, AbschnittGUID, rgid, rgBeginDat, rg_typ_id)
    End Sub

    ''' <summary>
    ''' Turns one history row into a RundgangElement. It picks the element's data from the cache,
    ''' derives the label, sort string and icon by EL_TYP_ID, and reads the deleted, rated and
    ''' relevance flags. For type 30 rows of Essentials rounds it also sets the check flags from the
    ''' next maintenance date and any existing check data.
    ''' </summary>
    Private Function GetRundgangElementItem(Row As DataRow, ds As TORTERIODataSource, AbschnittGUID As Guid, rgId As Guid, Parent As RundgangBase, rgBeginDat As Date?, rg_typ_id As RundgangArt) As RundgangElement
        Dim ElemHistId As Guid = CType(Row.Item("RG_EL_HIST_ID"), Guid)
        Dim ElemLinkID As Guid = Guid.Empty
        Dim ElemTypId As Integer = CInt(Row("EL_TYP_ID"))

        Dim DataDic As Dictionary(Of String, String)
        ' Type 100 rows take their data from the element named in RG_EL_LINK_ID rather than from
        ' their own id, so the node shows that element's name and flags; the link id also goes to
        ' the constructor. A missing cache entry for that id throws.
        If ElemTypId = 100 Then
            ElemLinkID = CType(Row.Item("RG_EL_LINK_ID"), Guid)
            DataDic = Me.m_ElementDatenCache.Item(rgId).Item(ElemLinkID)

        Else
            DataDic = Me.m_ElementDatenCache.Item(rgId).Item(ElemHistId)
        End If

        Dim Bezeichnung As String = ""
        Dim sortstring As String = Row.Item("SORT").ToString
        Dim icon As ImageSource = Nothing
        Select Case ElemTypId
            Case 10
                'Raum
                If m_RaumdatenCache.Item(rgId).ContainsKey(ElemHistId) Then
                    Dim drr As DataRow = Me.m_RaumdatenCache.Item(rgId).Item(ElemHistId)
                    If drr IsNot Nothing Then
                        Bezeichnung = drr.Item("Raumnummer").ToString & " "
                        sortstring = drr.Item("Raumnummer").ToString
                    End If
                End If
                If DataDic.ContainsKey("NUTZUNG") Then
                    Bezeichnung &= DataDic.Item("NUTZUNG")
                End If
                If DataDic.ContainsKey("TUERSNR") Then
                    Bezeichnung &= " (" & DataDic.Item("TUERSNR") & ")"
                End If
                If Bezeichnung.Trim = String.Empty Then
                    If DataDic.ContainsKey("NAME") Then
                        Bezeichnung = DataDic.Item("NAME")
                    End If
                End If
            Case 20
                'Anlage
                If DataDic.ContainsKey("NAME") Then
                    Bezeichnung = DataDic.Item("NAME")
                End If
            Case 30, 50, 100
                'Objekt
                If DataDic.ContainsKey("NAME") Then
                    Bezeichnung = DataDic.Item("NAME")
                End If

                ' Essentials rounds sort these types by the Part of a DOX.Framework.Core.HID built
                ' from EL_ID. Other round types prefix "A" to SORT plus the label, e.g. SORT "3"
                ' and label "Pumpe" give "A3Pumpe"; type 40 uses "B", so the two groups get sort
                ' strings with different first letters.
                If rg_typ_id = RundgangArt.Essentials Then
                    sortstring = New DOX.Framework.Core.HID(Row("EL_ID").ToString).Part
                Else
                    sortstring = "A" & sortstring & Bezeichnung
                End If

                Dim doxid As Guid
                ' Only type 30 rows whose EL_TYP parses as a Guid get an icon; all other rows keep
                ' Nothing.
                If ElemTypId = 30 AndAlso Guid.TryParse(Row("EL_TYP").ToString, doxid) Then
                    icon = DBLayer.SelectDoxImageFromType(ds, doxid)
                End If

            Case 150
                'Prüfschein
                If DataDic.ContainsKey("NAME") Then
                    Bezeichnung = DataDic.Item("NAME")
                End If
            Case 160
                'Arbeitsprotokoll

                If DataDic.ContainsKey("NAME") Then
                    Bezeichnung = DataDic.Item("NAME")
                End If
            Case 200
                'Aufgbe

                If DataDic.ContainsKey("NAME") Then
                    Bezeichnung = DataDic.Item("NAME")
                End If
            Case 40
                'Messprotokoll
                If DataDic.ContainsKey("DEF_NAME") Then
                    Bezeichnung = DataDic.Item("DEF_NAME")
                End If

                If DataDic.ContainsKey("ASSIGN_INTERVALL") Then
                    Bezeichnung &= " (" & DataDic.Item("ASSIGN_INTERVALL") & " x "
                End If

                If DataDic.ContainsKey("ITYPE_INTERVALLNAME") Then
                    Bezeichnung &= DataDic.Item("ITYPE_INTERVALLNAME") & ")"
                End If
                sortstring = "B" & sortstring & Bezeichnung
        End Select

        ' Type codes not listed in the Select Case leave the label empty, so they always end up
        ' showing EL_ID.
        If Bezeichnung = String.Empty Then
            'Damit wenigstens ein Bezeichnung ersichtlich ist
            Bezeichnung = Row.Item("EL_ID")
        End If

        'First Setting Deleted State
        Dim Deleted As Boolean = False
        ' Null flags count as False.
        If Not IsDBNull(Row.Item("IS_DELETED")) Then
            Deleted = Row.Item("IS_DELETED")
        End If

        Dim Bewertet As Boolean = False
        If Not IsDBNull(Row.Item("BEWERTET")) Then
            Bewertet = Row.Item("BEWERTET")
        End If

        'Setting the IS_Relevant-Property!
        'Default TRUE, dadurch können auch alle alten Rundgänge dargestellt werden!
        Dim IsRelevant As Boolean = True
        ' CBool must accept the stored text. InsertElement writes this key from a Boolean's text,
        ' "True" or "False", which converts back; other text would throw and end the load.
        If DataDic.ContainsKey("IS_RELEVANT") Then
            IsRelevant = CBool(DataDic.Item("IS_RELEVANT"))
        End If

        Dim retItem As RundgangElement

        ' The two constructor calls differ only by ElemLinkID for type 100 rows. Both pass the
        ' sort string, or the label when the sort string is empty.
        If ElemTypId = 100 Then
            retItem = New RundgangElement(rgId, AbschnittGUID, ElemHistId, Bezeichnung, CType(ElemTypId, DBLayer.RGElementType),
                                                Row.Item("EL_TYP").ToString, Row.Item("EL_ID").ToString, Row.Item("CONTENT_FRAME").ToString, Deleted, Bewertet,
                                                If(IsDBNull(Row.Item("EL_TEMPL_UID")), Guid.Empty, New Guid(Row.Item("EL_TEMPL_UID").ToString)),
                                                If(sortstring <> String.Empty, sortstring, Bezeichnung), ElemLinkID, Parent, IsRelevant)

        Else
            retItem = New RundgangElement(rgId, AbschnittGUID, ElemHistId, Bezeichnung, CType(ElemTypId, DBLayer.RGElementType),
                                                Row.Item("EL_TYP").ToString, Row.Item("EL_ID").ToString, Row.Item("CONTENT_FRAME").ToString, Deleted, Bewertet,
                                                If(IsDBNull(Row.Item("EL_TEMPL_UID")), Guid.Empty, New Guid(Row.Item("EL_TEMPL_UID").ToString)),
                                                If(sortstring <> String.Empty, sortstring, Bezeichnung),
                                                Parent, IsRelevant)
        End If
        retItem.Icon = icon

        ' MustChecked is set when the next maintenance date falls before a cutoff, then cleared
        ' again, with Checked set, as soon as any check data exists for the element. A value that
        ' FromX14Date cannot convert is swallowed and leaves MustChecked unchanged.
        If (ElemTypId = 30 AndAlso rg_typ_id = RundgangArt.Essentials) Then
            Dim tdt As DataTable = DBLayer.SelectEPruefNextWartung(ds, retItem.ElemHistId)
            If tdt IsNot Nothing AndAlso tdt.Rows.Count > 0 AndAlso Not IsDBNull(tdt.Rows(0)(0)) Then
                Try
                    Dim dt As Date = FMCommon.FromX14Date(tdt.Rows(0)(0))

                    Dim inTwoMonths As Date = Now.AddMonths(2)
                    ' The cutoff is the later of two days: the last day of the month two months
                    ' ahead, and the last day of December of the current year. In March this gives
                    ' the end of December; in November the end of January next year is later and
                    ' is used.
                    Dim cMonth As New DateTime(inTwoMonths.Year, inTwoMonths.Month, Date.DaysInMonth(inTwoMonths.Year, inTwoMonths.Month))
                    Dim cMonth2 As New DateTime(Now.Year, 12, 31)
                    If cMonth2 > cMonth Then
                        cMonth = cMonth2
                    End If


                    If dt < cMonth Then
                        retItem.MustChecked = True
                    End If
                Catch ex As Exception

                End Try
            End If

            Dim ePruefTable As DataTable = DBLayer.SelectEPruefData(ds, retItem.ElemHistId)
            If ePruefTable IsNot Nothing AndAlso ePruefTable.Rows.Count > 0 Then
                retItem.Checked = True
                retItem.MustChecked = False
            End If
        End If

        If ShowCheckbox Then
            retItem.CheckboxVisibility = 255
        End If

        If retItem IsNot Nothing Then
            retItem.BeginDate = rgBeginDat
        End If
        Return retItem
    End Function

    ''' <summary>
    ''' Text of the last search run; Search compares txtFilter against it to choose between a new
    ''' search and stepping to the next hit.
    ''' </summary>
    Private m_CurrentSearchText As String = ""
    ''' <summary>
    ''' The hit currently shown; its position among the keys of m_FoundElements gives the index of
    ''' the next hit.
    ''' </summary>
    Private m_CurrentFoundItem As RundgangBase
    ''' <summary>
    ''' Each search hit mapped to the ancestors to expand before showing it. Rebuilt by every new
    ''' search, and set to Nothing when a search fails with ArgumentException.
    ''' </summary>
    Private m_FoundElements As Dictionary(Of RundgangBase, List(Of RundgangBase))

    ''' <summary>
    ''' Switches SelectedItem to the tree, notifies listeners, then re-reads the check state of the
    ''' element being left. Any exception in here is swallowed.
    ''' </summary>
    Private Sub trvRundgaenge_SelectedItemChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles trvRundgaenge.SelectedItemChanged
        Try
            m_UseListSelectedItem = False

            RaiseEvent SelectedItemChanged(Me, EventArgs.Empty)

            ' When a DOXElem of a round with RG_TYP_ID 5 is left and check data exists for it in
            ' the current data source, it is marked checked and no longer due.
            If e.OldValue IsNot Nothing AndAlso TypeOf e.OldValue Is RundgangElement Then
                'Überprüfung ob Appsapace gewechselt wird, handelt es sich um einen E-Prüfrundgang, so muss das aktuelle alte Element gecheckt werden
                Dim oldItem As RundgangElement = CType(e.OldValue, RundgangElement)
                Dim parentRundgang = (From Rundgang In Rundgaenge Select Rundgang Where Rundgang.RgId = oldItem.RgId).FirstOrDefault
                If parentRundgang IsNot Nothing AndAlso oldItem.RGElementType = DBLayer.RGElementType.DOXElem Then
                    If parentRundgang.RG_TYP_ID = 5 Then
                        Dim dtTemp As DataTable = DBLayer.SelectEPruefData(DBLayer.DataSource, oldItem.ElemHistId)
                        If dtTemp IsNot Nothing AndAlso dtTemp.Rows.Count > 0 Then
                            oldItem.MustChecked = False
                            oldItem.Checked = True
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' From now on SelectedItem reads from lstRundgaenge; exceptions are swallowed.
    ''' </summary>
    Private Sub lstRundgaenge_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstRundgaenge.SelectionChanged
        Try
            m_UseListSelectedItem = True

            RaiseEvent SelectedItemChanged(Me, EventArgs.Empty)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sets e.Effects to Copy only for an accepted combination, otherwise None. The data must be a
    ''' template element, tried first as HierachicalTemplateElement, then as
    ''' HierachicalTemplateElementFlaeche, and the RundgangElement under the pointer must accept
    ''' that kind of template.
    ''' </summary>
    Private Sub trvRundgänge_DragOver(sender As Object, e As DragEventArgs) Handles trvRundgaenge.DragOver
        Dim o As HierachicalTemplateElement = CType(e.Data.GetData(GetType(HierachicalTemplateElement)), HierachicalTemplateElement)
        If o Is Nothing Then
            o = CType(e.Data.GetData(GetType(HierachicalTemplateElementFlaeche)), HierachicalTemplateElement)
        End If

        e.Effects = DragDropEffects.None   ' Set the drag-and-drop effects to none

        'Teste ob wir einen HierachicalTemplateElement haben
        If o IsNot Nothing Then
            Dim Pt As Point = e.GetPosition(sender)
            Dim SourceItem As TreeViewItem = CType(GetItemAtLocation(sender, Pt), TreeViewItem)
            Dim TreeItem As RundgangElement = Nothing
            If TypeOf SourceItem Is TreeViewItem Then
                TreeItem = TryCast(SourceItem.DataContext, RundgangElement)
            End If

            If TypeOf TreeItem Is RundgangElement Then
                Dim targetElement As RundgangElement = TreeItem
                If TypeOf o Is HierachicalTemplateElementFlaeche Then
                    Dim ds As TORTERIODataSource = DBLayer.DataSource
                    Dim DOXTemplate As HierachicalTemplateElementFlaeche = CType(o, HierachicalTemplateElementFlaeche)
                    Dim InsertParent As RundgangElement = Nothing
                    ' For a Flaeche template: an FLKat target with FK_ElementTyp 10 is accepted at
                    ' once. Any other FLKat target becomes the insert parent, and an FMSClass
                    ' target with FK_ElementTyp "4" uses its parent. Copy is then only allowed for
                    ' Intend 2 templates whose BEW_ELEMENT_SOURCE and BEW_ELEMENT_ID equal the
                    ' values stored on that parent.
                    If targetElement.RGElementType = DBLayer.RGElementType.FLKat Then
                        If targetElement.FK_ElementTyp = 10 Then
                            e.Effects = DragDropEffects.Copy
                            Exit Sub
                        Else
                            InsertParent = targetElement
                        End If
                    ElseIf targetElement.RGElementType = DBLayer.RGElementType.FMSClass AndAlso targetElement.FK_ElementTyp = "4" Then
                        InsertParent = CType(targetElement.Parent, RundgangElement)
                    End If

                    If InsertParent IsNot Nothing AndAlso DOXTemplate.Intend = 2 Then
                        Dim parentBEW_ELEMENT_SOURCE As String = DBLayer.SelectElementDaten(Of String)(ds, InsertParent.ElemHistId, "BEW_ELEMENT_SOURCE")
                        Dim parentBEW_ELEMENT_ID As String = DBLayer.SelectElementDaten(Of String)(ds, InsertParent.ElemHistId, "BEW_ELEMENT_ID")

                        If parentBEW_ELEMENT_SOURCE = DOXTemplate.BEW_ELEMENT_SOURCE AndAlso parentBEW_ELEMENT_ID = DOXTemplate.BEW_ELEMENT_ID Then
                            e.Effects = DragDropEffects.Copy
                        End If
                    End If
                Else
                    ' Other templates may be dropped on DOX, RKV and link elements, and on
                    ' app-space nodes only when they sit directly under a round.
                    If targetElement.RGElementType = DBLayer.RGElementType.DOXElem OrElse (targetElement.RGElementType = DBLayer.RGElementType.DOXAPPSPACE AndAlso TypeOf targetElement.Parent Is Rundgang) OrElse targetElement.RGElementType = DBLayer.RGElementType.RKVElem OrElse targetElement.RGElementType = DBLayer.RGElementType.LINKElement Then
                        e.Effects = DragDropEffects.Copy
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Inserts Template below Item, writing history and data rows through DBLayer and adding
    ''' matching RundgangElement nodes to the in-memory tree. The new node is selected, its
    ''' ancestors expanded, and it is scrolled into view when the tree is shown. A message reports
    ''' success, or failure when no node was created. The tree's Drop handler calls this, and it is
    ''' public.
    ''' </summary>
    Public Sub InsertElement(Template As Object, Item As RundgangBase)
        Dim showRel = chkShowRelevante.IsChecked
        Dim showNot = chkShowNotBewertet.IsChecked
        Dim showBewertet = chkShowBewertet.IsChecked

        Dim filterChanged As Boolean = False

        ' The three filter checkboxes are switched off while the insert runs and restored to their
        ' saved values afterwards; if none was on they are left alone. Restoring happens before
        ' the failure check, so it also runs when nothing was inserted.
        If chkShowRelevante.IsChecked OrElse chkShowNotBewertet.IsChecked OrElse chkShowBewertet.IsChecked Then
            chkShowRelevante.IsChecked = False
            chkShowNotBewertet.IsChecked = False
            chkShowBewertet.IsChecked = False
            filterChanged = True
        End If

        Dim App_ParentItem As RundgangBase = Item
        Dim App_ParentElemHistId As Guid = Guid.Empty
        ' For a round this query supplies the section id; for an element it is replaced by the
        ' element's own AbschnId below, and ElTypID keeps its default when Item is a round.
        Dim App_ParentAbschId As Guid = DBLayer.SelectAbschnittIDByRG_ID(DBLayer.DataSource, Item.RgId)
        Dim ElTypID As DBLayer.RGElementType
        Dim App_ParentFK_ElementTyp As String = String.Empty
        Dim App_ParentFK_ElementTempUID As Guid = Guid.Empty
        If TypeOf App_ParentItem Is RundgangElement Then

            Dim x As RundgangElement = CType(App_ParentItem, RundgangElement)
            App_ParentElemHistId = x.ElemHistId
            App_ParentAbschId = x.AbschnId
            ElTypID = x.RGElementType
            App_ParentFK_ElementTyp = x.FK_ElementTyp
            App_ParentFK_ElementTempUID = x.FK_ElementTemplUID
        Else
            'Ist ein Rundgang
        End If

        ' The tree container of Item: its DataContext gives the root for the searches below, and
        ' its children are scanned for an existing room app space.
        Dim describingPanel As FrameworkElement = ModTreeViewExtensions.ContainerFromItem(trvRundgaenge, App_ParentItem)

        Dim TempElement As HierachicalTemplateElement = CType(Template, HierachicalTemplateElement)
        Dim DOXContentname As String = ""

        Dim ds As TORTERIODataSource = DBLayer.DataSource
        Dim NewElementToSelect As RundgangElement = Nothing

        If TypeOf TempElement Is HierachicalTemplateElementFlaeche Then
            'DOX-Element
            Dim doxData As HierachicalTemplateElementFlaeche = CType(TempElement, HierachicalTemplateElementFlaeche)
            ' Intend 1 creates an FLKat node with FK type 0 and the category content page; Intend
            ' 2 creates an RKVElem with FK type 49. Both store BEW_ELEMENT_SOURCE, BEW_ELEMENT_ID
            ' and NAME and put the node directly under Item. Any other Intend value creates
            ' nothing and ends in the failure message.
            If doxData.Intend = 1 Then 'Kataloginhalt

                Dim ParentHistID = DBLayer.InsertElementHist(ds, App_ParentItem.RgId, App_ParentElemHistId, 0, doxData.UID.ToString, DBLayer.RGElementType.FLKat, 0, "/Content/ElementBeurteilungPraeventivRaumflaechenKategorie.xaml")
                DBLayer.InsertElementHistData(ds, ParentHistID, "BEW_ELEMENT_SOURCE", "BEW_ELEMENT_SOURCE", doxData.BEW_ELEMENT_SOURCE, Item.RgId)
                DBLayer.InsertElementHistData(ds, ParentHistID, "BEW_ELEMENT_ID", "BEW_ELEMENT_ID", doxData.BEW_ELEMENT_ID, Item.RgId)
                'Name
                DBLayer.InsertElementHistData(ds, ParentHistID, "NAME", "Name", doxData.Name, Item.RgId)

                NewElementToSelect = New RundgangElement(App_ParentItem.RgId, App_ParentAbschId, ParentHistID, doxData.Name, DBLayer.RGElementType.FLKat, 0, doxData.UID.ToString, "/Content/ElementBeurteilungPraeventivRaumflaechenKategorie.xaml", False, False, doxData.UID, App_ParentItem, True)

                App_ParentItem.Items.Add(NewElementToSelect)
                NewElementToSelect.IsSelected = True

            ElseIf doxData.Intend = 2 Then 'Feststellung

                Dim newDOXElemHistID = DBLayer.InsertElementHist(ds, App_ParentItem.RgId, App_ParentElemHistId, 49, Guid.NewGuid.ToString, DBLayer.RGElementType.RKVElem, 0, "/Content/ElementBeurteilungPraeventiv.xaml")
                'BEW_ELEMENT_SOURCE
                DBLayer.InsertElementHistData(ds, newDOXElemHistID, "BEW_ELEMENT_SOURCE", "BEW_ELEMENT_SOURCE", doxData.BEW_ELEMENT_SOURCE, Item.RgId)
                DBLayer.InsertElementHistData(ds, newDOXElemHistID, "BEW_ELEMENT_ID", "BEW_ELEMENT_ID", doxData.BEW_ELEMENT_ID, Item.RgId)
                'Name
                DBLayer.InsertElementHistData(ds, newDOXElemHistID, "NAME", "Name", doxData.Name, Item.RgId)

                NewElementToSelect = New RundgangElement(App_ParentItem.RgId, App_ParentAbschId, newDOXElemHistID, doxData.Name, DBLayer.RGElementType.RKVElem, 49, doxData.UID.ToString, "/Content/ElementBeurteilungPraeventiv.xaml", False, False, doxData.UID, App_ParentItem, True)

                App_ParentItem.Items.Add(NewElementToSelect)
                NewElementToSelect.IsSelected = True
            End If
        Else
            ' Content page: ElementBeurteilung.xaml, or none when the template has no DOX type.
            ' PreventativeSafety rounds use the Praeventiv pages (the Stoff page for one fixed
            ' type UID), and Bestand rounds use the B1300 page, in both cases even when the
            ' template has no DOX type. The round type is read from the database for Item's round.
            DOXContentname = "/Content/ElementBeurteilung.xaml"
            If TempElement.DOX_TYPE_UID = Guid.Empty Then
                DOXContentname = ""
            End If


            Dim rartid As RundgangArt = CType(DBLayer.SelectRundgang(DBLayer.DataSource, App_ParentItem.RgId).Rows(0).Item("RG_TYP_ID"), RundgangArt)
            If rartid = RundgangArt.PreventativeSafety Then
                DOXContentname = "/Content/ElementBeurteilungPraeventivDox.xaml"

                If TempElement.DOX_TYPE_UID.ToString.ToLower = "dd3bcf1a-7294-48c6-8d4d-3b50076207a9" Then
                    DOXContentname = "/Content/ElementBeurteilungPraeventivStoff.xaml"
                End If

            ElseIf (rartid = RundgangArt.Bestand) Then
                DOXContentname = "/Content/ElementBeurteilungB1300.xaml"
            End If


            Dim RootElement As RundgangBase = GetRootElement(describingPanel.DataContext)

            ' Link target: a DOXElem anywhere in the round with the target's ElemHistId is looked
            ' up. The new DOX element with template data goes under that element, and a new link
            ' node pointing to it, via the last InsertElementHist argument, goes under the target
            ' and is selected. If no such element is found nothing is created.
            If ElTypID = DBLayer.RGElementType.LINKElement Then
                If RootElement IsNot Nothing Then
                    'Element welches verlinkt wird suchen
                    ' A link's ElemHistId already holds the id of the element it links to.
                    Dim fe As RundgangElement = FindOriginalElement(RootElement, App_ParentElemHistId)
                    If fe IsNot Nothing Then
                        'ElementHistID
                        Dim newDOXElemHistID = DBLayer.InsertElementHist(ds, App_ParentItem.RgId, fe.ElemHistId, TempElement.DOX_TYPE_UID.ToString, Guid.NewGuid.ToString, DBLayer.RGElementType.DOXElem, 0, DOXContentname, TempElement.UID)
                        DBLayer.InsertElementHistDataFromTemplate(ds, newDOXElemHistID, TempElement.UID)

                        DBLayer.InsertElementHistData(ds, newDOXElemHistID, "IS_RELEVANT", "IS_RELEVANT", CStr(TempElement.IsRelevant), Item.RgId)

                        Dim innerOriginalElement As New RundgangElement(App_ParentItem.RgId, App_ParentAbschId, newDOXElemHistID, TempElement.Name, DBLayer.RGElementType.DOXElem, "0", TempElement.UID.ToString, DOXContentname, False, False, fe, TempElement.IsRelevant)
                        innerOriginalElement.Icon = CType(DBLayer.SelectDoxImageFromType(ds, TempElement.DOX_TYPE_UID), ImageSource)
                        fe.Items.Add(innerOriginalElement)

                        'ElementHistID
                        Dim newLinkElemHistID = DBLayer.InsertElementHist(ds, App_ParentItem.RgId, App_ParentElemHistId, TempElement.DOX_TYPE_UID.ToString, Guid.NewGuid.ToString, DBLayer.RGElementType.LINKElement, 0, DOXContentname, TempElement.UID, newDOXElemHistID)
                        NewElementToSelect = New RundgangElement(App_ParentItem.RgId, App_ParentAbschId, newLinkElemHistID, TempElement.Name, DBLayer.RGElementType.LINKElement, "0", TempElement.UID.ToString, DOXContentname, False, False, TempElement.UID, "", newDOXElemHistID, App_ParentItem, TempElement.IsRelevant)

                        App_ParentItem.Items.Add(NewElementToSelect)
                        NewElementToSelect.IsSelected = True
                    End If
                End If
            ElseIf App_ParentFK_ElementTyp = "49" Then
                'RettStrategie: Einfügen Element in Rundgang mit einem Element vom Typ 49 als obersten Assigntemplate-Element

                'Appspace Element
                Dim TemplateAppspace As HierachicalTemplateElement = GetAppspaceTemplateNode(TempElement)
                'Das Gewerk ist immer das 2. Element
                Dim TemplateGewerk As HierachicalTemplateElement = GetGewerkTemplateNode(TempElement)

                ' Needs a template at least three levels deep. For a chain R > G > T,
                ' GetAppspaceTemplateNode(T) is R and GetGewerkTemplateNode(T) is G; if the
                ' template is R or G itself, the Gewerk node is the template, nothing is created
                ' and the failure message follows.
                If Not TemplateGewerk Is TempElement Then

                    'Vergleichen, ob dieser Rundgang ein Appspace mit dem Namen des obersten Elements beinhaltet (z.b. Raum oder Anlage)
                    Dim parentAppSpaceRG As RundgangElement = GetRootAppspace(RootElement, TemplateAppspace.Name)

                    'Vergleichen ob das RG_ELEMENT (TreeViewItem) ein Appspace (50) mit denselben Inhalt des obersten Templateitems (TemplateAppspace) beinhaltet
                    Dim roomAppSpaceRG As RundgangElement = HasRoomAppspace(describingPanel, TemplateAppspace)
                    ' roomAppSpaceRG is the node below the target whose FK_ElementId equals R's
                    ' UID; when missing it is created under the target with R's name.
                    ' parentAppSpaceRG is the round's top-level node whose label equals R's name.
                    If roomAppSpaceRG Is Nothing Then
                        'Erstellen der Abschnitts-Abhängige Hierachie
                        Dim newAppSpaceHistID As Guid = DBLayer.InsertElementHist(ds, App_ParentItem.RgId, App_ParentElemHistId, "0", TemplateAppspace.UID.ToString, DBLayer.RGElementType.DOXAPPSPACE, 0, String.Empty)
                        DBLayer.InsertElementHistData(ds, newAppSpaceHistID, "NAME", "Name", TemplateAppspace.Name, Item.RgId)

                        Dim innerOriginalAppSpace = New RundgangElement(App_ParentItem.RgId, App_ParentAbschId, newAppSpaceHistID, TemplateAppspace.Name, DBLayer.RGElementType.DOXAPPSPACE, "0", TemplateAppspace.UID.ToString, String.Empty, False, False, App_ParentItem, True)
                        App_ParentItem.Items.Add(innerOriginalAppSpace)

                        Dim ContainerItem = ModTreeViewExtensions.ContainerFromItem(trvRundgaenge, innerOriginalAppSpace)
                        If ContainerItem IsNot Nothing Then
                            ContainerItem.BringIntoView()
                        End If
                        roomAppSpaceRG = innerOriginalAppSpace
                    End If

                    If Not TemplateAppspace Is TempElement Then
                        ' The Gewerk node for G is found under parentAppSpaceRG by FK_ElementId,
                        ' or created there. The DOX element with template data goes under it, and
                        ' a link to that element goes under the room app space and is selected, so
                        ' the content sits under the Gewerk while the room holds a link.
                        Dim usedGewerk = HasAppspaceGewerk(parentAppSpaceRG, TemplateGewerk)
                        If usedGewerk Is Nothing Then
                            'Erstellt das Gewerksproduktelement
                            Dim newGewerkHistID As Guid = DBLayer.InsertElementHist(ds, parentAppSpaceRG.RgId, parentAppSpaceRG.ElemHistId, "0", TemplateGewerk.UID.ToString, DBLayer.RGElementType.DOXElem, 0, String.Empty)
                            DBLayer.InsertElementHistData(ds, newGewerkHistID, "NAME", "Name", TemplateGewerk.Name, Item.RgId)

                            usedGewerk = New RundgangElement(parentAppSpaceRG.RgId, parentAppSpaceRG.AbschnId, newGewerkHistID, TemplateGewerk.Name, DBLayer.RGElementType.DOXElem, "0", TemplateGewerk.UID.ToString, String.Empty, False, False, parentAppSpaceRG, True)
                            parentAppSpaceRG.Items.Add(usedGewerk)

                            Dim ContainerItem = ModTreeViewExtensions.ContainerFromItem(trvRundgaenge, usedGewerk)
                            If ContainerItem IsNot Nothing Then
                                ContainerItem.BringIntoView()
                            End If
                        End If
                        'Gewerksprodukt DOX-Element mit Inhalt
                        Dim newRGDOXElemHistID As Guid = DBLayer.InsertElementHist(ds, App_ParentItem.RgId, usedGewerk.ElemHistId, TempElement.DOX_TYPE_UID.ToString, Guid.NewGuid.ToString, DBLayer.RGElementType.DOXElem, 0, DOXContentname, TempElement.UID)
                        DBLayer.InsertElementHistDataFromTemplate(ds, newRGDOXElemHistID, TempElement.UID)
                        DBLayer.InsertElementHistData(ds, newRGDOXElemHistID, "IS_RELEVANT", "IS_RELEVANT", CStr(TempElement.IsRelevant), Item.RgId)

                        Dim innerOriginalRGDOX As New RundgangElement(App_ParentItem.RgId, App_ParentAbschId, newRGDOXElemHistID, TempElement.Name, DBLayer.RGElementType.DOXElem, "0", TempElement.UID.ToString, DOXContentname, False, False, usedGewerk, TempElement.IsRelevant)
                        usedGewerk.Items.Add(innerOriginalRGDOX)

                        Dim linkRGDOXElemHistID As Guid = DBLayer.InsertElementHist(ds, roomAppSpaceRG.RgId, roomAppSpaceRG.ElemHistId, TempElement.DOX_TYPE_UID.ToString, Guid.NewGuid.ToString, DBLayer.RGElementType.LINKElement, 0, DOXContentname, TempElement.UID, newRGDOXElemHistID)
                        NewElementToSelect = New RundgangElement(roomAppSpaceRG.RgId, roomAppSpaceRG.AbschnId, linkRGDOXElemHistID, TempElement.Name, DBLayer.RGElementType.LINKElement, "0", TempElement.UID.ToString, DOXContentname, False, False, TempElement.UID, "", newRGDOXElemHistID, roomAppSpaceRG, TempElement.IsRelevant)

                        roomAppSpaceRG.Items.Add(NewElementToSelect)
                        NewElementToSelect.IsSelected = True
                    End If
                End If
            Else
                ' Default path. If the target was created from the template's direct parent, only
                ' the template is inserted under it. Otherwise the list holds the whole template
                ' chain top down, and GetFirstElementToCreate removes the leading entries already
                ' present and returns the node to start under.
                Dim tpE As RundgangBase = Nothing
                Dim ToCreateList As New List(Of HierachicalTemplateElement)

                ToCreateList.Add(TempElement)

                'Item FK_Element_templ_UID hat denselben Wert wie das parent TemplateElement - dies kann nur passieren, wenn das Element aus einem anderen Abschn der Choice packet ist und auf einen anderen Inhalt linked
                If Not TempElement.Parent Is Nothing AndAlso App_ParentFK_ElementTempUID = TempElement.Parent.UID Then
                    tpE = App_ParentItem
                Else
                    Dim curT = TempElement.Parent
                    Do While Not curT Is Nothing
                        ToCreateList.Add(curT)
                        curT = curT.Parent
                    Loop
                    ToCreateList.Reverse()
                    tpE = GetFirstElementToCreate(RootElement, ToCreateList)
                End If

                ' Each template in the list is created under the previous one: tpE starts at the
                ' insert point and becomes the new node after each pass. Templates without a DOX
                ' type become DOXAPPSPACE nodes with NAME and IS_RELEVANT data and no content
                ' page; the others become DOXElem nodes. Every new node is selected in turn, so
                ' the last one created stays selected.
                For Each t As HierachicalTemplateElement In ToCreateList

                    Dim App_ParentRGElHistID As Guid = Guid.Empty
                    Dim tpEAbschID As Guid = Guid.Empty
                    If TypeOf tpE Is RundgangElement Then
                        App_ParentRGElHistID = CType(tpE, RundgangElement).ElemHistId
                        tpEAbschID = CType(tpE, RundgangElement).AbschnId
                    End If

                    Dim newRGElemHistID As Guid = DBLayer.InsertElementHist(ds, tpE.RgId, App_ParentRGElHistID, t.DOX_TYPE_UID.ToString, Guid.NewGuid.ToString, If(t.DOX_TYPE_UID = Guid.Empty, DBLayer.RGElementType.DOXAPPSPACE, DBLayer.RGElementType.DOXElem), 0, If(t.DOX_TYPE_UID = Guid.Empty, "", DOXContentname), t.UID)
                    If t.DOX_TYPE_UID = Guid.Empty Then
                        DBLayer.InsertElementHistData(ds, newRGElemHistID, "NAME", "Name", t.Name, Item.RgId)
                        DBLayer.InsertElementHistData(ds, newRGElemHistID, "IS_RELEVANT", "IS_RELEVANT", CStr(t.IsRelevant), Item.RgId)
                    End If

                    DBLayer.InsertElementHistDataFromTemplate(ds, newRGElemHistID, t.UID)


                    NewElementToSelect = New RundgangElement(tpE.RgId, tpEAbschID, newRGElemHistID, t.Name, If(t.DOX_TYPE_UID = Guid.Empty, DBLayer.RGElementType.DOXAPPSPACE, DBLayer.RGElementType.DOXElem), t.DOX_TYPE_UID.ToString, t.UID.ToString, DOXContentname, False, False, t.UID, tpE, t.IsRelevant)
                    NewElementToSelect.Icon = CType(DBLayer.SelectDoxImageFromType(ds, t.DOX_TYPE_UID), ImageSource)
                    tpE.Items.Add(NewElementToSelect)

                    NewElementToSelect.IsSelected = True

                    ' In Bestand rounds, each test definition returned for the template becomes a
                    ' DOXMT child of the new node. Its data goes under the keys that the type 40
                    ' branch of GetRundgangElementItem reads, and its label is "DEF_NAME
                    ' (INTERVALL_INT x INTERVALL)".
                    If rartid = RundgangArt.Bestand Then
                        Dim prueftable As DataTable = DBLayer.SelectTemplPruefungen(ds, t.UID, tpE.RgId)
                        If prueftable IsNot Nothing AndAlso prueftable.Rows.Count > 0 Then
                            For Each pr As DataRow In prueftable.Rows

                                Dim ElemHistId As Guid = DBLayer.InsertElementHist(ds, tpE.RgId, newRGElemHistID, pr.Item("UID").ToString, pr.Item("ASSIGN_UID").ToString, DBLayer.RGElementType.DOXMT, 0, "/Content/ElementBeurteilungB1300.xaml", Guid.Empty, Guid.Empty)
                                DBLayer.InsertElementHistData(ds, ElemHistId, "MTTYPE_TYPENAME", "Art", pr.Item("MTTYPE_TYPENAME").ToString, Item.RgId)
                                DBLayer.InsertElementHistData(ds, ElemHistId, "MTGRUNDLAGE_NAME", "Grundlage", pr.Item("MTGRUNDLAGE_NAME").ToString, Item.RgId)
                                DBLayer.InsertElementHistData(ds, ElemHistId, "DEF_NAME", "Name", pr.Item("DEF_NAME").ToString, Item.RgId)
                                DBLayer.InsertElementHistData(ds, ElemHistId, "DEF_DESCRIPTION", "Beschreibung", pr.Item("DESCRIPTION").ToString, Item.RgId)
                                DBLayer.InsertElementHistData(ds, ElemHistId, "DEF_COMMENT", "Kommentar", pr.Item("COMMENT").ToString, Item.RgId)
                                ' The NUMBER column is optional in the definitions result.
                                If prueftable.Columns.Contains("NUMBER") Then
                                    DBLayer.InsertElementHistData(ds, ElemHistId, "DEF_NUMBER", "Nummer", pr.Item("NUMBER").ToString, Item.RgId)
                                End If

                                DBLayer.InsertElementHistData(ds, ElemHistId, "ASSIGN_CATEGORY", "Kategorie", pr.Item("CATEGORY").ToString, Item.RgId)
                                DBLayer.InsertElementHistData(ds, ElemHistId, "ASSIGN_INTERVALL", "Interval", pr.Item("INTERVALL_INT").ToString, Item.RgId)
                                DBLayer.InsertElementHistData(ds, ElemHistId, "ITYPE_INTERVALLNAME", "Interval Name", pr.Item("INTERVALL").ToString, Item.RgId)

                                ' Any MTGRUNDLAGE_NAME containing "b13" in any letter case gives
                                ' True; all other names give False.
                                Dim isrelevant As Boolean = pr.Item("MTGRUNDLAGE_NAME").ToString.ToLower Like "*b13*"
                                DBLayer.InsertElementHistData(ds, ElemHistId, "IS_RELEVANT", "IS_RELEVANT", isrelevant.ToString, Item.RgId)

                                Dim nElemHist As New RundgangElement(tpE.RgId, tpEAbschID, ElemHistId, pr.Item("DEF_NAME").ToString & " (" & pr.Item("INTERVALL_INT").ToString & " x " & pr.Item("INTERVALL").ToString & ")", DBLayer.RGElementType.DOXMT, 0, pr.Item("ASSIGN_UID").ToString, "/Content/ElementBeurteilungB1300.xaml", False, False, CType(pr.Item("UID"), Guid), NewElementToSelect, isrelevant)
                                NewElementToSelect.Items.Add(nElemHist)
                            Next
                        End If
                    End If

                    tpE = NewElementToSelect
                Next
            End If
        End If

        If filterChanged Then
            chkShowRelevante.IsChecked = showRel
            chkShowNotBewertet.IsChecked = showNot
            chkShowBewertet.IsChecked = showBewertet
        End If

        ' Expands every ancestor up to the root so the tree can generate a container for the new
        ' node.
        If Not NewElementToSelect Is Nothing Then
            Dim pItem As RundgangBase = NewElementToSelect.Parent
            Do While Not pItem Is Nothing
                pItem.IsExpanded = True
                pItem = pItem.Parent
            Loop
        Else
            MsgBox("Das Element konnte nicht in das übergeordnete Element hinzugefügt werden.", MsgBoxStyle.OkOnly, "Element hinzufügen")
            Exit Sub
        End If

        ' Lets pending UI messages run so the expansion can take effect before ContainerFromItem
        ' looks for the new node's container.
        System.Windows.Forms.Application.DoEvents()
        If Root.ElementTreeVisible Then
            Dim ContainerItem = ModTreeViewExtensions.ContainerFromItem(trvRundgaenge, NewElementToSelect)
            If ContainerItem IsNot Nothing Then
                ContainerItem.BringIntoView()
            End If
        End If

        MsgBox("Element erfolgreich hinzugefügt.", MsgBoxStyle.OkOnly, "Element hinzufügen")
    End Sub

    ''' <summary>
    ''' Finds where an insert along a template chain starts. At each level it scans the non-deleted
    ''' RundgangElement children for one whose FK_ElementTemplUID equals some entry j, removes
    ''' entries 0..j in place, and continues below that child. It returns the current node when one
    ''' entry is left or nothing matches. Example: for [R, G, T] with an existing child made from G,
    ''' j = 1 leaves [T] under that child.
    ''' </summary>
    Private Function GetFirstElementToCreate(RootElement As RundgangBase, Templatelist As List(Of HierachicalTemplateElement)) As RundgangBase
        If Templatelist.Count > 1 Then
            For Each ri As RundgangBase In RootElement.Items
                If ri.IsDeleted = False AndAlso TypeOf ri Is RundgangElement Then
                    Dim rei As RundgangElement = CType(ri, RundgangElement)
                    For j = 0 To Templatelist.Count - 1
                        If Templatelist.Item(j).UID = rei.FK_ElementTemplUID Then
                            'Falls Einfügepunkt gefunden, entferne alle oberen Knoten
                            For jj = j To 0 Step -1
                                Templatelist.RemoveAt(jj)
                            Next
                            Return GetFirstElementToCreate(ri, Templatelist)
                        End If
                    Next
                End If
            Next
        End If

        Return RootElement
    End Function

    ''' <summary>
    ''' Inserts the dragged template under the element at the drop point. DragOver decides which
    ''' targets show a copy effect; Drop itself does not check again.
    ''' </summary>
    Private Sub trvRundgänge_Drop(ByVal sender As Object, ByVal e As DragEventArgs) Handles trvRundgaenge.Drop
        Dim Pt As Point = e.GetPosition(sender)
        Dim SourceItem = GetItemAtLocation(sender, Pt)
        Dim App_ParentItem = CType(CType(SourceItem, FrameworkElement).DataContext, RundgangElement)
        Dim TempElement As HierachicalTemplateElement = CType(e.Data.GetData(GetType(HierachicalTemplateElement)), HierachicalTemplateElement)
        If TempElement Is Nothing Then
            TempElement = CType(e.Data.GetData(GetType(HierachicalTemplateElementFlaeche)), HierachicalTemplateElement)
        End If
        InsertElement(TempElement, App_ParentItem)
    End Sub


    ''' <summary>
    ''' Climbs Parent links to the top template of the chain; a top template returns itself.
    ''' </summary>
    Private Function GetAppspaceTemplateNode(tTemplate As HierachicalTemplateElement) As HierachicalTemplateElement
        While Not tTemplate.Parent Is Nothing
            tTemplate = tTemplate.Parent
        End While
        Return tTemplate
    End Function

    ''' <summary>
    ''' Climbs while a grandparent exists, giving the ancestor directly below the top template: for
    ''' R &gt; G &gt; T it returns G for T and for G, and R for R.
    ''' </summary>
    Private Function GetGewerkTemplateNode(tTemplate As HierachicalTemplateElement) As HierachicalTemplateElement
        While Not tTemplate.Parent Is Nothing AndAlso Not tTemplate.Parent.Parent Is Nothing
            tTemplate = tTemplate.Parent
        End While
        Return tTemplate
    End Function

    ''' <summary>
    ''' Returns the first direct child whose Bezeichnung equals the name exactly, matching letter
    ''' case, or Nothing. Every child is cast to RundgangElement.
    ''' </summary>
    Private Function GetRootAppspace(Rundgang As RundgangBase, AppSpaceName As String) As RundgangElement
        If Rundgang.Items.Count > 0 Then
            For Each ri As RundgangElement In Rundgang.Items
                If ri.Bezeichnung = AppSpaceName Then
                    Return ri
                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Compares the template UID text with each child's FK_ElementId after upper-casing both, so
    ''' letter case in the stored id does not matter; returns the first match or Nothing.
    ''' </summary>
    Private Function HasRoomAppspace(TreeItem As TreeViewItem, AppSpaceTemplate As HierachicalTemplateElement) As RundgangElement
        If TreeItem.HasItems Then
            For Each rd As RundgangElement In TreeItem.Items
                If AppSpaceTemplate.UID.ToString.ToUpper = rd.FK_ElementId.ToUpper Then
                    Return rd
                End If
            Next
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Same match as HasRoomAppspace, but over the children of an app-space node.
    ''' </summary>
    Private Function HasAppspaceGewerk(AppSpace As RundgangElement, GewerkTemplate As HierachicalTemplateElement) As RundgangElement
        If AppSpace.Items.Count > 0 Then
            For Each rd As RundgangElement In AppSpace.Items
                If GewerkTemplate.UID.ToString.ToUpper = rd.FK_ElementId.ToUpper Then
                    Return rd
                End If
            Next
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Climbs Parent links to the node without a parent, the root of the tree that holds TreeItem.
    ''' </summary>
    Private Function GetRootElement(TreeItem As RundgangBase) As RundgangBase
        While Not TreeItem.Parent Is Nothing
            TreeItem = TreeItem.Parent
        End While

        Return TreeItem
    End Function


    ''' <summary>
    ''' Methode findet das Element im Baum, welches dem gesuchten entspricht, wobei nach ElemHistId gesucht wird...
    ''' </summary>
    ''' <param name="Item">Element welches gecheckt wird, ob es das gesuchte Element ist (Root)</param>
    ''' <param name="ElemHistId">Suchkriterium</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function FindOriginalElement(Item As RundgangBase, ElemHistId As Guid) As RundgangElement
        ' Depth first, parents before children. A node matches only if it is a DOXElem with the
        ' given id; other nodes with that id are searched through but not returned. The first
        ' match wins, and Nothing is returned when there is none.
        Dim foundElement As RundgangElement = Nothing

        If TypeOf Item Is RundgangElement AndAlso (CType(Item, RundgangElement).RGElementType = DBLayer.RGElementType.DOXElem AndAlso CType(Item, RundgangElement).ElemHistId = ElemHistId) Then
            Return CType(Item, RundgangElement)
        Else
            'Untersuchen der Kinder
            If Item.Items.Count > 0 Then
                For Each ri As RundgangElement In Item.Items
                    foundElement = FindOriginalElement(ri, ElemHistId)
                    If Not foundElement Is Nothing Then
                        Return foundElement
                    End If
                Next
            End If
            Return foundElement
        End If
    End Function

    ''' <summary>
    ''' Hit-tests the point, then takes the hit element's logical parent if that is a TreeViewItem,
    ''' otherwise follows TemplatedParent links upward. Returns Nothing when nothing is hit, the hit
    ''' is not a FrameworkElement, or no TreeViewItem lies on that chain.
    ''' </summary>
    Private Function GetItemAtLocation(ByVal element As FrameworkElement,
                                      ByVal location As Point) As Object
        Dim hitTestResults = VisualTreeHelper.HitTest(element, location)
        If (hitTestResults Is Nothing) Then
            Return Nothing
        End If
        Dim visualHit = TryCast(hitTestResults.VisualHit, FrameworkElement)
        If (visualHit Is Nothing) Then
            Return Nothing
        End If

        Dim TreeparentItem As TreeViewItem = TryCast(visualHit.Parent, TreeViewItem)
        If TreeparentItem Is Nothing Then
            TreeparentItem = GetTemplatedParent(visualHit)
        End If
        Return TreeparentItem
    End Function

    ''' <summary>
    ''' Ends with the first TreeViewItem found, or with Nothing once the chain runs out or reaches
    ''' something that is not a FrameworkElement.
    ''' </summary>
    Private Function GetTemplatedParent(ByVal frameworkElement As FrameworkElement) As Object
        If (frameworkElement Is Nothing) Then
            Return Nothing
        End If

        ' Im Preventativ (Flächenkatalog und auch Raum)
        Dim NewItem As TreeViewItem = TryCast(frameworkElement.TemplatedParent, TreeViewItem)
        If Not NewItem Is Nothing Then
            Return NewItem
        End If

        Return GetTemplatedParent(TryCast(frameworkElement.TemplatedParent, FrameworkElement))
    End Function

#End Region

    ''' <summary>
    ''' Shared by tree and list menus; the sender decides which view's selection is used. After
    ''' confirmation the element is marked deleted in the database and on its node, and a selected
    ''' round is ignored.
    ''' </summary>
    Private Sub mnuDeleteItem_Click(sender As Object, e As RoutedEventArgs) Handles mnuDeleteItem.Click, mnuListDeleteItem.Click
        If MsgBox("Wollen Sie dieses Element wirklich löschen?", MsgBoxStyle.YesNo, "Element löschen...") = MsgBoxResult.Yes Then
            Dim elem As RundgangElement = TryCast(If(sender Is mnuListDeleteItem, lstRundgaenge.SelectedItem, trvRundgaenge.SelectedItem), RundgangElement)
            If Not elem Is Nothing Then
                'Element in der Datenbank als gelöscht markieren
                DBLayer.DeleteRGElement(DBLayer.DataSource, elem.ElemHistId)

                'Element als gelöscht markieren, wird mit IsEnabled Binding automatisch deaktiviert (Rote Markierung im Baum)
                elem.IsDeleted = True

            End If
        End If
    End Sub


    ''' <summary>
    ''' Mirror of delete: restores the element in the database and clears IsDeleted on the node
    ''' selected in the view that owns the menu.
    ''' </summary>
    Private Sub mnuRestoreItem_Click(sender As Object, e As RoutedEventArgs) Handles mnuRestoreItem.Click, mnuListRestoreItem.Click
        If MsgBox("Wollen Sie dieses Element wirklich wiederherstellen?", MsgBoxStyle.YesNo, "Element wiederherstellen...") = MsgBoxResult.Yes Then
            Dim elem = TryCast(If(sender Is mnuListRestoreItem, lstRundgaenge.SelectedItem, trvRundgaenge.SelectedItem), RundgangElement)
            If Not elem Is Nothing Then
                DBLayer.RestoreRGElement(DBLayer.DataSource, elem.ElemHistId)
                elem.IsDeleted = False
            End If
        End If
    End Sub


    ''' <summary>
    ''' New search: collects every node whose Header contains the filter, ignoring case, along with
    ''' the ancestors to expand for it, then shows the count and the first hit. A matching round is
    ''' stored with itself as its only entry. Characters such as *, ?, # and [ in the filter act as
    ''' Like pattern characters.
    ''' </summary>
    Private Sub FindElement(Filter As String)
        m_CurrentFoundItem = Nothing
        m_FoundElements = New Dictionary(Of RundgangBase, List(Of RundgangBase))

        For Each item As RundgangBase In trvRundgaenge.Items
            If item.Header.ToLower Like "*" & Filter.ToLower & "*" Then
                m_FoundElements.Add(item, New List(Of RundgangBase)(New RundgangBase() {item}))
            End If
            ' The recursion runs into every round, whether the round itself matched or not.
            FindElement(item, Filter)
        Next

        If m_FoundElements IsNot Nothing AndAlso m_FoundElements.Count > 0 Then
            lFoundCount.Content = CStr(m_FoundElements.Count) & " gefunden"
            m_CurrentFoundItem = m_FoundElements.Keys(0)
            ShowItem(m_CurrentFoundItem, m_FoundElements.Item(m_CurrentFoundItem))
        Else
            lFoundCount.Content = "0 gefunden"
        End If

        txtFilter.Focus()
    End Sub

    ''' <summary>
    ''' Walks each node's SortedItems view. parents is the path from the round down to Element;
    ''' matches at one level share that list, and each child gets its own copy for deeper levels.
    ''' Example: RG &gt; A &gt; B with filter "b" stores B with [RG, A]. An ArgumentException, from
    ''' Add with a key already present or from an invalid Like pattern, is caught by Search.
    ''' </summary>
    Private Sub FindElement(Element As RundgangBase, filter As String, Optional ByVal parents As List(Of RundgangBase) = Nothing)
        If parents Is Nothing Then
            parents = New List(Of RundgangBase)
        End If
        If Not parents.Contains(Element) Then
            parents.Add(Element)
        End If

        For Each item As RundgangBase In Element.SortedItems.View
            If item.Header.ToLower Like "*" & filter.ToLower & "*" Then
                m_FoundElements.Add(item, parents)
            End If
            FindElement(item, filter, New List(Of RundgangBase)(parents))
        Next
    End Sub

    ''' <summary>
    ''' In tree mode the ancestors are expanded first so the item can get a container; list mode
    ''' ignores parents because SelectItemInListView builds the path itself.
    ''' </summary>
    Private Sub ShowItem(item As RundgangBase, Optional ByVal parents As List(Of RundgangBase) = Nothing)
        If trvRundgaenge.Visibility = Visibility.Visible Then
            If parents IsNot Nothing Then

                For Each rParent As RundgangBase In parents
                    rParent.IsExpanded = True
                Next
            End If
            SelectItemInTreeView(item)
        Else
            SelectItemInListView(item)
        End If
    End Sub
    Private Sub txtFilter_KeyDown_1(sender As Object, e As KeyEventArgs)
    End Sub

    Private Sub trvRundgaenge_RequestBringIntoView(sender As Object, e As RequestBringIntoViewEventArgs)
    End Sub

    Private Sub chkShowBewertet_Click(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub chkShowNotBewertet_Click(sender As Object, e As RoutedEventArgs)

    End Sub

    ''' <summary>
    ''' Restore is enabled only for deleted elements and delete only for the others; with no element
    ''' selected both stay off.
    ''' </summary>
    Private Sub cmTreeMenu_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs) Handles trvRundgaenge.ContextMenuOpening
        Dim elem As RundgangElement = TryCast(Me.trvRundgaenge.SelectedItem, RundgangElement)
        If Not elem Is Nothing Then
            mnuRestoreItem.IsEnabled = elem.IsDeleted
            mnuDeleteItem.IsEnabled = Not elem.IsDeleted
        Else
            mnuRestoreItem.IsEnabled = False
            mnuDeleteItem.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the breadcrumb from the round down to item's parent, points the list at the
    ''' parent's children and selects item. For B in RG &gt; A &gt; B, GetParents gives [A, RG],
    ''' reversed to [RG, A], so buttons "RG" and "A" appear and the list shows A's children. The new
    ''' breadcrumb has no button for the list of all rounds, and a round as item leaves the
    ''' breadcrumb and list unchanged.
    ''' </summary>
    Private Sub SelectItemInListView(item As RundgangBase)
        Try
            If Not item Is Nothing Then
                Dim Parents As List(Of RundgangBase) = GetParents(item)
                If Not Parents Is Nothing AndAlso Parents.Count > 0 Then
                    m_BCButtonDict.Clear()
                    wpBreadCrumb.Children.Clear()
                    Parents.Reverse()

                    For Each eP As RundgangBase In Parents
                        If Not eP Is Nothing Then
                            AddButtonToBreadCrumb(eP.SortedItems.View, eP.Header)
                        End If

                    Next

                    Dim fitem = Parents.Item(Parents.Count - 1)
                    If Not fitem Is Nothing Then
                        lstRundgaenge.ItemsSource = fitem.SortedItems.View

                    End If

                End If

                item.IsSelected = True


                ' Waits until the dispatcher has run work queued above Background priority, such
                ' as layout, so a container for item can exist before it is looked up.
                Application.Current.Dispatcher.Invoke(DispatcherPriority.Background, Sub()
                                                                                     End Sub)
                Dim ContainerItem = CType(lstRundgaenge.ItemContainerGenerator.ContainerFromItem(item), ListViewItem)
                If ContainerItem IsNot Nothing Then
                    ContainerItem.BringIntoView()
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

#Region "Properties"

#End Region

#Region "Methods"
    Private Sub SelectItemInTreeView(item As RundgangBase)
        Try
            If Not item Is Nothing Then
                item.IsSelected = True

                ' Same dispatcher wait as in SelectItemInListView, done before the container
                ' lookup.
                Application.Current.Dispatcher.Invoke(DispatcherPriority.Background, Sub()
                                                                                     End Sub)
                Dim ContainerItem = ModTreeViewExtensions.ContainerFromItem(trvRundgaenge, item)
                If ContainerItem IsNot Nothing Then
                    ContainerItem.BringIntoView()
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the parents nearest first and the root last, built recursively; an item without a
    ''' parent gives an empty list.
    ''' </summary>
    Private Function GetParents(item As RundgangBase) As List(Of RundgangBase)
        Dim retList As New List(Of RundgangBase)
        If Not item Is Nothing AndAlso Not item.Parent Is Nothing Then
            retList.Add(item.Parent)

            retList.AddRange(GetParents(item.Parent))
        End If
        Return retList
    End Function
#End Region

    ''' <summary>
    ''' Tree and list grid are each flipped between Visible and Hidden on their own, so they swap
    ''' only while one is shown and the other hidden; a Collapsed state stays as it is. The
    ''' selection of the view being hidden is carried into the other one.
    ''' </summary>
    Private Sub btnChangeStyle_Click(sender As Object, e As RoutedEventArgs)
        If trvRundgaenge.Visibility = Visibility.Visible Then
            trvRundgaenge.Visibility = Visibility.Hidden

            If trvRundgaenge.SelectedItem IsNot Nothing AndAlso TypeOf trvRundgaenge.SelectedItem Is RundgangBase Then

                SelectItemInListView(CType(trvRundgaenge.SelectedItem, RundgangBase))
            End If
        ElseIf trvRundgaenge.Visibility = Visibility.Hidden Then
            trvRundgaenge.Visibility = Visibility.Visible
        End If

        If gridListe.Visibility = Visibility.Visible Then
            gridListe.Visibility = Visibility.Hidden

            If lstRundgaenge.SelectedItem IsNot Nothing AndAlso TypeOf lstRundgaenge.SelectedItem Is RundgangBase Then
                SelectItemInTreeView(CType(lstRundgaenge.SelectedItem, RundgangBase))
            End If
        ElseIf gridListe.Visibility = Visibility.Hidden Then
            gridListe.Visibility = Visibility.Visible
        End If

    End Sub

    ''' <summary>
    ''' Drills into the selected node: adds a breadcrumb button for it and shows its children in the
    ''' list.
    ''' </summary>
    Private Sub lstRundgaenge_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        If lstRundgaenge.SelectedItem IsNot Nothing AndAlso TypeOf lstRundgaenge.SelectedItem Is RundgangBase Then
            Dim currentItem As RundgangBase = CType(lstRundgaenge.SelectedItem, RundgangBase)
            AddButtonToBreadCrumb(currentItem.SortedItems.View, CType(lstRundgaenge.SelectedItem, RundgangBase).Header)
            lstRundgaenge.ItemsSource = currentItem.SortedItems.View

        End If
    End Sub

    ''' <summary>
    ''' Adds a button labelled Content and records which items the list shows when it is clicked.
    ''' Every button after the first is preceded by a "-" separator.
    ''' </summary>
    Private Sub AddButtonToBreadCrumb(Items As IEnumerable, Content As Object)

        If wpBreadCrumb.Children.Count > 0 Then
            Dim txt As New TextBlock
            txt.Text = "-"
            txt.Margin = New Thickness(2, 0, 2, 0)
            txt.Padding = New Thickness()
            txt.VerticalAlignment = VerticalAlignment.Center
            wpBreadCrumb.Children.Add(txt)
        End If

        Dim b As New Button

        b.Content = Content
        b.Margin = New Thickness(5, 3, 5, 3)
        b.VerticalAlignment = VerticalAlignment.Center
        wpBreadCrumb.Children.Add(b)
        m_BCButtonDict.Add(b, Items)
        AddHandler b.Click, AddressOf BreadCrumbButton_Click
    End Sub

    ''' <summary>
    ''' Maps each breadcrumb button to the items the list shows for it. Entries go away with their
    ''' buttons in BreadCrumbButton_Click, and the whole map is cleared whenever the breadcrumb is
    ''' rebuilt.
    ''' </summary>
    Private m_BCButtonDict As New Dictionary(Of Button, IEnumerable)

    ''' <summary>
    ''' Goes back to a breadcrumb level: shows that button's items and removes every later separator
    ''' and button, with their dictionary entries. Example: [Rundgänge]-[RG]-[A], clicking RG
    ''' removes "-" and [A]. Removals are collected first because Children cannot change while it is
    ''' being enumerated.
    ''' </summary>
    Private Sub BreadCrumbButton_Click(sender As Object, e As RoutedEventArgs)
        Dim bt As Button = CType(sender, Button)

        lstRundgaenge.ItemsSource = m_BCButtonDict.Item(bt)
        Dim afterClick As Boolean = False
        Dim DeleteList As New List(Of UIElement)
        'Entfernen der Buttons
        For Each udb As UIElement In wpBreadCrumb.Children

            If afterClick Then
                DeleteList.Add(udb)
            ElseIf udb Is bt Then
                afterClick = True
            End If
        Next
        DeleteList.ForEach(Sub(Element)
                               If TypeOf Element Is Button Then
                                   m_BCButtonDict.Remove(CType(Element, Button))
                               End If
                               wpBreadCrumb.Children.Remove(Element)
                           End Sub)

    End Sub


    ''' <summary>
    ''' Enter runs the same search as the text box button.
    ''' </summary>
    Private Sub txtFilter_KeyUp(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            Search()
        End If
    End Sub

    ''' <summary>
    ''' Changed text starts a new search; the same text steps to the next hit in key order and wraps
    ''' after the last hit with a message. With three hits and the third shown, index 3 is not below
    ''' 3, so it wraps to 0 and shows the first. If the current hit is no longer a key, the first
    ''' hit is shown.
    ''' </summary>
    Private Sub Search()
        If Not m_CurrentSearchText = txtFilter.Text Then
            m_CurrentSearchText = txtFilter.Text
            Try
                FindElement(m_CurrentSearchText)
            Catch ex As ArgumentException
                m_FoundElements = Nothing
                m_CurrentFoundItem = Nothing
                lFoundCount.Content = "0 gefunden"
            End Try
        ElseIf Not m_FoundElements Is Nothing AndAlso m_FoundElements.Count > 0 Then
            Dim newIndex As Integer = 0
            If Not m_CurrentFoundItem Is Nothing AndAlso m_FoundElements.ContainsKey(m_CurrentFoundItem) Then
                newIndex = m_FoundElements.Keys.ToList.IndexOf(m_CurrentFoundItem) + 1
                If newIndex >= m_FoundElements.Count Then
                    newIndex = 0
                    MsgBox("Das Ende der Suche wurde erreicht!", MsgBoxStyle.Information, "Suche...")
                End If
            End If

            If newIndex < m_FoundElements.Count Then
                m_CurrentFoundItem = m_FoundElements.Keys.ElementAt(newIndex)
                ShowItem(m_CurrentFoundItem, m_FoundElements.Item(m_CurrentFoundItem))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the chosen file as the global data source, applies the checkbox rule, rebuilds
    ''' Rundgaenge from all its round rows, and resets both views and the breadcrumb as
    ''' LoadRundgaenge does, without raising LoadTreeCompleted. If opening fails and LastError is
    ''' set, the error is shown and the shown rounds stay as they were.
    ''' </summary>
    Private Sub cmbRundgaenge_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If cmbRundgaenge.SelectedItem IsNot Nothing AndAlso TypeOf cmbRundgaenge.SelectedItem Is DataRowView Then
            Dim dre As DataRowView = CType(cmbRundgaenge.SelectedItem, DataRowView)
            Dim ds As New TORTERIOSqlCEServerDS(dre.Item("FILE").ToString)
            DBLayer.DataSource = ds
            If Not ds.OpenConnection Then
                If ds.LastError IsNot Nothing Then
                    MsgBox(ds.LastError.ToString)
                    Exit Sub
                End If
            End If
            Dim dt As DataTable = DBLayer.SelectRundgang(ds)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                If dt.Rows.Item(0)("RG_TYP_ID") = RundgangArt.Bestand Then
                    Me.chkShowRelevante.Visibility = XamlResManVis.GetResourceVisibility("BGH.ElementTree.CheckBox.Visibility$SHOW_RELEVANTE")
                    Me.chkShowRelevante.IsChecked = True
                Else
                    Me.chkShowRelevante.Visibility = Visibility.Collapsed
                    Me.chkShowRelevante.IsChecked = False
                End If
            End If
            Rundgaenge.ForEach(Sub(rg) rg.ReleaseUpdateVisibility())
            Rundgaenge.Clear()
            GoThroughRundgangTable(ds, dt, dre.Item("FILE").ToString)

            ' The caches are emptied after the build so that the next build can add the round ids
            ' again.
            m_RaumdatenCache.Clear()
            m_ElementDatenCache.Clear()

            ' Setting ItemsSource to Nothing first makes both views drop and re-read the list;
            ' assigning the same List instance again would not refresh them, since it sends no
            ' change notices.
            trvRundgaenge.ItemsSource = Nothing
            lstRundgaenge.ItemsSource = Nothing

            trvRundgaenge.ItemsSource = Rundgaenge
            lstRundgaenge.ItemsSource = Rundgaenge
            m_BCButtonDict.Clear()
            wpBreadCrumb.Children.Clear()
            Me.AddButtonToBreadCrumb(Me.Rundgaenge, TORTERIOResourceManager.SR.GetResource("BGH.Text$RUNDGAENGE"))

            If trvRundgaenge.Items.Count > 0 Then
                Dim firstItem = CType(trvRundgaenge.ItemContainerGenerator.ContainerFromItem(trvRundgaenge.Items(0)), TreeViewItem)
                If firstItem IsNot Nothing Then
                    firstItem.IsSelected = True
                End If
            End If

            If lstRundgaenge.Items.Count > 0 Then
                Dim firstItem = CType(lstRundgaenge.ItemContainerGenerator.ContainerFromItem(lstRundgaenge.Items(0)), ListViewItem)
                If firstItem IsNot Nothing Then
                    firstItem.IsSelected = True
                End If
            End If


        End If
    End Sub

    Private Sub chkShowRelevante_Click(sender As Object, e As RoutedEventArgs)

    End Sub
End Class
