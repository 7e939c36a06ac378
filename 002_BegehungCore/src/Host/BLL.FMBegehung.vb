' Begehung's business layer pieces of the host (TORTERIO.BLL.FMBegehung, FmsTreeNodes, TaskHelper,
' template tree items, filter window bases, report event args). Missing from the code base;
' written from Begehung.Core's callers, members used only.
Imports System.Data.Common
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows
Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL.FMBegehung
    ''' <summary>Kind of round; the value is RG_TYP.RG_TYP_ID.</summary>
    Public Enum RundgangArt
        Bestand = 1
        Praeventiv = 2
        B1300Pruefung = 3
        DOX = 4
        EPruef = 5
        Essentials = 6
        PreventativeSafety = 7
        AKNV = 8
    End Enum

    Public Module FMBegehungModule
        Private Const Schema As String = "BGH"
        Public Property DataSource As TORTERIODataSource

        ''' <summary>Fills @schema, @table and @table0..n. A SQL CE copy has no schemas: there the
        ''' table is the single name [BGH.X].</summary>
        Public Function PrepareSql(sql As String, ParamArray tableNames As String()) As String
            Dim ce = TypeOf DataSource Is TORTERIOSqlCEServerDS
            For i = tableNames.Length - 1 To 0 Step -1
                Dim full = If(ce, "[" & Schema & "." & tableNames(i) & "]", Schema & "." & tableNames(i))
                sql = sql.Replace("@schema.@table" & i, full)
                If i = 0 Then sql = sql.Replace("@schema.@table", full)
            Next
            Return sql.Replace("@schema", Schema)
        End Function

        Public Function SelectLookupValues(ds As TORTERIODataSource, bereich As String, subBereich As String, Optional columns As String = "*") As DataTable
            Return ds.RunQuery("SELECT " & columns & " FROM BGH.RG_LOOKUP WHERE BEREICH = @b AND SUBBEREICH = @s AND (IsDeleted IS NULL OR IsDeleted = 0) ORDER BY SORT",
                               ds.GetNewParameter("@b", bereich), ds.GetNewParameter("@s", subBereich))
        End Function

        Public Function SelectLookupValue(ds As TORTERIODataSource, id As String, Optional columns As String = "*") As DataTable
            Return ds.RunQuery("SELECT " & columns & " FROM BGH.RG_LOOKUP WHERE ID = @id", ds.GetNewParameter("@id", id))
        End Function

        ''' <summary>"key=value;key=value" of a lookup's CONFIG column.</summary>
        Public Function GetRgLookupConfig(config As String) As Dictionary(Of String, String)
            Dim res As New Dictionary(Of String, String)
            For Each part In If(config, "").Split(";"c)
                Dim kv = part.Split({"="c}, 2)
                If kv.Length = 2 Then res(kv(0).Trim()) = kv(1).Trim()
            Next
            Return res
        End Function

        Public Function SelectSkalaText(ds As TORTERIODataSource, bewertungsartId As Integer, hid As String, defUid As String) As DataTable
            ' With the scale part's NAME, which TemplateConfigViewModel.NewSkalaText fills in for a new text.
            Return ds.RunQuery("SELECT t.*, s.NAME FROM BGH.RG_TYP_TEMPLATE_SKALA_TEXT AS t LEFT JOIN BGH.RG_BEWERTUNGSART_SKALA AS s ON t.RG_BEWERTUNGSART_SKALA_ID = s.RG_BEWERTUNGSART_SKALA_ID " &
                               "WHERE t.RG_BEWERTUNGSART_ID = @id AND (t.HID = @hid OR t.DEF_UID = @def)",
                               ds.GetNewParameter("@id", bewertungsartId), ds.GetNewParameter("@hid", If(hid, DBNull.Value)), ds.GetNewParameter("@def", If(defUid, DBNull.Value)))
        End Function

        Public Sub DeleteSkalaText(ds As TORTERIODataSource, id As String)
            ds.ExcecuteNonQuery("DELETE FROM BGH.RG_TYP_TEMPLATE_SKALA_TEXT WHERE ID = @id", ds.GetNewParameter("@id", id))
        End Sub

        ''' <summary>The ids of a quoted list such as 'a','b' as parameters @p0,@p1.</summary>
        Private Function InList(ds As TORTERIODataSource, ids As String, prm As List(Of DbParameter)) As String
            Dim names As New List(Of String)
            For Each id In If(ids, "").Split(","c).Select(Function(x) x.Trim().Trim("'"c)).Where(Function(x) x <> "")
                names.Add("@p" & prm.Count)
                prm.Add(ds.GetNewParameter("@p" & prm.Count, New Guid(id)))
            Next
            Return If(names.Count = 0, "NULL", String.Join(",", names))
        End Function

        Private Function Query(ds As TORTERIODataSource, name As String, sql As String, ids As String) As DataTable
            Dim prm As New List(Of DbParameter)
            Dim t = ds.RunQuery(sql.Replace("@ids", InList(ds, ids, prm)), prm.ToArray())
            t.TableName = name
            Return t
        End Function

        ''' <summary>Report data of rounds: rounds, elements and element data.</summary>
        Public Function GetBGHUniverse(ds As TORTERIODataSource, rgIds As String, Optional art As Object = Nothing) As DataSet
            Dim dst As New DataSet("BGH")
            dst.Tables.Add(Query(ds, "RG", "SELECT r.*, t.NAME AS RG_TYP_NAME FROM BGH.RG r LEFT JOIN BGH.RG_TYP t ON t.RG_TYP_ID = r.RG_TYP_ID WHERE r.RG_ID IN (@ids)", rgIds))
            dst.Tables.Add(Query(ds, "ELEMENTE", "SELECT * FROM BGH.RG_ELEMENTE_HISTORIE WHERE RG_ID IN (@ids) AND IS_DELETED = 0", rgIds))
            dst.Tables.Add(Query(ds, "DATEN", "SELECT * FROM BGH.RG_ELEMENTE_HISTORIE_DATEN WHERE RG_ID IN (@ids)", rgIds))
            dst.Tables.Add(Query(ds, "MASSNAHMEN", "SELECT m.* FROM BGH.RG_ABSCHN_MASSNAHMEN m JOIN BGH.RG_ELEMENTE_HISTORIE e ON e.RG_EL_HIST_ID = m.RG_EL_HIST_ID WHERE e.RG_ID IN (@ids)", rgIds))
            Return dst
        End Function

        ''' <summary>Report data for a Word template: the rounds are the table "BGH" whose fields the template names.</summary>
        Public Function GetBGHUniverseWord(ds As TORTERIODataSource, rgIds As String) As DataSet
            Dim dst = GetBGHUniverse(ds, rgIds)
            dst.Tables("RG").TableName = "BGH"
            Return dst
        End Function

        ''' <summary>Word report of workplaces; elIdIn limits it to the chosen elements.</summary>
        Public Function GetBGHUniverseWordArbeitsstaetten(ds As TORTERIODataSource, rgIds As String, elIdIn As String) As DataSet
            Dim dst = GetBGHUniverseWord(ds, rgIds)
            If Not String.IsNullOrEmpty(elIdIn) Then
                Dim keep = elIdIn.Split(","c).Select(Function(x) x.Trim().Trim("'"c).ToLower()).ToList()
                For Each r In dst.Tables("ELEMENTE").Select().Where(Function(x) Not keep.Contains(x("RG_EL_HIST_ID").ToString().ToLower()))
                    r.Delete()
                Next
                dst.AcceptChanges()
            End If
            Return dst
        End Function

        ''' <summary>The workplaces (elements) of the rounds to choose from.</summary>
        Public Function GetBGHUniverseWordArbeitsstaettenAuswahl(ds As TORTERIODataSource, rgIds As String) As DataTable
            Return Query(ds, "Auswahl", "SELECT e.RG_EL_HIST_ID, e.EL_ID, e.EL_ID AS HID, e.EL_TYP_ID, d.EL_DATEN_WERT AS NAME FROM BGH.RG_ELEMENTE_HISTORIE e LEFT JOIN BGH.RG_ELEMENTE_HISTORIE_DATEN d ON d.RG_EL_HIST_ID = e.RG_EL_HIST_ID AND d.EL_DATEN_NAME = 'NAME' WHERE e.RG_ID IN (@ids) AND e.IS_DELETED = 0", rgIds)
        End Function

        Private Function ByLieg(ds As TORTERIODataSource, sql As String, liegId As Integer) As DataTable
            Return ds.RunQuery(sql, ds.GetNewParameter("@lid", liegId.ToString()))
        End Function

        Private Const RgOfLieg As String = "SELECT RG_ID FROM BGH.RG_ELEMENTE_HISTORIE_DATEN WHERE EL_DATEN_NAME = 'LIEGID' AND EL_DATEN_WERT = @lid"

        Public Function SelectBGHMEZDetails(ds As TORTERIODataSource, liegId As Integer) As DataTable
            Return ByLieg(ds, "SELECT r.RG_ID, r.BESCHREIBUNG, r.BEGINN_DT, r.ENDE_DT, d.EL_DATEN_WERT AS DAUER FROM BGH.RG r LEFT JOIN BGH.RG_ELEMENTE_HISTORIE_DATEN d ON d.RG_EL_HIST_ID = r.RG_ID AND d.EL_DATEN_NAME = 'DAUER' WHERE r.RG_ID IN (" & RgOfLieg & ")", liegId)
        End Function

        Public Function SelectBGHMEZSummen(ds As TORTERIODataSource, liegId As Integer) As DataTable
            Return ByLieg(ds, "SELECT COUNT(*) AS ANZAHL FROM BGH.RG WHERE RG_ID IN (" & RgOfLieg & ")", liegId)
        End Function

        Public Function SelectBGHMEZRGDetail(ds As TORTERIODataSource, liegId As Integer) As DataTable
            Return ByLieg(ds, "SELECT * FROM BGH.RG WHERE RG_ID IN (" & RgOfLieg & ")", liegId)
        End Function

        Public Function SelectBGHMEZSummenJaehrlicheBGH(ds As TORTERIODataSource, liegId As Integer) As DataTable
            Return ByLieg(ds, "SELECT YEAR(BEGINN_DT) AS JAHR, COUNT(*) AS ANZAHL FROM BGH.RG WHERE RG_ID IN (" & RgOfLieg & ") GROUP BY YEAR(BEGINN_DT)", liegId)
        End Function

        ''' <summary>Copies a round with its element history and data (new ids, status None).</summary>
        Public Sub SOLVALIX_CopyRG(ds As TORTERIODataSource, rgId As Guid, uid As Integer)
            Dim newId = Guid.NewGuid
            Dim rg = ds.RunQuery("SELECT * FROM BGH.RG WHERE RG_ID = @id", ds.GetNewParameter("@id", rgId))
            If rg.Rows.Count = 0 Then Return
            Dim im As New InsertUpateManager(ds, "BGH.RG")
            For Each c As DataColumn In rg.Columns
                im.AddDataParameter(c.ColumnName, rg.Rows(0)(c))
            Next
            im.DataParameters.Clear()
            For Each c As DataColumn In rg.Columns
                Select Case c.ColumnName.ToUpper()
                    Case "RG_ID" : im.AddDataParameter(c.ColumnName, newId)
                    Case "STATUSNUM" : im.AddDataParameter(c.ColumnName, 10)
                    Case "CRUID" : im.AddDataParameter(c.ColumnName, uid)
                    Case "CRDAT" : im.AddDataParameter(c.ColumnName, Now)
                    Case "CHUID", "CHDAT", "CHECKOUTUID", "CHECKOUTDAT", "CHECKOUTWS", "ABGESCHLOSSEN_DT" : im.AddDataParameter(c.ColumnName, DBNull.Value)
                    Case Else : im.AddDataParameter(c.ColumnName, rg.Rows(0)(c))
                End Select
            Next
            im.PerformInsert()
            Dim map As New Dictionary(Of Guid, Guid) From {{rgId, newId}}
            Dim hist = ds.RunQuery("SELECT * FROM BGH.RG_ELEMENTE_HISTORIE WHERE RG_ID = @id AND IS_DELETED = 0", ds.GetNewParameter("@id", rgId))
            For Each r As DataRow In hist.Rows
                map(r("RG_EL_HIST_ID")) = Guid.NewGuid
            Next
            For Each r As DataRow In hist.Rows
                Dim hm As New InsertUpateManager(ds, "BGH.RG_ELEMENTE_HISTORIE")
                For Each c As DataColumn In hist.Columns
                    Dim v = r(c)
                    If c.ColumnName.ToUpper() = "RG_ID" Then v = newId
                    If (c.ColumnName.ToUpper() = "RG_EL_HIST_ID" OrElse c.ColumnName.ToUpper() = "RG_EL_HIST_PID") AndAlso Not IsDBNull(v) AndAlso map.ContainsKey(v) Then v = map(v)
                    If c.ColumnName.ToLower() <> "create_timestamp" Then hm.AddDataParameter(c.ColumnName, v)
                Next
                hm.PerformInsert()
            Next
            Dim daten = ds.RunQuery("SELECT * FROM BGH.RG_ELEMENTE_HISTORIE_DATEN WHERE RG_ID = @id", ds.GetNewParameter("@id", rgId))
            For Each r As DataRow In daten.Rows
                If Not map.ContainsKey(r("RG_EL_HIST_ID")) Then Continue For
                Dim dm As New InsertUpateManager(ds, "BGH.RG_ELEMENTE_HISTORIE_DATEN")
                For Each c As DataColumn In daten.Columns
                    Dim v = r(c)
                    If c.ColumnName.ToUpper() = "RG_ID" Then v = newId
                    If c.ColumnName.ToUpper() = "RG_EL_HIST_ID" Then v = map(v)
                    dm.AddDataParameter(c.ColumnName, v)
                Next
                dm.PerformInsert()
            Next
        End Sub
    End Module
End Namespace

Namespace Global.TORTERIO.BLL.FMBegehung.Interfaces
    Public Interface IRundgangItem
    End Interface
End Namespace

Namespace Global.TORTERIO.BLL.LROOE
    ''' <summary>Raised by the report window before a Word/Excel template report is produced.</summary>
    Public Class UpdateReportDataSetEventArgs
        Inherits EventArgs
        Public Property ReportExtension As String
        Public Property ReportName As String
        Public Property ReportPath As String
        Public Property Data As DataTable
        Public Property UpdatedData As DataTable
    End Class
End Namespace

Namespace Global.TORTERIO.BLL.FmsTreeNodes
    ''' <summary>A node of the FM structure tree (property, building, floor, room).</summary>
    Public Class cFMSTreeNode
        Inherits System.Windows.Forms.TreeNode
        Public Property ID As Integer
        Public Property PID As Integer
        Public Property ClassId As Integer
        Public Property RKVId As String
        Public Property Row As DataRow

        Public Sub New(id As Integer, pid As Integer, row As DataRow, rkvKey As String)
            MyBase.New(If(row.Table.Columns.Contains("NAME"), row("NAME").ToString(), rkvKey))
            Me.ID = id
            Me.PID = pid
            Me.Row = row
            RKVId = rkvKey
            If row.Table.Columns.Contains("CLASSID") AndAlso Not IsDBNull(row("CLASSID")) Then ClassId = CInt(row("CLASSID"))
            Name = rkvKey
        End Sub
    End Class

    ''' <summary>Placeholder child that marks a node whose children are not loaded yet.</summary>
    Public Class cFMSDummyNode
        Inherits System.Windows.Forms.TreeNode
        Public Sub New()
            MyBase.New("...")
            Name = "dummy"
        End Sub
    End Class
End Namespace

Namespace Global.TORTERIO.BLL
    ''' <summary>Runs work on the thread pool and the completion on the caller's context.</summary>
    Public Class TaskHelper(Of T)
        Private ReadOnly m_Cts As New CancellationTokenSource
        Public Property Task As Task(Of T)

        Public Shared Function Create(work As Func(Of CancellationToken, T), completed As Func(Of Task(Of T), Object)) As TaskHelper(Of T)
            Dim h As New TaskHelper(Of T)
            Dim token = h.m_Cts.Token
            Dim sched = If(SynchronizationContext.Current Is Nothing, TaskScheduler.Default, TaskScheduler.FromCurrentSynchronizationContext())
            h.Task = Tasks.Task.Run(Function() work(token), token)
            h.Task.ContinueWith(Sub(t) completed(t), CancellationToken.None, TaskContinuationOptions.None, sched)
            Return h
        End Function

        Public Sub Cancel()
            m_Cts.Cancel()
        End Sub
    End Class

    ''' <summary>A template of the template tree (HID, indent, children in Items).</summary>
    Public Class HierachicalTemplateElement
        Implements ComponentModel.INotifyPropertyChanged
        Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
        Private m_IsExpanded, m_IsSelected As Boolean
        Private m_IsVisible As Boolean = True
        Public Property UID As Guid
        Public Property HID As String
        Public Property Name As String
        Public Property Intend As Integer
        Public Property DOX_TYPE_UID As Guid
        Public Property Parent As HierachicalTemplateElement
        Public Property Items As New ObjectModel.ObservableCollection(Of HierachicalTemplateElement)
        Public Property Icon As Object
        Public Property Tooltip As String
        Public Property IsRelevant As Boolean = True
        Public Property ButtonVisibility As Visibility = Visibility.Visible

        Public Sub New(uid As Guid, hid As String, name As String, intend As Integer, doxTypeUid As Guid)
            Me.UID = uid
            Me.HID = hid
            Me.Name = name
            Me.Intend = intend
            DOX_TYPE_UID = doxTypeUid
        End Sub

        Public Property IsExpanded As Boolean
            Get
                Return m_IsExpanded
            End Get
            Set(value As Boolean)
                m_IsExpanded = value
                OnPropertyChanged("IsExpanded")
            End Set
        End Property

        Public Property IsSelected As Boolean
            Get
                Return m_IsSelected
            End Get
            Set(value As Boolean)
                m_IsSelected = value
                OnPropertyChanged("IsSelected")
            End Set
        End Property

        Public Property IsVisible As Boolean
            Get
                Return m_IsVisible
            End Get
            Set(value As Boolean)
                m_IsVisible = value
                OnPropertyChanged("IsVisible")
                OnPropertyChanged("Visibility")
            End Set
        End Property

        Public ReadOnly Property Visibility As Visibility
            Get
                Return If(m_IsVisible, Visibility.Visible, Visibility.Collapsed)
            End Get
        End Property

        Protected Sub OnPropertyChanged(name As String)
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(name))
        End Sub
    End Class

    ''' <summary>A template of an area (Fläche) with the element it is rated by.</summary>
    Public Class HierachicalTemplateElementFlaeche
        Inherits HierachicalTemplateElement
        Public Property BEW_ELEMENT_SOURCE As String
        Public Property BEW_ELEMENT_ID As String
        Public Sub New(uid As Guid, hid As String, name As String, intend As Integer, doxTypeUid As Guid, bewElementSource As String, bewElementId As String)
            MyBase.New(uid, hid, name, intend, doxTypeUid)
            BEW_ELEMENT_SOURCE = bewElementSource
            BEW_ELEMENT_ID = bewElementId
        End Sub
    End Class

    ''' <summary>Shows a user id as the user's name (ixUser).</summary>
    Public Class UIDNameConverter
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object
            If value Is Nothing OrElse IsDBNull(value) OrElse FMBegehung.DataSource Is Nothing Then Return String.Empty
            Dim n = FMBegehung.DataSource.GetValue("SELECT NAME FROM ixUser WHERE ID = @id", FMBegehung.DataSource.GetNewParameter("@id", value))
            Return If(n Is Nothing OrElse IsDBNull(n), value.ToString(), n.ToString())
        End Function
    End Class

    ''' <summary>Window that picks a row of a DataView into a ComboBox (ELDATIAView.BLL).</summary>
    Public MustInherit Class BaseFilterWindow
        Inherits Window
        Private ReadOnly m_Source As DataView
        Private ReadOnly m_Combo As System.Windows.Controls.ComboBox
        Private ReadOnly m_Hidden As String

        Public Sub New()
        End Sub

        Public Sub New(itemsSource As DataView, cmb As System.Windows.Controls.ComboBox, Optional hiddenColumns As String = "")
            m_Source = itemsSource
            m_Combo = cmb
            m_Hidden = hiddenColumns
            AddHandler Loaded, Sub()
                                   dgSource.ItemsSource = m_Source
                                   dgSourceFilter.DataSource = m_Source
                                   bOK.IsEnabled = False
                                   For Each c In dgSource.Columns.Where(Function(x) ("," & m_Hidden & ",").ToUpper().Contains("," & x.Header?.ToString().ToUpper() & ","))
                                       c.Visibility = Visibility.Collapsed
                                   Next
                               End Sub
        End Sub

        Public MustOverride ReadOnly Property dgSource As Microsoft.Windows.Controls.DataGrid
        Public MustOverride ReadOnly Property bOK As System.Windows.Controls.Button
        Public MustOverride ReadOnly Property dgSourceFilter As TORTERIO.Wpf.Controls.DataViewFilter

        Protected Sub OK_Click(sender As Object, e As RoutedEventArgs)
            If m_Combo IsNot Nothing Then m_Combo.SelectedValue = CType(dgSource.SelectedItem, DataRowView)(m_Combo.SelectedValuePath)
            DialogResult = True
        End Sub

        Protected Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
            DialogResult = False
        End Sub

        Protected Sub dgSource_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
            bOK.IsEnabled = dgSource.SelectedItem IsNot Nothing
        End Sub
    End Class

    ''' <summary>A ComboBox with a search button that opens a FilterWindow over its items.</summary>
    Public MustInherit Class BaseFilteredComboBox
        Inherits System.Windows.Controls.UserControl
        Public Event SelectionChanged As System.Windows.Controls.SelectionChangedEventHandler
        Public MustOverride ReadOnly Property InternalComboBox As System.Windows.Controls.ComboBox

        Protected Sub RaiseSelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
            RaiseEvent SelectionChanged(sender, e)
        End Sub

        Protected Sub Search_Click()
            Dim dv = TryCast(InternalComboBox.ItemsSource, DataView)
            If dv IsNot Nothing Then
                Dim w As New Global.Begehung.Core.FilterWindow(dv, InternalComboBox)
                w.ShowDialog()
            End If
        End Sub
    End Class
End Namespace

Namespace Global.TORTERIO
    ''' <summary>A button with a drop-down menu of further actions.</summary>
    Public Class SplitButton
        Inherits System.Windows.Forms.Button
        Public Property SplitMenuStrip As System.Windows.Forms.ContextMenuStrip
        Public Property SplitMenu As System.Windows.Forms.ContextMenu

        Protected Overrides Sub OnMouseUp(e As System.Windows.Forms.MouseEventArgs)
            MyBase.OnMouseUp(e)
            If e.X > Width - 16 Then
                If SplitMenuStrip IsNot Nothing Then
                    SplitMenuStrip.Show(Me, 0, Height)
                ElseIf SplitMenu IsNot Nothing Then
                    SplitMenu.Show(Me, New System.Drawing.Point(0, Height))
                End If
            End If
        End Sub
    End Class
End Namespace
