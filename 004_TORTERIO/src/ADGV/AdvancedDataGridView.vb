Imports System.Globalization

Namespace ADGV

    Public Class ADGVFilterEventArgs
        Inherits EventArgs
    End Class

    Public Class SearchToolBarSearchEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>
    ''' A DataGridView whose column headers carry a sort/filter menu (ADGVColumnHeaderCell). The grid
    ''' only builds FilterString (DataView RowFilter syntax) and SortString (DataView Sort syntax)
    ''' and raises FilterStringChanged/SortStringChanged; the owner (e.g. DataGridFilterBox) applies them.
    ''' </summary>
    Public Class AdvancedDataGridView
        Inherits DataGridView

        Private Const GlyphWidth As Integer = 16
        Private m_FilterString As String = String.Empty
        Private m_SortString As String = String.Empty

        Public Event FilterStringChanged As EventHandler
        Public Event SortStringChanged As EventHandler

        Public Property DefaultCellBehavior As ADGVColumnHeaderCellBehavior = ADGVColumnHeaderCellBehavior.SortingFiltering
        Public Property DefaultDateTimeGrouping As ADGVFilterMenuDateTimeGrouping = ADGVFilterMenuDateTimeGrouping.Second

        Public ReadOnly Property FilterString As String
            Get
                Return m_FilterString
            End Get
        End Property

        Public ReadOnly Property SortString As String
            Get
                Return m_SortString
            End Get
        End Property

        ''' <summary>
        ''' Sort direction ("ASC"/"DESC") per column name.
        ''' </summary>
        Public Property SortDescription As Dictionary(Of String, String)
            Get
                Dim result As New Dictionary(Of String, String)
                For Each column As DataGridViewColumn In Columns
                    Dim cell = TryCast(column.HeaderCell, ADGVColumnHeaderCell)
                    If cell IsNot Nothing AndAlso cell.ActiveSortType <> ADGVSortType.None Then result(column.Name) = cell.ActiveSortType.ToString()
                Next
                Return result
            End Get
            Set(value As Dictionary(Of String, String))
                If value Is Nothing Then Return
                For Each entry In value
                    If Columns.Contains(entry.Key) Then
                        Dim cell = TryCast(Columns(entry.Key).HeaderCell, ADGVColumnHeaderCell)
                        If cell IsNot Nothing Then cell.SetSorting([Enum].Parse(GetType(ADGVSortType), entry.Value, True), True)
                    End If
                Next
            End Set
        End Property

        Protected Overrides Sub OnColumnAdded(e As DataGridViewColumnEventArgs)
            If Not TypeOf e.Column.HeaderCell Is ADGVColumnHeaderCell Then
                Dim cell As New ADGVColumnHeaderCell(e.Column.HeaderCell, DefaultCellBehavior, DefaultDateTimeGrouping)
                e.Column.HeaderCell = cell
                AddHandler cell.FilterChanged, AddressOf OnCellFilterChanged
                AddHandler cell.SortChanged, AddressOf OnCellSortChanged
            End If
            If DefaultCellBehavior <> ADGVColumnHeaderCellBehavior.DisabledHidden AndAlso DefaultCellBehavior <> ADGVColumnHeaderCellBehavior.Disabled Then
                e.Column.SortMode = DataGridViewColumnSortMode.Programmatic
            End If
            MyBase.OnColumnAdded(e)
        End Sub

        ''' <summary>
        ''' A click on the right edge of a header opens its menu; elsewhere it toggles the sort.
        ''' </summary>
        Protected Overrides Sub OnColumnHeaderMouseClick(e As DataGridViewCellMouseEventArgs)
            MyBase.OnColumnHeaderMouseClick(e)
            If e.ColumnIndex < 0 OrElse e.Button <> MouseButtons.Left Then Return
            Dim cell = TryCast(Columns(e.ColumnIndex).HeaderCell, ADGVColumnHeaderCell)
            If cell Is Nothing OrElse Not cell.SortEnabled Then Return
            Dim rect = GetCellDisplayRectangle(e.ColumnIndex, -1, False)
            If cell.FilterEnabled AndAlso e.X >= rect.Width - GlyphWidth Then
                cell.FilterMenu.Show(Me, Columns(e.ColumnIndex), New Point(rect.Left, rect.Bottom))
            Else
                cell.SetSorting(If(cell.ActiveSortType = ADGVSortType.ASC, ADGVSortType.DESC, ADGVSortType.ASC), True)
            End If
        End Sub

        ''' <summary>
        ''' Clears the filters of all columns; fireEvent raises FilterStringChanged.
        ''' </summary>
        Public Sub ClearFilter(Optional fireEvent As Boolean = False, Optional column As Object = Nothing)
            For Each col As DataGridViewColumn In Columns
                Dim cell = TryCast(col.HeaderCell, ADGVColumnHeaderCell)
                If cell IsNot Nothing AndAlso (column Is Nothing OrElse col Is column OrElse col.Name.Equals(column)) Then cell.ClearFilter(False)
            Next
            UpdateFilterString(fireEvent)
        End Sub

        Private Sub OnCellFilterChanged(sender As Object, e As EventArgs)
            UpdateFilterString(True)
        End Sub

        Private Sub OnCellSortChanged(sender As Object, e As EventArgs)
            ' One sorted column at a time: the others lose their sort.
            Dim parts As New List(Of String)
            For Each col As DataGridViewColumn In Columns
                Dim cell = TryCast(col.HeaderCell, ADGVColumnHeaderCell)
                If cell Is Nothing Then Continue For
                If cell IsNot sender AndAlso cell.ActiveSortType <> ADGVSortType.None Then cell.ClearSorting()
                If cell.ActiveSortType <> ADGVSortType.None Then parts.Add("[" & cell.ColumnFieldName & "] " & cell.ActiveSortType.ToString())
            Next
            m_SortString = String.Join(", ", parts)
            RaiseEvent SortStringChanged(Me, EventArgs.Empty)
        End Sub

        Private Sub UpdateFilterString(fireEvent As Boolean)
            Dim parts As New List(Of String)
            For Each col As DataGridViewColumn In Columns
                Dim cell = TryCast(col.HeaderCell, ADGVColumnHeaderCell)
                If cell IsNot Nothing AndAlso cell.FilterMenu.FilterString <> String.Empty Then parts.Add("(" & cell.FilterMenu.FilterString & ")")
            Next
            m_FilterString = String.Join(" AND ", parts)
            If fireEvent Then RaiseEvent FilterStringChanged(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>
    ''' Column header with a sort state and a filter menu.
    ''' </summary>
    Public Class ADGVColumnHeaderCell
        Inherits DataGridViewColumnHeaderCell

        Private m_ActiveSortType As ADGVSortType = ADGVSortType.None

        Public Event FilterChanged As EventHandler
        Public Event SortChanged As EventHandler

        Public Property FilterMenu As ADGVFilterMenu
        Public Property CellBehavior As ADGVColumnHeaderCellBehavior

        Public Sub New()
            Me.New(Nothing, ADGVColumnHeaderCellBehavior.SortingFiltering, ADGVFilterMenuDateTimeGrouping.Second)
        End Sub

        Public Sub New(oldCell As DataGridViewColumnHeaderCell, behavior As ADGVColumnHeaderCellBehavior, grouping As ADGVFilterMenuDateTimeGrouping)
            CellBehavior = behavior
            FilterMenu = New ADGVFilterMenu(grouping) With {.Cell = Me}
            If oldCell IsNot Nothing Then
                Value = oldCell.Value
                Style = oldCell.Style
                ToolTipText = oldCell.ToolTipText
            End If
            AddHandler FilterMenu.FilterChanged, Sub(s, e) RaiseEvent FilterChanged(Me, EventArgs.Empty)
            AddHandler FilterMenu.SortChanged, Sub(s, e) SetSorting(FilterMenu.ActiveSortType, True)
        End Sub

        Public ReadOnly Property SortEnabled As Boolean
            Get
                Return CellBehavior >= ADGVColumnHeaderCellBehavior.SortingStandartGlyph
            End Get
        End Property

        Public ReadOnly Property FilterEnabled As Boolean
            Get
                Return CellBehavior = ADGVColumnHeaderCellBehavior.SortingFiltering
            End Get
        End Property

        Public ReadOnly Property ColumnFieldName As String
            Get
                If OwningColumn Is Nothing Then Return String.Empty
                Return If(String.IsNullOrEmpty(OwningColumn.DataPropertyName), OwningColumn.Name, OwningColumn.DataPropertyName)
            End Get
        End Property

        Public ReadOnly Property ActiveSortType As ADGVSortType
            Get
                Return m_ActiveSortType
            End Get
        End Property

        Public Sub SetSorting(sortType As ADGVSortType, Optional fireEvent As Boolean = True)
            m_ActiveSortType = sortType
            FilterMenu.ActiveSortType = sortType
            SortGlyphDirection = If(sortType = ADGVSortType.ASC, SortOrder.Ascending, If(sortType = ADGVSortType.DESC, SortOrder.Descending, SortOrder.None))
            If fireEvent Then RaiseEvent SortChanged(Me, EventArgs.Empty)
        End Sub

        Public Sub ClearSorting()
            SetSorting(ADGVSortType.None, False)
        End Sub

        Public Sub ClearFilter(Optional fireEvent As Boolean = False)
            FilterMenu.ClearFilter()
            If fireEvent Then RaiseEvent FilterChanged(Me, EventArgs.Empty)
        End Sub

        Public Overrides Function Clone() As Object
            Dim cell As New ADGVColumnHeaderCell(Me, CellBehavior, FilterMenu.DateTimeGrouping)
            Return cell
        End Function

        Protected Overrides Sub Paint(graphics As Graphics, clipBounds As Rectangle, cellBounds As Rectangle, rowIndex As Integer, dataGridViewElementState As DataGridViewElementStates,
                                      value As Object, formattedValue As Object, errorText As String, cellStyle As DataGridViewCellStyle,
                                      advancedBorderStyle As DataGridViewAdvancedBorderStyle, paintParts As DataGridViewPaintParts)
            MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, dataGridViewElementState, value, formattedValue, errorText, cellStyle, advancedBorderStyle, paintParts)
            If Not FilterEnabled Then Return
            ' The drop-down glyph at the right edge; filled while a filter is active.
            Dim x = cellBounds.Right - 12, y = cellBounds.Top + cellBounds.Height \ 2 - 2
            Dim pts = {New Point(x, y), New Point(x + 8, y), New Point(x + 4, y + 5)}
            If FilterMenu.FilterString <> String.Empty Then graphics.FillPolygon(Brushes.SteelBlue, pts) Else graphics.DrawPolygon(Pens.Gray, pts)
        End Sub
    End Class

    ''' <summary>
    ''' A tree node of the filter check list: the "(Alle)" node, the empty-values node or a value.
    ''' </summary>
    Public Class TripleTreeNode
        Inherits TreeNode

        Public Property NodeType As TripleTreeNodeType
        Public Property Value As Object

        Public Sub New(text As String, value As Object, nodeType As TripleTreeNodeType)
            MyBase.New(text)
            Me.Value = value
            Me.NodeType = nodeType
            Checked = True
        End Sub
    End Class

    ''' <summary>
    ''' The header's drop-down: sort commands and a check list of the column's values. FilterCommit
    ''' turns the checked values into FilterString.
    ''' </summary>
    Public Class ADGVFilterMenu
        Inherits ContextMenuStrip

        Public Const AllsText As String = "(Alle)            "
        Public Const EmptysText As String = "(Leer)"

        Public WithEvents CheckListTree As New TreeView With {.CheckBoxes = True, .Size = New Size(220, 200)}
        Public allsNode As TripleTreeNode
        Public Property ActiveSortType As ADGVSortType
        Public ReadOnly Property DateTimeGrouping As ADGVFilterMenuDateTimeGrouping
        Private m_FilterString As String = String.Empty
        Private m_ColumnName As String
        ''' <summary>The header the menu belongs to; its column names the filter before the menu is first shown.</summary>
        Friend Cell As ADGVColumnHeaderCell
        Private m_DataType As Type = GetType(String)
        Private m_Checking As Boolean

        Public Event FilterChanged As EventHandler
        Public Event SortChanged As EventHandler

        Public Sub New(grouping As ADGVFilterMenuDateTimeGrouping)
            DateTimeGrouping = grouping
            Items.Add("Aufsteigend sortieren", Nothing, Sub() SetSort(ADGVSortType.ASC))
            Items.Add("Absteigend sortieren", Nothing, Sub() SetSort(ADGVSortType.DESC))
            Items.Add("Sortierung aufheben", Nothing, Sub() SetSort(ADGVSortType.None))
            Items.Add(New ToolStripSeparator())
            Items.Add("Filter löschen", Nothing, Sub()
                                                     ClearFilter()
                                                     RaiseEvent FilterChanged(Me, EventArgs.Empty)
                                                 End Sub)
            Items.Add(New ToolStripControlHost(CheckListTree))
            Items.Add("OK", Nothing, Sub() FilterCommit())
        End Sub

        Public ReadOnly Property FilterString As String
            Get
                Return m_FilterString
            End Get
        End Property

        Private Sub SetSort(sortType As ADGVSortType)
            ActiveSortType = sortType
            RaiseEvent SortChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Distinct values of the column, DBNull and Nothing included once.
        ''' </summary>
        Public Shared Function GetValuesForFilter(grid As DataGridView, columnName As String) As IEnumerable(Of Object)
            Dim values As New List(Of Object)
            For Each row As DataGridViewRow In grid.Rows
                If row.IsNewRow Then Continue For
                Dim v = row.Cells(columnName).Value
                If v Is Nothing Then v = DBNull.Value
                If Not values.Contains(v) Then values.Add(v)
            Next
            Return values
        End Function

        Public Function CreateNodesList(values As IEnumerable(Of Object)) As List(Of TripleTreeNode)
            Dim nodes As New List(Of TripleTreeNode)
            nodes.Add(New TripleTreeNode(AllsText, Nothing, TripleTreeNodeType.AllsNode))
            Dim hasEmpty = values.Any(Function(v) v Is DBNull.Value OrElse (TypeOf v Is String AndAlso CStr(v) = String.Empty))
            If hasEmpty Then nodes.Add(New TripleTreeNode(EmptysText, DBNull.Value, TripleTreeNodeType.EmptysNode))
            Dim keys As New Dictionary(Of String, TripleTreeNode)
            For Each v In values.Where(Function(x) x IsNot DBNull.Value AndAlso Not (TypeOf x Is String AndAlso CStr(x) = String.Empty)).OrderBy(Function(x) x)
                If TypeOf v Is Date Then
                    m_DataType = GetType(Date)
                    v = GroupDate(CDate(v))
                Else
                    m_DataType = v.GetType()
                End If
                Dim text = FormatValue(v)
                If Not keys.ContainsKey(text) Then
                    keys(text) = New TripleTreeNode(text, v, If(TypeOf v Is Date, TripleTreeNodeType.SecDateTimeNode, TripleTreeNodeType.Default))
                    nodes.Add(keys(text))
                End If
            Next
            Return nodes
        End Function

        Public Sub LoadNodes(nodes As IEnumerable(Of TripleTreeNode))
            CheckListTree.Nodes.Clear()
            allsNode = Nothing
            For Each node In nodes
                If node.NodeType = TripleTreeNodeType.AllsNode Then allsNode = node
                CheckListTree.Nodes.Add(node)
            Next
        End Sub

        ''' <summary>
        ''' Opens the menu under the header, with the column's current values; checks follow the
        ''' active filter.
        ''' </summary>
        Public Overloads Sub Show(grid As DataGridView, column As DataGridViewColumn, location As Point)
            Dim oldChecks = CheckListTree.Nodes.Cast(Of TreeNode).Where(Function(n) Not n.Checked).Select(Function(n) n.Text).ToList()
            m_ColumnName = If(String.IsNullOrEmpty(column.DataPropertyName), column.Name, column.DataPropertyName)
            LoadNodes(CreateNodesList(GetValuesForFilter(grid, column.Name)))
            If m_FilterString <> String.Empty Then
                For Each t In oldChecks
                    FilterUnCheckNode(t)
                Next
            End If
            MyBase.Show(grid, location)
        End Sub

        Public Sub FilterCheckNode(text As String)
            SetNodeChecked(text, True)
        End Sub

        Public Sub FilterUnCheckNode(text As String)
            SetNodeChecked(text, False)
        End Sub

        Private Sub SetNodeChecked(text As String, value As Boolean)
            For Each node As TripleTreeNode In CheckListTree.Nodes
                If node.Text = text Then node.Checked = value
            Next
        End Sub

        ''' <summary>
        ''' The "(Alle)" node checks or unchecks every node; unchecking a value unchecks "(Alle)".
        ''' </summary>
        Private Sub CheckListTree_AfterCheck(sender As Object, e As TreeViewEventArgs) Handles CheckListTree.AfterCheck
            If m_Checking Then Return
            m_Checking = True
            Dim node = TryCast(e.Node, TripleTreeNode)
            If node IsNot Nothing AndAlso node Is allsNode Then
                For Each n As TreeNode In CheckListTree.Nodes
                    n.Checked = node.Checked
                Next
            ElseIf allsNode IsNot Nothing Then
                allsNode.Checked = CheckListTree.Nodes.Cast(Of TreeNode).All(Function(n) n Is allsNode OrElse n.Checked)
            End If
            m_Checking = False
        End Sub

        Public Sub ClearFilter()
            m_FilterString = String.Empty
            m_Checking = True
            For Each n As TreeNode In CheckListTree.Nodes
                n.Checked = True
            Next
            m_Checking = False
        End Sub

        ''' <summary>
        ''' Builds the RowFilter for the checked nodes and raises FilterChanged. All checked gives
        ''' an empty filter.
        ''' </summary>
        Public Sub FilterCommit()
            Dim nodes = CheckListTree.Nodes.Cast(Of TripleTreeNode).Where(Function(n) n IsNot allsNode).ToList()
            If (allsNode IsNot Nothing AndAlso allsNode.Checked) OrElse nodes.All(Function(n) n.Checked) Then
                m_FilterString = String.Empty
            Else
                Dim col = "[" & If(m_ColumnName, Cell?.ColumnFieldName) & "]"
                Dim parts As New List(Of String)
                For Each n In nodes.Where(Function(x) x.Checked)
                    If n.NodeType = TripleTreeNodeType.EmptysNode Then
                        parts.Add(col & " IS NULL" & If(m_DataType Is GetType(String), " OR " & col & " = ''", ""))
                    ElseIf TypeOf n.Value Is Date Then
                        Dim start = CDate(n.Value)
                        parts.Add("(" & col & " >= " & DateLiteral(start) & " AND " & col & " < " & DateLiteral(NextGroup(start)) & ")")
                    Else
                        parts.Add(col & " = " & ValueLiteral(n.Value))
                    End If
                Next
                m_FilterString = If(parts.Count = 0, col & " IS NULL AND " & col & " IS NOT NULL", String.Join(" OR ", parts))
            End If
            Close()
            RaiseEvent FilterChanged(Me, EventArgs.Empty)
        End Sub

        Private Function GroupDate(d As Date) As Date
            Select Case DateTimeGrouping
                Case ADGVFilterMenuDateTimeGrouping.Year : Return New Date(d.Year, 1, 1)
                Case ADGVFilterMenuDateTimeGrouping.Month : Return New Date(d.Year, d.Month, 1)
                Case ADGVFilterMenuDateTimeGrouping.Day : Return d.Date
                Case ADGVFilterMenuDateTimeGrouping.Hour : Return New Date(d.Year, d.Month, d.Day, d.Hour, 0, 0)
                Case ADGVFilterMenuDateTimeGrouping.Minute : Return New Date(d.Year, d.Month, d.Day, d.Hour, d.Minute, 0)
                Case Else : Return New Date(d.Year, d.Month, d.Day, d.Hour, d.Minute, d.Second)
            End Select
        End Function

        Private Function NextGroup(d As Date) As Date
            Select Case DateTimeGrouping
                Case ADGVFilterMenuDateTimeGrouping.Year : Return d.AddYears(1)
                Case ADGVFilterMenuDateTimeGrouping.Month : Return d.AddMonths(1)
                Case ADGVFilterMenuDateTimeGrouping.Day : Return d.AddDays(1)
                Case ADGVFilterMenuDateTimeGrouping.Hour : Return d.AddHours(1)
                Case ADGVFilterMenuDateTimeGrouping.Minute : Return d.AddMinutes(1)
                Case Else : Return d.AddSeconds(1)
            End Select
        End Function

        Private Function FormatValue(v As Object) As String
            If TypeOf v Is Date Then
                Select Case DateTimeGrouping
                    Case ADGVFilterMenuDateTimeGrouping.Year : Return CDate(v).ToString("yyyy")
                    Case ADGVFilterMenuDateTimeGrouping.Month : Return CDate(v).ToString("MM.yyyy")
                    Case ADGVFilterMenuDateTimeGrouping.Day : Return CDate(v).ToString("dd.MM.yyyy")
                    Case Else : Return CDate(v).ToString("dd.MM.yyyy HH:mm:ss")
                End Select
            End If
            Return Convert.ToString(v)
        End Function

        Private Shared Function DateLiteral(d As Date) As String
            Return "#" & d.ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "#"
        End Function

        Private Shared Function ValueLiteral(v As Object) As String
            If TypeOf v Is String OrElse TypeOf v Is Guid OrElse TypeOf v Is Char Then Return "'" & v.ToString().Replace("'", "''") & "'"
            If TypeOf v Is Boolean Then Return If(CBool(v), "True", "False")
            Return Convert.ToString(v, CultureInfo.InvariantCulture)
        End Function
    End Class

End Namespace
