' Hosts a user control that lists properties and objects, facility lists and tours (RG) in grids,
' with a combo box switching between list types. The constructor localizes captions, prepares the
' grids and fills the list-type table, choosing the start entry from a stored user setting. The
' Load handler then applies the security policy, fills the property grid and the rooms, and
' adjusts the surrounding layout. LoadView applies a saved column layout, filter and sort to
' whichever grid belongs to the chosen list type. The Selected… properties read the checked rows
' of the tour and room tables and return them as quoted strings.
Imports TORTERIO
Imports TORTERIO.Tools
Imports TORTERIO.XMLStructure
Imports System.Xml.Serialization
Imports System.Collections.Generic
Imports Secure.Interface
Imports TORTERIO.PlugInLib
Imports TORTERIO.BLL
Imports TORTERIO.BLL.PMFassade
Imports TORTERIO.BLL.Localization
Imports TORTERIO.Wpf.Controls
Imports System.ComponentModel
Imports System.Linq
Imports TORTERIO.ADGV
Imports TORTERIO.RKVView.CommonUIControls
Imports TORTERIO.RKVView.CommonUIControls.Tools
Imports TORTERIO.Localization
Imports TORTERIO.DocServerLib2
Imports TORTERIO.RKVView.BLL
Imports TORTERIO.RKVView.CommonUIControls.Classes
Imports TORTERIOPlugIn
Imports System.Windows.Forms.ListBox
Imports System.Windows.Forms
Imports TORTERIO.DBTools

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class ucRGList
    Inherits System.Windows.Forms.UserControl

    'RG selected

    Private m_RejectEvents As Boolean = False
    Private m_UIDNameConverter As New UIDNameConverter

    Public ReadOnly Property ListType As ListTypes
        Get
            ' m_LastListType starts as Liegenschaftsliste, so that value is returned until it is
            ' changed.
            Return m_LastListType
        End Get
    End Property

    Public Property SelectedAnlagenList As String
        Get
            Return _SelectedAnlagenList
        End Get
        Set(value As String)
            _SelectedAnlagenList = value
        End Set
    End Property

    Public ReadOnly Property LiegObjList As DataGridView
        Get
            Return dgLiegObjList
        End Get
    End Property

    Public ReadOnly Property AnlagenList As DataGridView
        Get
            Return dgAnlagenList
        End Get
    End Property

    ''' <summary>
    ''' Returns the RG_ID of every checked tour row, each in single quotes and comma-separated, in
    ''' the shape of a SQL IN list. Returns an empty string only when the tour table itself is
    ''' missing.
    ''' </summary>
    Public ReadOnly Property SelectedRGIds As String
        Get
            If m_RgTable IsNot Nothing Then
                Dim sIDs As String = ""
                For Each dr As DataRow In m_RgTable.Rows
                    ' Rows with a DBNull IS_CHECKED are skipped, so they count as unchecked.
                    If Not IsDBNull(dr("IS_CHECKED")) AndAlso dr("IS_CHECKED") = True Then
                        sIDs = sIDs & "'" & dr("RG_ID").ToString & "'"
                    End If
                Next
                If sIDs <> String.Empty Then
                    ' The ids are appended as 'a''b', so each pair of adjacent quotes marks a
                    ' boundary: 'a''b' becomes 'a','b'.
                    Return sIDs.Replace("''", "','")
                Else
                    ' With no row checked, a single fixed quoted id is returned instead of an
                    ' empty string, so a list built from it is never empty.
                    Return "'00000000-0000-0000-0000-000000000000'"
                End If
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' Joins the BESCHREIBUNG of the checked tour rows for display, using the same quote-boundary
    ''' trick as SelectedRGIds.
    ''' </summary>
    Public ReadOnly Property SelectedRGBeschreibung As String
        Get
            If m_RgTable IsNot Nothing Then
                Dim sText As String = ""
                For Each dr As DataRow In m_RgTable.Rows
                    If Not IsDBNull(dr("IS_CHECKED")) AndAlso dr("IS_CHECKED") = True Then
                        sText = sText & "'" & dr("BESCHREIBUNG").ToString & "'"
                    End If
                Next
                If sText <> String.Empty Then
                    ' 'A''B' becomes 'A, B', and Trim then drops the outer quotes, giving A, B.
                    Return sText.Replace("''", ", ").Trim("'"c)
                Else
                    Return String.Empty
                End If
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' Builds the same quoted, comma-separated list from the EL_ID of the checked room rows.
    ''' </summary>
    Public ReadOnly Property SelectedRooms As String
        Get
            If m_RoomTable IsNot Nothing Then
                Dim sIDs As String = ""
                For Each dr As DataRow In m_RoomTable.Rows
                    If Not IsDBNull(dr("IS_CHECKED")) AndAlso dr("IS_CHECKED") = True Then
                        sIDs = sIDs & "'" & dr("EL_ID").ToString & "'"
                    End If
                Next
                If sIDs <> String.Empty Then
                    Return sIDs.Replace("''", "','")
                Else
                    ' With no checked room, or no room table, the result is a pair of quotes, that
                    ' is one empty quoted value rather than an empty string.
                    Return "''"
                End If
            Else
                Return "''"
            End If
        End Get
    End Property

    Public ReadOnly Property ListTypesView As DataView
        Get
            If m_ListTypes IsNot Nothing Then
                Return m_ListTypes.DefaultView
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public Sub New()
        MyBase.New()

        'Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        'Ab hier können Initialisierungen durchgeführt werden.
        chkShowClosed.Text = TORTERIOResourceManager.SR.GetResource("BGH.Text$SHOWCLOSED")
        chkShowDeleted.Text = TORTERIOResourceManager.SR.GetResource("BGH.Text$SHOWDELETED")
        chkShowDetails.Text = TORTERIOResourceManager.SR.GetResource("BGH.Text$SHOWDETAILS")

        'RG Grid Header
        colTyp.HeaderText = TORTERIOResourceManager.SR.GetResource("BGH.Text$RUNDGANGSTYP")
        colArt.HeaderText = TORTERIOResourceManager.SR.GetResource("BGH.Text$RUNDGANGSART")

        'Menü
        mnuEnableEmptyRGForGO.Text = TORTERIOResourceManager.SR.GetResource("BGH.Text$ENABLEEMPTYRGFORGO")

        Label1.Text = TORTERIOResourceManager.SR.GetResource("BGH.Text$RUNDGAENGE")
        chkShowRGOnly.Text = TORTERIOResourceManager.SR.GetResource("BGH.Text$NURLIEGMITRG")
        Label3.Text = TORTERIOResourceManager.SR.GetResource("BGH.Text$RGPERS1")
        lbElektro.Text = TORTERIOResourceManager.SR.GetResource("BGH.Text$RGPERS2")
        lbHKLS.Text = TORTERIOResourceManager.SR.GetResource("BGH.Text$RGPERS3")
        lbSonstige.Text = TORTERIOResourceManager.SR.GetResource("BGH.Text$RGPERS4")

        ' The data source is taken from the active project once, here, and every later query in
        ' this control uses it.
        _dataSource = XMLProject.ActiveProject.DefaultDataSource

        'Einige Unterelemente brauchen noch die Service Provider
        dgLiegObjList.AutoGenerateColumns = False
        dgAnlagenList.AutoGenerateColumns = False
        dgRGList.AutoGenerateColumns = False
        dgRooms.AutoGenerateColumns = False

        DataGridViewServiceProvider.Register(dgLiegObjList)
        DataGridViewServiceProvider.Register(dgRGList)
        DataGridViewServiceProvider.Register(dgRooms)

        DataGridViewServiceProvider.StyleDataGrid(dgRGList)
        DataGridViewServiceProvider.StyleDataGrid(dgRooms)

        HighDPIInfo.CorrectDPIScaleForControl(Me.dgAnlagenList)
        HighDPIInfo.CorrectDPIScaleForControl(splMain, splRGList) 'use icons of the right size

