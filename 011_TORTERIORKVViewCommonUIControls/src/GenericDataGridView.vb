' Shows either a database table, queried by name, or a given DataTable in a grid, and in the
' editable form writes edits, inserts and deletes back inside one transaction. Every constructor
' binds data through BindGrid, which keeps the table in m_dt and passes its DefaultView to the
' grid helper. The three shorter constructors then make the grid read-only and hide Save. In the
' editable form, edits and removed rows enable Save, a successful Save disables it again, and
' Close treats an enabled Save as unsaved changes. Under Mono, an empty added row serves as the
' grid's new-row line; Save takes it out of m_dt while saving and adds a fresh one afterwards.
Imports TORTERIO.BLL
Imports TORTERIO.PlugInLib
Imports TORTERIO.RKVView.CommonUIControls.Tools
Imports TORTERIO.XMLStructure

Public Class GenericDataGridView
    ''' <summary>
    ''' The table argument is a table name that is queried with SELECT *. The tableConstraints
    ''' entries are the key columns that Save uses in WHERE clauses for updated and deleted rows.
    ''' </summary>
    Sub New(ds As TORTERIODataSource, table As String, canAddRows As Boolean, tableConstraints As String())
        InitializeComponent()
        m_tableConstraints = tableConstraints
        'Load data to internal datasource
        m_ds = ds

        'Load mapping to datagridview
        BindGrid(ds, table)

        DataGridViewHelpers.AddDeleteColumn(dg)

        ' Set once the window is loaded: Mono's grid fails to bind its columns while a new-row line is shown.
        If Type.GetType("Mono.Runtime") Is Nothing Then
            AddHandler Load, Sub() dg.AllowUserToAddRows = canAddRows
        ElseIf canAddRows Then
            ' Mono's grid mixes up the rows of a bound new-row line (it adds empty rows and keeps Tab in the cell), so there
            ' the line is an empty row of the table; once it is typed into, the next one follows. Save leaves it out.
            AddHandler Load, Sub() m_dt.Rows.Add()
            ' Once the last empty row is typed into, it no longer has all fields DBNull, so
            ' NewRowLines returns none and a new empty row is appended. This keeps exactly one
            ' open line below the data.
            AddHandler dg.CellValueChanged, Sub(s, e) If NewRowLines().Count = 0 Then m_dt.Rows.Add()
        End If

        'Wenn Zellen geändert werden, dann muss gspeichert werden!
        AddHandler dg.CellValueChanged, AddressOf dg_onCellValueChanged
        ' CurrentCellDirtyStateChanged fires as soon as a cell is being edited, so Save becomes
        ' enabled while the user is still typing, before the value is committed.
        AddHandler dg.CurrentCellDirtyStateChanged, AddressOf dg_onCellValueChanged
        AddHandler dg.RowsRemoved, AddressOf dg_onRowsRemoved

        ' Only this constructor wires Save. The constructor that takes saveFunction attaches the
        ' caller's handler instead, so Save is never reached from that form.
        AddHandler btnSave.Click, AddressOf btnSave_Click
    End Sub

    ''' <summary>
    ''' No key columns are stored here, so m_tableConstraints stays Nothing for this read-only form.
    ''' </summary>
    Sub New(ds As TORTERIODataSource, table As String)
        InitializeComponent()
        'Load data to internal datasource
        m_ds = ds

        'Load mapping to datagridview
        BindGrid(ds, table)

        InitReadOnly()
    End Sub


    Sub New(ds As TORTERIODataSource, table As DataTable, saveFunction As EventHandler)
        InitializeComponent()
        m_ds = ds

        'Load mapping to datagridview
        BindGrid(ds, table)

        InitReadOnly()

        ' InitReadOnly has hidden btnSave, so this handler runs only if a caller makes the button
        ' visible through SaveButton.
        AddHandler btnSave.Click, saveFunction
    End Sub

    Sub New(ds As TORTERIODataSource, table As DataTable)
        InitializeComponent()
        'Load data to internal datasource
        m_ds = ds

        'Load mapping to datagridview
        BindGrid(ds, table)

        InitReadOnly()
    End Sub

    Public ReadOnly Property CloseButton As Button
        Get
            Return btnClose
        End Get
    End Property

    Public ReadOnly Property Datagrid As DataGridView
        Get
            Return dg
        End Get
    End Property

    Public Property Header As String
        Get
            Return lblHeader.Text
        End Get
        Set(value As String)
            lblHeader.Text = value
        End Set
    End Property

    Private helpTargetValue As String
    ''' <summary>
    ''' Any assignment, Nothing included, makes the help button visible; nothing hides it again.
    ''' </summary>
    Public Property HelpTarget As String
        Get
            Return helpTargetValue
        End Get
        Set(ByVal value As String)
            helpTargetValue = value
            btnHelp.Visible = True
        End Set
    End Property

    ''' <summary>
    ''' Runs inside the open transaction, before m_dt's changes are read. Returning False rolls back
    ''' and leaves the edits pending with Save still enabled. The default accepts every save.
    ''' </summary>
    Public Property PreSaveAction As Func(Of TORTERIODataSource, DataTable, Boolean) = Function(ds As TORTERIODataSource, dt As DataTable) True

    Public ReadOnly Property SaveButton As Button
        Get
            Return btnSave
        End Get
    End Property
    Public Sub AddActionToMenuStrip(label As String, action As EventHandler)
        MenuStrip1.Visible = True
        MenuStrip1.Items.Add(New ToolStripButton(label, Nothing, action))
    End Sub

    ''' <summary>
    ''' AutoSize is turned off and the width is fixed to the measured label text, so each menu entry
    ''' is exactly as wide as its label.
    ''' </summary>
    Public Sub AddActionToContextMenu(label As String, action As EventHandler)
        Dim strip As New ToolStripButton(label, Nothing, action)
        strip.Alignment = ToolStripItemAlignment.Left
        strip.TextAlign = Drawing.ContentAlignment.MiddleLeft
        strip.AutoSize = False
        strip.Width = TextRenderer.MeasureText(strip.Text, strip.Font).Width
        ContextMenuStripDG.Items.Add(strip)
    End Sub

    ''' <summary>
    ''' add checkbox column to datagrid for all items
    ''' </summary>
    ''' <param name="isreadonly"></param>
    Public Sub AddCheckboxColumn(isreadonly As Boolean)
        Dim chkCol = New DataGridViewCheckBoxColumn With {.Name = "check", .HeaderText = "", .ReadOnly = isreadonly}
        'checkbox column or included items must be editable -> these change the readonly property
        Dim origstate = dg.ReadOnly
        dg.ReadOnly = False
        For Each item As DataGridViewColumn In dg.Columns
            item.ReadOnly = origstate
        Next

        dg.Columns.Add(chkCol)

    End Sub

    Public Overloads Sub Show()
        MyBase.Show()
        ' Because this shadows rather than overrides, it runs only when called through a
        ' GenericDataGridView reference. It clears any enabling that happened while the data was
        ' being bound.
        btnSave.Enabled = False
    End Sub

    Private ReadOnly m_tableConstraints As String()

    Private m_ds As TORTERIODataSource
    Private m_dt As DataTable

    Private m_tableName As String

    ''' <summary>
    ''' Load a data table into the datagrid
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="table"></param>
    Private Sub BindGrid(ds As TORTERIODataSource, table As DataTable)
        m_dt = table
        BindGrid()

        'Wenn Zellen geändert werden, dann muss gspeichert werden!
        AddHandler dg.CurrentCellDirtyStateChanged, AddressOf dg_onCellValueChanged
        InitReadOnly()
    End Sub

    ''' <summary>
    ''' The query goes through m_ds, so every constructor assigns m_ds before calling this.
    ''' </summary>
    Private Sub BindGrid(ds As TORTERIODataSource, table As String)
        m_tableName = table

        'SQL Datastbalse Query
        m_dt = m_ds.RunQuery("SELECT * FROM " & m_tableName)

        BindGrid()
    End Sub

    Private Sub BindGrid()
        'Load data to gridview
        DataGridViewServiceProvider.Register(dg)
        DataGridViewServiceProvider.Fill(dg, m_dt.DefaultView)
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        ' An enabled Save marks unsaved changes. Yes saves and closes, No closes without saving,
        ' and Cancel leaves the form open; if the save throws, Close is not reached.
        If btnSave.Enabled = True Then
            Select Case MessageBox.Show("Es liegen ungespeicherte Änderungen vor. Möchten Sie speichern?", "Ungespeicherte Änderungen", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Exclamation)
                Case Windows.Forms.DialogResult.Yes
                    btnSave.PerformClick()
                    Close()
                Case Windows.Forms.DialogResult.No
                    Close()
            End Select
        Else
            Close()
        End If
    End Sub

    Private Sub btnHelp_Click(sender As Object, e As EventArgs) Handles btnHelp.Click
        PlugInManager.ShowHelp(HelpTarget)
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs)
        Save()
    End Sub

    Private Sub dg_onCellValueChanged(sender As DataGridView, e As EventArgs)
        btnSave.Enabled = True
    End Sub

    Private Sub dg_onRowsRemoved(sender As DataGridView, e As EventArgs)
        btnSave.Enabled = True
    End Sub

    Private Sub dgFilter_Load(sender As Object, e As EventArgs) Handles dgFilter.Load

    End Sub

    Private Sub InitReadOnly()
        btnSave.Visible = False
        dg.ReadOnly = True
    End Sub

    Private Sub lblHeader_Click(sender As Object, e As EventArgs) Handles lblHeader.Click

    End Sub

    ''' <summary>
    ''' The empty added rows, which stand for the new-row line under Mono (see New).
    ''' </summary>
    Private Function NewRowLines() As List(Of DataRow)
        ' An empty filter and sort, together with the Added state, select the rows added since the
        ' last AcceptChanges; only those whose every field is DBNull are kept. A partly filled row
        ' does not count.
        Return m_dt.Select("", "", DataViewRowState.Added).Where(Function(r) r.ItemArray.All(AddressOf IsDBNull)).ToList()
    End Function

    Private Sub Save()
        Dim lines = If(Type.GetType("Mono.Runtime") Is Nothing, New List(Of DataRow), NewRowLines())
        ' Removing an Added row drops it completely, so GetChanges will not send it as an insert.
        lines.ForEach(AddressOf m_dt.Rows.Remove)
        m_ds.BeginTransaction()
        Try
            If Not PreSaveAction.Invoke(m_ds, m_dt) Then
                m_ds.RollbackTransaction()
                Exit Sub
            End If

            ' GetChanges returns Nothing when m_dt holds no pending changes.
            Dim updateDt = m_dt.GetChanges()

            If updateDt IsNot Nothing Then
                For Each row As DataRow In updateDt.Rows
                    Select Case row.RowState
                        Case DataRowState.Modified
                            Dim dm = New InsertUpateManager(m_ds, m_tableName)
                            For Each col As DataColumn In updateDt.Columns
                                dm.AddDataParameter(col.ColumnName, row(col))
                            Next

                            ' Each key column is taken out of the SET values under its lowercased
                            ' name and used as a WHERE condition with its Original value, so a row
                            ' whose key was edited still matches its stored record.
                            For Each cons As String In m_tableConstraints
                                dm.DataParameters.Remove(cons.ToLower())
                                dm.AddWhereParameter(cons, row(cons, DataRowVersion.Original))
                            Next

                            dm.PerformUpdate()

                        Case DataRowState.Added
                            Dim dm = New InsertUpateManager(m_ds, m_tableName)
                            For Each col As DataColumn In updateDt.Columns
                                dm.AddDataParameter(col.ColumnName, row(col))
                            Next
                            dm.PerformInsert()

                        Case DataRowState.Deleted
                            Dim sql = "DELETE FROM " & m_tableName & " WHERE "
                            For Each cons As String In m_tableConstraints
                                sql = sql & cons & " = '" & row(cons, DataRowVersion.Original).ToString().Replace("'", "''") & "' AND "
                            Next
                            sql = sql.Remove(sql.Length - 5, 5)
                            m_ds.RunQuery(sql)
                    End Select
                Next
            End If

            m_ds.CommitTransaction()

            ' Accepting only after commit clears the row states, so the next Save does not send
            ' the same changes again.
            m_dt.AcceptChanges()
            btnSave.Enabled = False
        Catch ex As Exception
            m_ds.RollbackTransaction()
            ' RejectChanges undoes every pending edit in the grid, not only the row that failed,
            ' before the error is rethrown with its details.
            m_dt.RejectChanges()
            Throw New Exception($"Fehler beim Speichern der Daten: {ex}")
        Finally
            ' Finally also runs when PreSaveAction refuses the save. One empty line is added back
            ' however many were removed.
            If lines.Count > 0 Then m_dt.Rows.Add()
        End Try
    End Sub
End Class
