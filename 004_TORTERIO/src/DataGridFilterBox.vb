' A debounced search box that narrows the rows of a bound DataGridView by writing a RowFilter onto
' its DataView. Assigning Datagrid subscribes to the grid's DataSourceChanged event, which
' resolves m_dv from a DataView or DataTable source. Typing restarts timFilter, and its tick calls
' ApplyFilter. FillList then builds the filter from the search text, FilterPrefix, ManualFilter
' and, for an ADGV grid, the grid's own filter and sort strings. Changing any filter property
' reapplies the filter at once, and FilterCompleted is raised after each filter is written.
Imports System.ComponentModel

Public Class DataGridFilterBox
    Inherits UserControl

    Public Event ReloadData As EventHandler
    Public Event FilterCompleted As EventHandler

    Private Const DefaultWatermark As String = "Suchtext hier eingeben..."
    Private m_Datagrid As DataGridView
    Private m_FilterLabel As Label
    ''' <summary>
    ''' Watermark is both the gray placeholder shown in txtFilter and a text that FillList and the
    ''' timer treat as no search.
    ''' </summary>
    Private m_Watermark As String = DefaultWatermark
    Private m_ManualFilter As String
    Private m_ManualFilterOr As Boolean = False
    Private m_FilterPrefix As String
    Private m_FilterPrefixOr As Boolean = False
    Private m_dv As DataView = Nothing
    Private m_FilterText As String = ""
    Private m_ExcludeColumns() As String

    <DefaultValue(DefaultWatermark)>
    Public Property Watermark As String
        Get
            Return m_Watermark
        End Get
        Set(value As String)
            m_Watermark = value
            ' An empty value falls back to the default, so the placeholder is never blank.
            If value = String.Empty Then m_Watermark = DefaultWatermark
        End Set
    End Property

    Public Property Datagrid As DataGridView
        Get
            Return m_Datagrid
        End Get
        Set(value As DataGridView)
            ' The old grid is unhooked first so a replaced grid no longer drives this box; a
            ' disposed grid is skipped.
            If m_Datagrid IsNot Nothing AndAlso Not m_Datagrid.IsDisposed Then RemoveHandler m_Datagrid.DataSourceChanged, AddressOf OnDatasourceChanged

            m_Datagrid = value
            AddHandler m_Datagrid.DataSourceChanged, AddressOf OnDatasourceChanged
            ' Called directly so a grid that already has a data source is filtered at once,
            ' without waiting for DataSourceChanged.
            OnDatasourceChanged(Me, EventArgs.Empty)

            If TypeOf (value) Is ADGV.AdvancedDataGridView Then
                AddHandler DirectCast(value, ADGV.AdvancedDataGridView).FilterStringChanged, AddressOf OnAdvancedDataGridViewFilterStringChanged
                ' Sort changes go to the same handler, since FillList also copies the grid's
                ' SortString onto the view.
                AddHandler DirectCast(value, ADGV.AdvancedDataGridView).SortStringChanged, AddressOf OnAdvancedDataGridViewFilterStringChanged
            End If
        End Set
    End Property

    Public Property ManualFilter As String
        Get
            Return m_ManualFilter
        End Get
        Set(value As String)
            m_ManualFilter = value
            ApplyFilter()
        End Set
    End Property

    Public Property ManualFilterOr As Boolean
        Get
            Return m_ManualFilterOr
        End Get
        Set(value As Boolean)
            m_ManualFilterOr = value
            ApplyFilter()
        End Set
    End Property

    Public Property FilterPrefix As String
        Get
            Return m_FilterPrefix
        End Get
        Set(value As String)
            m_FilterPrefix = value
            ApplyFilter()
        End Set
    End Property

    Public Property FilterPrefixOr As Boolean
        Get
            Return m_FilterPrefixOr
        End Get
        Set(value As Boolean)
            m_FilterPrefixOr = value
            ApplyFilter()
        End Set
    End Property

    Public Property FilterDelay As Integer
        Get
            Return timFilter.Interval
        End Get
        Set(value As Integer)
            timFilter.Interval = value
        End Set
    End Property

    Public Property FilterLabel As Label
        Get
            Return m_FilterLabel
        End Get
        Set(value As Label)
            m_FilterLabel = value
        End Set
    End Property

    ''' <summary>
    ''' Setting the text fires TextChanged, so the filter runs after the FilterDelay debounce rather
    ''' than immediately.
    ''' </summary>
    Public Property SetFiltertext As String
        Get
            Return txtFilter.Text
        End Get
        Set(value As String)
            m_FilterText = value
            txtFilter.Text = m_FilterText
        End Set
    End Property

    Public Property ExcludeColumns As String()
        Get
            ' Lazily replaced with an empty array so FillList can build its lookup list without a
            ' null check.
            If m_ExcludeColumns Is Nothing Then m_ExcludeColumns = {}
            Return m_ExcludeColumns
        End Get
        Set(value As String())
            m_ExcludeColumns = value
        End Set
    End Property

    Private Sub OnAdvancedDataGridViewFilterStringChanged(sender As Object, e As EventArgs)
        ApplyFilter()
    End Sub

    Private Sub OnDatasourceChanged(sender As Object, e As EventArgs)
        ' Exceptions from reading the source or filtering are caught here and ignored, so this
        ' event handler never throws.
        Try
            ' A DataTable source is filtered through its DefaultView; any other source type leaves
            ' m_dv empty, and ApplyFilter then only updates the label.
            If TypeOf (m_Datagrid.DataSource) Is DataView Then
                m_dv = DirectCast(m_Datagrid.DataSource, DataView)
            ElseIf TypeOf (m_Datagrid.DataSource) Is DataTable Then
                m_dv = DirectCast(m_Datagrid.DataSource, DataTable).DefaultView
            Else
                m_dv = Nothing
            End If
            ApplyFilter()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ApplyFilter()
        If m_dv IsNot Nothing Then
            ' mnuOpLike chooses substring matching with Like; when it is unchecked, a column must
            ' equal the trimmed text exactly.
            FillList(txtFilter.Text.Trim, mnuOpLike.Checked)
        ElseIf m_FilterLabel IsNot Nothing Then
            m_FilterLabel.Text = "keine Daten gefunden!"
        End If
    End Sub

    Private Sub FillList(Optional ByVal Filter As String = "", Optional ByVal CompareLike As Boolean = True)
        Dim Query As String = ""
        Dim DTC As DataColumn
        ' The message only informs; the search still runs, with these characters escaped below.
        If Filter.Contains("%") Or Filter.Contains("*") Then MsgBox("'%' und '*' sind in der Suche nicht erlaubt", MsgBoxStyle.Information)
        ' Quotes are doubled so the text stays inside the quoted literal of the filter expression,
        ' e.g. O'Brien becomes O''Brien.
        If Filter.Length > 0 Then Filter = Filter.Replace("'", "''")
        ' Like reads [ ] * % as pattern characters; each is put in brackets so it matches itself.
        Dim FilterLike As String = System.Text.RegularExpressions.Regex.Replace(Filter, "[\[\]*%]", "[$0]")

        ' Each qualifying column adds one condition ending in ' OR ', so a row passes if any
        ' column matches.
        If Filter <> String.Empty AndAlso Filter <> Watermark Then
            For Each DTC In m_dv.Table.Columns
                ' Column names in ExcludeColumns are matched case-sensitively and get no
                ' condition.
                If New Generic.List(Of String)(ExcludeColumns).Contains(DTC.ColumnName) Then Continue For

                ' String columns are compared as they are; e.g. text a[b on column Name gives
                ' [Name] Like '%a[[]b%' OR .
                If DTC.DataType.FullName = GetType(String).FullName Then

                    If CompareLike Then
                        Query &= "[" & DTC.ColumnName & "] Like '%" & FilterLike & "%' OR "
                    Else
                        Query &= "[" & DTC.ColumnName & "]='" & Filter & "' OR "
                    End If

                ElseIf DTC.DataType.FullName = GetType(Guid).FullName Or DTC.DataType.FullName = GetType(Integer).FullName Then

                    If CompareLike Then
                        ' Guid and Integer columns are converted to text first so partial matches
                        ' such as '%12%' work on them.
                        Query &= "CONVERT([" & DTC.ColumnName & "], System.String) Like '%" & FilterLike & "%' OR "
                    Else
                        Query &= "CONVERT([" & DTC.ColumnName & "], System.String)='" & Filter & "' OR "
                    End If

                ElseIf IsNumeric(Filter) AndAlso DTC.DataType IsNot GetType(DateTime) Then

                    ' A comma decimal becomes a period and periods at the ends are dropped: 12,50
                    ' becomes 12.50, while 1.234,5 becomes 1.234.5 and is skipped by the count
                    ' check below.
                    Dim FilterPeriod As String = Filter.Replace(",", ".").TrimEnd(".").TrimStart(".")
                    If CharCount(FilterPeriod, ".") <= 1 Then Query &= "[" & DTC.ColumnName & "]=" & FilterPeriod & " OR "

                End If
            Next
            ' Cuts 'OR ' from the last condition, leaving a trailing space that the expression
            ' parser ignores.
            If Query <> String.Empty Then Query = Query.Substring(0, Query.Length - 3)
        End If

        ' FilterPrefix is combined only when there is search text; e.g. prefix Active=1 with AND
        ' gives (Active=1)  AND  ( ...search... ).
        If FilterPrefix <> String.Empty AndAlso Query <> String.Empty Then Query = "(" & FilterPrefix & ") " & If(Query = String.Empty, "", " " & IIf(m_FilterPrefixOr, " OR ", " AND ") & " ( " & Query & " )")
        ' ManualFilter applies even without search text and wraps everything built so far, so it
        ' is the outermost condition.
        If ManualFilter <> String.Empty Then Query = "(" & ManualFilter & ") " & If(Query = String.Empty, "", " " & IIf(m_ManualFilterOr, " OR ", " AND ") & " ( " & Query & " )")

        If TypeOf (Datagrid) Is ADGV.AdvancedDataGridView Then
            Dim dgv = DirectCast(Datagrid, ADGV.AdvancedDataGridView)
            If dgv.FilterString <> String.Empty Then
                If Query <> String.Empty Then
                    Query = "(" & Query & ")"
                    ' The grid's own column filter is joined with the same OR/AND choice as
                    ' ManualFilter.
                    Query &= IIf(m_ManualFilterOr, " OR ", " AND ")
                End If
                Query &= dgv.FilterString
            End If

            If dgv.SortString <> String.Empty Then
                m_dv.Sort = dgv.SortString
            End If
        End If

        ' An empty Query clears the row filter, so all rows show.
        m_dv.RowFilter = Query

        ' Count is read after RowFilter is set, so the label shows the rows that passed.
        If m_FilterLabel IsNot Nothing Then m_FilterLabel.Text = "Anzahl: " & CStr(m_dv.Count)
        RaiseEvent FilterCompleted(Me, EventArgs.Empty)

    End Sub

    ''' <summary>
    ''' Counts single-character matches; for an empty string the loop is skipped and the function
    ''' returns the default 0.
    ''' </summary>
    Private Function CharCount(ByVal Str As String, ByVal Match As String) As Integer
        If Str <> String.Empty Then
            Dim Count As Integer = 0
            For i As Integer = 0 To Str.Length - 1
                If Str.Substring(i, 1) = Match Then Count += 1
            Next
            Return Count
        End If
    End Function

    Private Sub txtFilter_TextChanged(sender As Object, e As EventArgs) Handles txtFilter.TextChanged
        ' Toggling the timer off and on restarts its interval, so filtering waits until typing
        ' pauses for FilterDelay milliseconds.
        timFilter.Enabled = False
        timFilter.Enabled = True
    End Sub

    Private Sub txtFilter_Enter(sender As Object, e As EventArgs) Handles txtFilter.Enter
        ' The placeholder is cleared on focus so typing does not append to it.
        If txtFilter.Text = Watermark Then
            txtFilter.ForeColor = Color.Gray
            txtFilter.SelectionStart = 1
            txtFilter.SelectionLength = 0
            txtFilter.Text = ""
        Else
            txtFilter.ForeColor = IIf(txtFilter.Text.Length > 0, Color.Black, Color.Gray)
        End If
    End Sub

    Private Sub txtFilter_Leave(sender As Object, e As EventArgs) Handles txtFilter.Leave
        txtFilter.ForeColor = Color.Gray
        txtFilter.BackColor = Color.White
        ' An empty box shows the placeholder again; the tick caused by this TextChanged is ignored
        ' because the text equals Watermark.
        If txtFilter.Text.Length = 0 Then txtFilter.Text = Watermark
    End Sub

    Private Sub picFilter_Click(sender As Object, e As EventArgs) Handles picFilter.Click
        ' Raised before reapplying, so handlers that reload the data get the current filter
        ' applied to the new rows.
        RaiseEvent ReloadData(Me, EventArgs.Empty)
        ApplyFilter()
    End Sub

    Private Sub timFilter_Tick(sender As Object, e As EventArgs) Handles timFilter.Tick
        timFilter.Enabled = False
        ' Placeholder text is not searched, and the timer was stopped above so each pause triggers
        ' only one filter run.
        If txtFilter.Text <> Watermark Then
            txtFilter.ForeColor = Color.Black
            ApplyFilter()
        End If
    End Sub
End Class