#Region "Listtypen festlegen"
        'Merken, welche Liste beim Start standardmässig angezeigt werden soll
        Dim ListType As String = PropertyService.Get(Of String)("RKVView.Begehung.StartupList", "1")
        Dim AnlToSelect As String = String.Empty
        ' "2" gives index 1. A value such as "3;X" is not numeric, so the index starts at 0 and is
        ' only changed if a facility list named X is found below.
        Dim ListIndexToSelect As Double = If(IsNumeric(ListType), CDbl(ListType) - 1, 0)
        If ListType.StartsWith("3;") Then AnlToSelect = ListType.Split(";"c)(1)

        'Listtypen laden
        m_ListTypes = New DataTable
        m_ListTypes.Columns.Add("ListType")
        m_ListTypes.Columns.Add("Name")
        m_ListTypes.Columns.Add("AppSpace_UID")
        ' t holds the zero-based index of the row added last, so it can be used directly as a
        ' combo index.
        Dim t As Integer = -1
        ' Each enum value must be handled here. A new ListTypes member without its own Case
        ' reaches Case Else and makes the constructor throw.
        For Each sTyp As ListTypes In [Enum].GetValues(GetType(ListTypes))
            Select Case sTyp
                Case ucRGList.ListTypes.Liegenschaftsliste
                    m_ListTypes.Rows.Add(CInt(sTyp), [Enum].GetName(GetType(ucRGList.ListTypes), sTyp))
                    t += 1
                Case ucRGList.ListTypes.Rundgangsliste
                    m_ListTypes.Rows.Add(CInt(sTyp), TORTERIOResourceManager.SR.GetResource("BGH.Text$RUNDGANGSLISTE"))
                    t += 1
                Case ucRGList.ListTypes.Anlagenliste
                    ' One facility list row is added per type returned by the database. If the
                    ' query returns nothing, this list type adds no rows.
                    Dim anlTypes As DataTable = DBLayer.SelectAnlagenListTypes(_dataSource)
                    If anlTypes IsNot Nothing AndAlso anlTypes.Rows.Count > 0 Then
                        For Each dr As DataRow In anlTypes.Rows
                            ' The prefix is stripped, and the result serves both as the display
                            ' name and as the AppSpace_UID column.
                            Dim sType As String = dr("name").ToString.Replace("BGHRootHIDs_", "")
                            m_ListTypes.Rows.Add(CInt(sTyp), sType, sType)
                            t += 1
                            ' The name comparison ignores case. If several names match, the last
                            ' match wins.
                            If sType.ToLower = AnlToSelect.ToLower Then ListIndexToSelect = t
                        Next
                    End If
                Case Else
                    Throw New Exception(String.Format("Der Listentyp {0} wurde nicht korrekt behandelt.", sTyp.ToString))
            End Select
        Next
#End Region

        chkShowRGOnly.Checked = PropertyService.Get(Of Boolean)("RKVView.Begehung.ShowRGOnly", True)
        cmbListType.DataSource = m_ListTypes
        ' Assigning SelectedIndex can raise the combo's change events while m_Initialized is still
        ' False.
        cmbListType.SelectedIndex = CInt(ListIndexToSelect)
        m_Initialized = True
    End Sub


    Dim m_Initialized As Boolean = False
    ''' <summary>
    ''' Load applies the inherited security policy before filling any data.
    ''' </summary>
    Private Sub ucRGList_Load(sender As Object, e As EventArgs) Handles Me.Load

        'Get the plugin s settings
        m_Pol = PlugInManager.Instance.SecurityProvider.GetInheritedSecPolicy(ProvidedName)
        ' Without write permission, tours cannot be edited in the grid and the copy menu item is
        ' hidden.
        If Not m_Pol.AllowWrite Then
            dgRGList.ReadOnly = True
            mnuCopyRG.Visible = False
        End If

        LoadLiegObjList()
        LoadRooms()

        ' Starts at this control and walks up its parents until it finds the docking window.
        FixSplitContainer(Me, splRGList)

        chkShowDetails.Checked = False

        CheckCustomerSetup()


        AddContextMenuToPersons()
    End Sub

    Private m_LastListType As ListTypes = ListTypes.Liegenschaftsliste
    ''' <summary>
    ''' Restores the stored view (columns, filters and sorting) for the grid of the current list
    ''' type, per data source, plug-in, list name and current user.
    ''' </summary>
    Private Sub LoadView()
        Try
            Dim dgList As DataGridView = Nothing
            Select Case cmbListType.SelectedValue
                Case ListTypes.Liegenschaftsliste
                    dgList = dgLiegObjList
                Case ListTypes.Anlagenliste
                    dgList = dgAnlagenList
            End Select
            ' Only the property and facility lists map to a grid here. For any other value, such
            ' as Rundgangsliste, nothing is restored.
            If dgList Is Nothing Then Exit Sub

            'Listenansicht (Spalten) laden
            FMWPFLayer.ApplyListenansicht(_dataSource, ProvidedName, cmbListType.SelectedItem("Name").ToString, LROOESecurityProvider.CurrentUser.ID, dgList)

            ' Existing filters are cleared before saved ones are applied, so settings from the
            ' previously shown list do not carry over.
            If TypeOf dgList Is AdvancedDataGridView Then CType(dgList, AdvancedDataGridView).ClearFilter(True)

            'Filters laden
            For Each column As DataGridViewColumn In dgList.Columns
                ' An error in one column is swallowed, so the remaining columns are still
                ' processed.
                Try
                    If TypeOf column.HeaderCell Is ADGVColumnHeaderCell Then
                        Dim headerCell = CType(column.HeaderCell, ADGVColumnHeaderCell)
                        ' Each column's filter menu is rebuilt from the values currently in the
                        ' grid, so saved filter values can only be checked if they still occur in
                        ' the data.
                        headerCell.FilterMenu.LoadNodes(headerCell.FilterMenu.CreateNodesList(ADGVFilterMenu.GetValuesForFilter(dgList, column.Name)))
                        headerCell.ClearFilter()
                    End If
                Catch ex As Exception
                End Try
            Next

            Dim FilterEinst As DataTable = FMCommon.GetFilterEinstellungen(_dataSource, ProvidedName, "FilterEinstellung_" & cmbListType.SelectedItem("Name").ToString, LROOESecurityProvider.CurrentUser.ID)
            If FilterEinst IsNot Nothing Then
                For Each dr As DataRow In FilterEinst.Rows
                    If dgList.Columns.Contains(dr("key")) Then
                        Try
                            Dim headerCell = CType(dgList.Columns(dr("key")).HeaderCell, ADGVColumnHeaderCell)
                            If IsDBNull(dr("value")) OrElse dr("value").ToString = String.Empty Then Continue For
                            ' Saved filter values are stored as one "|"-separated string per
                            ' column key.
                            Dim columnFilterValues = dr("value").ToString.Split("|".ToCharArray)

                            'check specific nodes
                            For Each valueTreeNode As TreeNode In headerCell.FilterMenu.CheckListTree.Nodes
                                ' Nodes listed in the saved value are checked and all others are
                                ' unchecked, so the saved set replaces the current selection
                                ' completely.
                                If columnFilterValues.Contains(valueTreeNode.Text) Then
                                    headerCell.FilterMenu.FilterCheckNode(valueTreeNode.Text)
                                Else
                                    headerCell.FilterMenu.FilterUnCheckNode(valueTreeNode.Text)
                                End If
                            Next
                            ' The "select all" node stays checked only if the saved values contain
                            ' this exact entry, trailing spaces included.
                            If Not headerCell.FilterMenu.allsNode Is Nothing AndAlso Not columnFilterValues.Contains("(Alle)            ") Then
                                headerCell.FilterMenu.allsNode.Checked = False
                            End If
                            ' FilterCommit applies the checked nodes to the grid. The steps before
                            ' it only change the menu state.
                            headerCell.FilterMenu.FilterCommit()
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End If

            'Sort laden
            Dim SortEinst As DataTable = FMCommon.GetFilterEinstellungen(_dataSource, ProvidedName, "SortierungEinstellung_" & cmbListType.SelectedItem("Name").ToString, LROOESecurityProvider.CurrentUser.ID)
            If SortEinst IsNot Nothing Then
                For Each dr As DataRow In SortEinst.Rows
                    If dgList.Columns.Contains(dr("key")) Then
                        Try
                            Dim headerCell = CType(dgList.Columns(dr("key")).HeaderCell, ADGVColumnHeaderCell)
                            ' Any existing sort is cleared first, then the saved direction is set
                            ' if one was stored. A column whose value is empty ends up unsorted.
                            headerCell.ClearSorting()
                            If Not IsDBNull(dr("value")) AndAlso dr("value").ToString <> String.Empty Then
                                headerCell.SetSorting(dr("value"), True)
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End If

        Catch ex As Exception
            ' A failure outside the per-column handlers stops the restore and is logged, not
            ' raised.
            LogHandler.LogError(GetType(ucRGList), "Fehler beim Laden der Listenansicht.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Recurses through Parent until it finds an FDockContentTemplate, then lets it fix splRGList.
    ''' If no such ancestor exists, nothing happens, and errors are ignored.
    ''' </summary>
    Private Sub FixSplitContainer(control As Control, sp As SplitContainer)
        Try
            If control IsNot Nothing Then
                If TypeOf (control) Is FDockContentTemplate Then
                    CType(control, FDockContentTemplate).FixSplitContainer(splRGList)
                Else
                    If control.Parent IsNot Nothing Then
                        FixSplitContainer(control.Parent, sp)
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds the property grid in several passes: merge objects with properties, sort, drop rows
    ''' the user may not read, optionally drop rows without tours, then add a tour-status summary.
    ''' </summary>
    Private Sub LoadLiegObjList()
        'Fülle die Liste der Liegenschaften
        Dim dt = FMObjektLayer.GetAlleObjekteMitLiegenschaften(_dataSource, False)
        Dim dtLie = FMObjektLayer.GetAlleLiegenschaftenFakeObjekte(_dataSource, False)
        dt.Merge(dtLie)
        ' Going through a DataView with a sort expression and ToTable yields a new table in the
        ' order Objekttyp, Wirtschaftskoerper, ObjektBezeichnung, Adresse.
        dt = New DataView(dt, "", "Objekttyp,Wirtschaftskoerper,ObjektBezeichnung,Adresse", DataViewRowState.CurrentRows).ToTable

        'Security Check
        Dim secProv As ISecurityProvider = PlugInManager.Instance.SecurityProvider
        Dim pol As ISecurityPolicy = secProv.GetInheritedSecPolicy(ProvidedName)

        ' Rows to remove are collected first and removed afterwards, because removing rows while
        ' iterating over dt.Rows would break the enumeration.
        Dim lstRowsToRemove As New ArrayList
        ' The per-row read check on RKVID runs only when GroupLevel is above 100. At 100 or below,
        ' every row is kept.
        If pol.GroupLevel > 100 Then
            'Prüfen, welche Liegenschaften gelesen werden dürfen
            For Each dr As DataRow In dt.Rows
                If secProv.GetInheritedSecPolicyProjectDependend(ProvidedName, dr("RKVID").ToString).AllowRead = False Then
                    lstRowsToRemove.Add(dr)
                End If
            Next
        End If
        For Each dr As DataRow In lstRowsToRemove
            dt.Rows.Remove(dr)
        Next
        dt.AcceptChanges()

        'Nur Objekte/Liegenschaften mit Rundgängen anzeigen
        If chkShowRGOnly.Checked Then
            'Alle Objekte/Lieg. mit RG
            Dim dtRG = DBLayer.SelectRundgaengeLiegList(_dataSource)

            'remove them if there a no RG
            lstRowsToRemove.Clear()
            For Each dr As DataRow In dt.Rows
                ' A row is kept only if the tour table has at least one row whose OBJ_ID equals
                ' its rkvid.
                Dim drsR = dtRG.Select("OBJ_ID='" & dr("rkvid").ToString & "'")
                If drsR Is Nothing OrElse drsR.Length = 0 Then
                    lstRowsToRemove.Add(dr)
                End If
            Next
            'einmal alle raus
            For Each dr As DataRow In lstRowsToRemove
                dt.Rows.Remove(dr)
            Next
        End If
        dt.AcceptChanges()

        'Rundgangstatistik pro Liegenschaft hinzufügen
        Dim dtRGStat = DBLayer.SelectRundgaengeListStats(_dataSource, String.Empty)
        dt.Columns.Add("STATUS_TEXT")
        For Each dr As DataRow In dt.Rows
            ' Each row gets one "count text" entry per matching status row, comma-joined. Two
            ' status rows with counts 3 and 1 give "3 <text>,1 <text>". A row with no tours gets
            ' an empty string.
            dr("STATUS_TEXT") = Join(
                (From drStat As DataRow In dtRGStat.Rows
                 Where drStat("OBJ_ID").ToString = dr("rkvid").ToString
                 Select drStat("ANZ_STATUS").ToString & " " & drStat("STATUS_TEXT").ToString).ToArray, ",")
        Next
        dt.AcceptChanges()

        ' The table is bound only after all filtering and the extra column are finished.
        dgLiegObjList.DataSource = dt
    End Sub

End Class
