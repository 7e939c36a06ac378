Partial Class ucRGList
    Inherits System.Windows.Forms.UserControl

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle12 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle13 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ucRGList))
        Dim CalendarCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim CalendarCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim CalendarCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle14 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle15 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle16 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle17 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle18 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle10 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle11 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim CalendarCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim CalendarCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        cmnuRG = New System.Windows.Forms.ContextMenuStrip(Me.components)
        mnuEnableEmptyRGForGO = New System.Windows.Forms.ToolStripMenuItem()
        mnuCopyRG = New System.Windows.Forms.ToolStripMenuItem()
        cmsAllReport = New System.Windows.Forms.ToolStripMenuItem()
        splRGList = New System.Windows.Forms.SplitContainer()
        Panel3 = New System.Windows.Forms.Panel()
        chkShowClosed = New System.Windows.Forms.CheckBox()
        dgFilter = New TORTERIO.DataGridFilterBox()
        dgRGList = New TORTERIO.ADGV.AdvancedDataGridView()
        colStatus = New System.Windows.Forms.DataGridViewImageColumn()
        colStatusImg = New System.Windows.Forms.DataGridViewImageColumn()
        colDocuments = New System.Windows.Forms.DataGridViewImageColumn()
        colDefaultReport = New System.Windows.Forms.DataGridViewImageColumn()
        colInfo = New System.Windows.Forms.DataGridViewTextBoxColumn()
        colName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        colBeschreibungLang = New System.Windows.Forms.DataGridViewTextBoxColumn()
        colWirtschaftskoerperRG = New System.Windows.Forms.DataGridViewTextBoxColumn()
        colTyp = New System.Windows.Forms.DataGridViewTextBoxColumn()
        colArt = New System.Windows.Forms.DataGridViewTextBoxColumn()
        colERSTBEGEHUNG = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        colBeginDT = New TORTERIO.CalendarColumn()
        colEndeDT = New TORTERIO.CalendarColumn()
        colBeaufDT = New TORTERIO.CalendarColumn()
        colDauer = New System.Windows.Forms.DataGridViewTextBoxColumn()
        colRG_Abgeschl = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        colRG_Abgeschl_DT = New System.Windows.Forms.DataGridViewTextBoxColumn()
        colLastUpdDate = New System.Windows.Forms.DataGridViewTextBoxColumn()
        colLastUpdUser = New System.Windows.Forms.DataGridViewTextBoxColumn()
        colRGStatus = New System.Windows.Forms.DataGridViewTextBoxColumn()
        colRG_IsChecked = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        colCRUid = New System.Windows.Forms.DataGridViewTextBoxColumn()
        colCRDat = New System.Windows.Forms.DataGridViewTextBoxColumn()
        colCHUid = New System.Windows.Forms.DataGridViewTextBoxColumn()
        colCHDat = New System.Windows.Forms.DataGridViewTextBoxColumn()
        colFill = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Panel1 = New System.Windows.Forms.Panel()
        chkShowDetails = New System.Windows.Forms.CheckBox()
        chkShowDeleted = New System.Windows.Forms.CheckBox()
        Label1 = New System.Windows.Forms.Label()
        Panel2 = New System.Windows.Forms.Panel()
        tabPersons = New System.Windows.Forms.TabControl()
        tpPersons = New System.Windows.Forms.TabPage()
        TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        tbHochbau = New System.Windows.Forms.TextBox()
        tbHKLS = New System.Windows.Forms.TextBox()
        cmdHochbau = New System.Windows.Forms.Button()
        cmdHKLS = New System.Windows.Forms.Button()
        tbElektro = New System.Windows.Forms.TextBox()
        tbSonstige = New System.Windows.Forms.TextBox()
        cmdElektro = New System.Windows.Forms.Button()
        cmdSonstige = New System.Windows.Forms.Button()
        lbHKLS = New System.Windows.Forms.Label()
        lbElektro = New System.Windows.Forms.Label()
        lbSonstige = New System.Windows.Forms.Label()
        Label3 = New System.Windows.Forms.Label()
        Label2 = New System.Windows.Forms.Label()
        tbBetriebsrat = New System.Windows.Forms.TextBox()
        cmdBetriebsrat = New System.Windows.Forms.Button()
        lbSonstText = New System.Windows.Forms.Label()
        tbSonstText = New System.Windows.Forms.TextBox()
        txtDurchVon = New System.Windows.Forms.TextBox()
        Label4 = New System.Windows.Forms.Label()
        cmdDurchVon = New System.Windows.Forms.Button()
        cmdSave = New System.Windows.Forms.Button()
        txtZurKenntnis = New System.Windows.Forms.TextBox()
        Label5 = New System.Windows.Forms.Label()
        tabRooms = New System.Windows.Forms.TabPage()
        dgRooms = New TORTERIO.ADGV.AdvancedDataGridView()
        colBez = New System.Windows.Forms.DataGridViewTextBoxColumn()
        colTSNR = New System.Windows.Forms.DataGridViewTextBoxColumn()
        colRNR = New System.Windows.Forms.DataGridViewTextBoxColumn()
        DataGridViewCheckBoxColumn1 = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        DataGridViewTextBoxColumn2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        panHTrim_Filter = New System.Windows.Forms.Panel()
        splMain = New System.Windows.Forms.SplitContainer()
        splReport = New TORTERIO.SplitButton()
        cmnuSplitReport = New System.Windows.Forms.ContextMenuStrip(Me.components)
        mnuReport = New System.Windows.Forms.ToolStripMenuItem()
        mnuReportEinsatzSFK = New System.Windows.Forms.ToolStripMenuItem()
        cmdReport = New System.Windows.Forms.Button()
        cmdReloadList = New System.Windows.Forms.Button()
        btnClearFilter = New System.Windows.Forms.Button()
        cmdSaveView = New System.Windows.Forms.Button()
        dgAnlagenList = New TORTERIO.ADGV.AdvancedDataGridView()
        colPIDX_HID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        colPIDX_Name = New System.Windows.Forms.DataGridViewTextBoxColumn()
        colPIDX_StatusInfo = New System.Windows.Forms.DataGridViewTextBoxColumn()
        colPIDX_Select = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        DataGridViewTextBoxColumn19 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        chkShowRGOnly = New System.Windows.Forms.CheckBox()
        dgLiegObjList = New TORTERIO.ADGV.AdvancedDataGridView()
        colObjTyp = New System.Windows.Forms.DataGridViewTextBoxColumn()
        colWirtschaftskoerper = New System.Windows.Forms.DataGridViewTextBoxColumn()
        colObjBez = New System.Windows.Forms.DataGridViewTextBoxColumn()
        colAdresse = New System.Windows.Forms.DataGridViewTextBoxColumn()
        colStatusInfo = New System.Windows.Forms.DataGridViewTextBoxColumn()
        colLIEGID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        colObjId = New System.Windows.Forms.DataGridViewTextBoxColumn()
        colSelect = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        dgFilterLiegObjList = New TORTERIO.DataGridFilterBox()
        cmbListType = New System.Windows.Forms.ComboBox()
        DataGridViewTextBoxColumn9 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        DataGridViewTextBoxColumn10 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        DataGridViewTextBoxColumn11 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        DataGridViewTextBoxColumn12 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        DataGridViewTextBoxColumn13 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        DataGridViewCheckBoxColumn2 = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        DataGridViewTextBoxColumn14 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        DataGridViewTextBoxColumn15 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        CalendarColumn1 = New TORTERIO.CalendarColumn()
        CalendarColumn2 = New TORTERIO.CalendarColumn()
        DataGridViewCheckBoxColumn3 = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        DataGridViewTextBoxColumn16 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        DataGridViewTextBoxColumn17 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        DataGridViewImageColumn1 = New System.Windows.Forms.DataGridViewImageColumn()
        DataGridViewImageColumn2 = New System.Windows.Forms.DataGridViewImageColumn()
        cmnuRG.SuspendLayout
        CType(splRGList,System.ComponentModel.ISupportInitialize).BeginInit
        splRGList.Panel1.SuspendLayout
        splRGList.Panel2.SuspendLayout
        splRGList.SuspendLayout
        Panel3.SuspendLayout
        CType(dgRGList,System.ComponentModel.ISupportInitialize).BeginInit
        tabPersons.SuspendLayout
        tpPersons.SuspendLayout
        TableLayoutPanel1.SuspendLayout
        tabRooms.SuspendLayout
        CType(dgRooms,System.ComponentModel.ISupportInitialize).BeginInit
        CType(splMain,System.ComponentModel.ISupportInitialize).BeginInit
        splMain.Panel1.SuspendLayout
        splMain.Panel2.SuspendLayout
        splMain.SuspendLayout
        cmnuSplitReport.SuspendLayout
        CType(dgAnlagenList,System.ComponentModel.ISupportInitialize).BeginInit
        CType(dgLiegObjList,System.ComponentModel.ISupportInitialize).BeginInit
        Me.SuspendLayout
        '
        'cmnuRG
        '
        Me.cmnuRG.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuEnableEmptyRGForGO, Me.cmsAllReport, Me.mnuCopyRG})
        Me.cmnuRG.Name = "cmnuRG"
        Me.cmnuRG.Size = New System.Drawing.Size(194, 48)
        '
        'mnuEnableEmptyRGForGO
        '
        Me.mnuEnableEmptyRGForGO.Name = "mnuEnableEmptyRGForGO"
        Me.mnuEnableEmptyRGForGO.Size = New System.Drawing.Size(193, 22)
        '
        'mnuCopyRG
        '
        Me.mnuCopyRG.Name = "mnuCopyRG"
        Me.mnuCopyRG.Text = "Begehung kopieren"
        Me.mnuCopyRG.Size = New System.Drawing.Size(193, 22)
        '
        'cmsAllReport
        '
        Me.cmsAllReport.Name = "cmsAllReport"
        Me.cmsAllReport.Size = New System.Drawing.Size(193, 22)
        Me.cmsAllReport.Text = "Alle für Bericht wählen"
        '
        'splRGList
        '
        Me.splRGList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splRGList.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.splRGList.Location = New System.Drawing.Point(0, 0)
        Me.splRGList.Name = "splRGList"
        Me.splRGList.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'splRGList.Panel1
        '
        Me.splRGList.Panel1.BackColor = System.Drawing.Color.White
        Me.splRGList.Panel1.Controls.Add(Me.Panel3)
        Me.splRGList.Panel1MinSize = 0
        '
        'splRGList.Panel2
        '
        Me.splRGList.Panel2.BackColor = System.Drawing.Color.White
        Me.splRGList.Panel2.Controls.Add(Me.Panel2)
        Me.splRGList.Panel2.Controls.Add(Me.tabPersons)
        Me.splRGList.Panel2MinSize = 140
        Me.splRGList.Size = New System.Drawing.Size(957, 406)
        Me.splRGList.SplitterDistance = 255
        Me.splRGList.TabIndex = 35
        '
        'Panel3
        '
        Me.Panel3.BackColor = System.Drawing.Color.White
        Me.Panel3.Controls.Add(Me.chkShowClosed)
        Me.Panel3.Controls.Add(Me.dgFilter)
        Me.Panel3.Controls.Add(Me.Panel1)
        Me.Panel3.Controls.Add(Me.chkShowDetails)
        Me.Panel3.Controls.Add(Me.chkShowDeleted)
        Me.Panel3.Controls.Add(Me.dgRGList)
        Me.Panel3.Controls.Add(Me.Label1)
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel3.Location = New System.Drawing.Point(0, 0)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(957, 255)
        Me.Panel3.TabIndex = 40
        '
        'chkShowClosed
        '
        Me.chkShowClosed.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.chkShowClosed.AutoSize = true
        Me.chkShowClosed.Location = New System.Drawing.Point(550, 6)
        Me.chkShowClosed.Name = "chkShowClosed"
        Me.chkShowClosed.Size = New System.Drawing.Size(15, 14)
        Me.chkShowClosed.TabIndex = 40
        Me.chkShowClosed.UseVisualStyleBackColor = true
        '
        'dgFilter
        '
        Me.dgFilter.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.dgFilter.Datagrid = Me.dgRGList
        Me.dgFilter.ExcludeColumns = New String(-1) {}
        Me.dgFilter.FilterDelay = 500
        Me.dgFilter.FilterLabel = Nothing
        Me.dgFilter.FilterPrefix = Nothing
        Me.dgFilter.FilterPrefixOr = false
        Me.dgFilter.Location = New System.Drawing.Point(756, 3)
        Me.dgFilter.ManualFilter = Nothing
        Me.dgFilter.ManualFilterOr = false
        Me.dgFilter.MinimumSize = New System.Drawing.Size(0, 22)
        Me.dgFilter.Name = "dgFilter"
        Me.dgFilter.SetFiltertext = ""
        Me.dgFilter.Size = New System.Drawing.Size(197, 22)
        Me.dgFilter.TabIndex = 34
        '
        'dgRGList
        '
        Me.dgRGList.AllowUserToAddRows = false
        Me.dgRGList.AllowUserToDeleteRows = false
        Me.dgRGList.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.dgRGList.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgRGList.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colStatus, Me.colStatusImg, Me.colDocuments, Me.colDefaultReport, Me.colInfo, Me.colName, Me.colBeschreibungLang, Me.colWirtschaftskoerperRG, Me.colTyp, Me.colArt, Me.colERSTBEGEHUNG, Me.colBeginDT, Me.colEndeDT, Me.colBeaufDT, Me.colDauer, Me.colRG_Abgeschl, Me.colRG_Abgeschl_DT, Me.colLastUpdDate, Me.colLastUpdUser, Me.colRGStatus, Me.colRG_IsChecked, Me.colCRUid, Me.colCRDat, Me.colCHUid, Me.colCHDat, Me.colFill})
        Me.dgRGList.ContextMenuStrip = Me.cmnuRG
        Me.dgRGList.DefaultCellBehavior = CType(4,TORTERIO.ADGV.ADGVColumnHeaderCellBehavior)
        Me.dgRGList.DefaultDateTimeGrouping = CType(6,TORTERIO.ADGV.ADGVFilterMenuDateTimeGrouping)
        Me.dgRGList.Location = New System.Drawing.Point(2, 31)
        Me.dgRGList.MultiSelect = false
        Me.dgRGList.Name = "dgRGList"
        Me.dgRGList.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgRGList.Size = New System.Drawing.Size(950, 220)
        Me.dgRGList.SortDescription = CType(resources.GetObject("dgRGList.SortDescription"),System.Collections.Generic.Dictionary(Of String, String))
        Me.dgRGList.TabIndex = 0
        '
        'colStatus
        '
        Me.colStatus.HeaderText = ""
        Me.colStatus.MinimumWidth = 24
        Me.colStatus.Name = "colStatus"
        Me.colStatus.ReadOnly = true
        Me.colStatus.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colStatus.Visible = false
        Me.colStatus.Width = 30
        '
        'colStatusImg
        '
        Me.colStatusImg.DataPropertyName = "StatusImg"
        Me.colStatusImg.HeaderText = "Status"
        Me.colStatusImg.MinimumWidth = 24
        Me.colStatusImg.Name = "colStatusImg"
        Me.colStatusImg.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colStatusImg.Width = 50
        '
        'colDocuments
        '
        Me.colDocuments.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colDocuments.HeaderText = ""
        Me.colDocuments.Image = CType(resources.GetObject("colDocuments.Image"),System.Drawing.Image)
        Me.colDocuments.ImageLayout = System.Windows.Forms.DataGridViewImageCellLayout.Zoom
        Me.colDocuments.MinimumWidth = 24
        Me.colDocuments.Name = "colDocuments"
        Me.colDocuments.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colDocuments.Width = 24
        '
        'colDefaultReport
        '
        Me.colDefaultReport.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colDefaultReport.HeaderText = ""
        Me.colDefaultReport.Image = CType(resources.GetObject("colDefaultReport.Image"),System.Drawing.Image)
        Me.colDefaultReport.ImageLayout = System.Windows.Forms.DataGridViewImageCellLayout.Zoom
        Me.colDefaultReport.MinimumWidth = 24
        Me.colDefaultReport.Name = "colDefaultReport"
        Me.colDefaultReport.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colDefaultReport.Width = 24
        '
        'colInfo
        '
        Me.colInfo.DataPropertyName = "Information"
        Me.colInfo.HeaderText = "Information"
        Me.colInfo.MinimumWidth = 24
        Me.colInfo.Name = "colInfo"
        Me.colInfo.ReadOnly = true
        Me.colInfo.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colName
        '
        Me.colName.DataPropertyName = "BESCHREIBUNG"
        Me.colName.HeaderText = "Beschreibung"
        Me.colName.MinimumWidth = 24
        Me.colName.Name = "colName"
        Me.colName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colName.Width = 210
        '
        'colBeschreibungLang
        '
        Me.colBeschreibungLang.DataPropertyName = "BESCHREIBUNG_LANG"
        Me.colBeschreibungLang.HeaderText = "Bemerkung"
        Me.colBeschreibungLang.MinimumWidth = 24
        Me.colBeschreibungLang.Name = "colBeschreibungLang"
        Me.colBeschreibungLang.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colBeschreibungLang.Width = 210
        '
        'colWirtschaftskoerperRG
        '
        Me.colWirtschaftskoerperRG.DataPropertyName = "Wirtschaftskoerper"
        Me.colWirtschaftskoerperRG.HeaderText = "Wirtschaftskoerper"
        Me.colWirtschaftskoerperRG.MinimumWidth = 24
        Me.colWirtschaftskoerperRG.Name = "colWirtschaftskoerperRG"
        Me.colWirtschaftskoerperRG.ReadOnly = true
        Me.colWirtschaftskoerperRG.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colTyp
        '
        Me.colTyp.DataPropertyName = "RG_TYP_NAME"
        Me.colTyp.HeaderText = "colTyp"
        Me.colTyp.MinimumWidth = 24
        Me.colTyp.Name = "colTyp"
        Me.colTyp.ReadOnly = true
        Me.colTyp.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colTyp.Width = 210
        '
        'colArt
        '
        Me.colArt.DataPropertyName = "RG_ART"
        Me.colArt.HeaderText = "colArt"
        Me.colArt.MinimumWidth = 24
        Me.colArt.Name = "colArt"
        Me.colArt.ReadOnly = true
        Me.colArt.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colArt.Width = 210
        '
        'colERSTBEGEHUNG
        '
        Me.colERSTBEGEHUNG.DataPropertyName = "ERSTBEGEHUNG"
        Me.colERSTBEGEHUNG.HeaderText = "Jährliche Begehung"
        Me.colERSTBEGEHUNG.MinimumWidth = 24
        Me.colERSTBEGEHUNG.Name = "colERSTBEGEHUNG"
        Me.colERSTBEGEHUNG.ReadOnly = true
        Me.colERSTBEGEHUNG.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.colERSTBEGEHUNG.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colERSTBEGEHUNG.Visible = false
        '
        'colBeginDT
        '
        Me.colBeginDT.DataPropertyName = "BEGINN_DT"
        CalendarCellStyle1.Format = "dd.MM.yyyy"
        Me.colBeginDT.DefaultCellStyle = CalendarCellStyle1
        Me.colBeginDT.EditOnEnter = false
        Me.colBeginDT.HeaderText = "Beginn"
        Me.colBeginDT.MinimumWidth = 24
        Me.colBeginDT.Name = "colBeginDT"
        Me.colBeginDT.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colEndeDT
        '
        Me.colEndeDT.DataPropertyName = "ENDE_DT"
        CalendarCellStyle2.Format = "dd.MM.yyyy"
        Me.colEndeDT.DefaultCellStyle = CalendarCellStyle2
        Me.colEndeDT.EditOnEnter = false
        Me.colEndeDT.HeaderText = "Ende"
        Me.colEndeDT.MinimumWidth = 24
        Me.colEndeDT.Name = "colEndeDT"
        Me.colEndeDT.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colBeaufDT
        '
        Me.colBeaufDT.DataPropertyName = "BEAUF_DT"
        CalendarCellStyle3.Format = "dd.MM.yyyy"
        Me.colBeaufDT.DefaultCellStyle = CalendarCellStyle3
        Me.colBeaufDT.EditOnEnter = false
        Me.colBeaufDT.HeaderText = "Beauftragt am"
        Me.colBeaufDT.MinimumWidth = 24
        Me.colBeaufDT.Name = "colBeaufDT"
        Me.colBeaufDT.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.colBeaufDT.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colDauer
        '
        Me.colDauer.DataPropertyName = "DAUER"
        Me.colDauer.HeaderText = "Dauer"
        Me.colDauer.MinimumWidth = 24
        Me.colDauer.Name = "colDauer"
        Me.colDauer.ReadOnly = true
        Me.colDauer.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colRG_Abgeschl
        '
        Me.colRG_Abgeschl.DataPropertyName = "ABGESCHLOSSEN"
        Me.colRG_Abgeschl.HeaderText = "Abgeschlossen"
        Me.colRG_Abgeschl.MinimumWidth = 24
        Me.colRG_Abgeschl.Name = "colRG_Abgeschl"
        Me.colRG_Abgeschl.ReadOnly = true
        Me.colRG_Abgeschl.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colRG_Abgeschl_DT
        '
        Me.colRG_Abgeschl_DT.DataPropertyName = "ABGESCHLOSSEN_DT"
        Me.colRG_Abgeschl_DT.HeaderText = "Datum"
        Me.colRG_Abgeschl_DT.MinimumWidth = 24
        Me.colRG_Abgeschl_DT.Name = "colRG_Abgeschl_DT"
        Me.colRG_Abgeschl_DT.ReadOnly = true
        Me.colRG_Abgeschl_DT.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colLastUpdDate
        '
        Me.colLastUpdDate.DataPropertyName = "LastUpdateDate"
        Me.colLastUpdDate.HeaderText = "Auscheckdatum"
        Me.colLastUpdDate.MinimumWidth = 24
        Me.colLastUpdDate.Name = "colLastUpdDate"
        Me.colLastUpdDate.ReadOnly = true
        Me.colLastUpdDate.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colLastUpdUser
        '
        Me.colLastUpdUser.DataPropertyName = "LastUpdateUser"
        Me.colLastUpdUser.HeaderText = "Benutzer"
        Me.colLastUpdUser.MinimumWidth = 24
        Me.colLastUpdUser.Name = "colLastUpdUser"
        Me.colLastUpdUser.ReadOnly = true
        Me.colLastUpdUser.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colRGStatus
        '
        Me.colRGStatus.DataPropertyName = "STATUS_TEXT"
        Me.colRGStatus.HeaderText = "Status"
        Me.colRGStatus.MinimumWidth = 24
        Me.colRGStatus.Name = "colRGStatus"
        Me.colRGStatus.ReadOnly = true
        Me.colRGStatus.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colRG_IsChecked
        '
        Me.colRG_IsChecked.DataPropertyName = "IS_CHECKED"
        Me.colRG_IsChecked.HeaderText = "Bericht"
        Me.colRG_IsChecked.MinimumWidth = 24
        Me.colRG_IsChecked.Name = "colRG_IsChecked"
        Me.colRG_IsChecked.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colCRUid
        '
        Me.colCRUid.DataPropertyName = "CRUser"
        Me.colCRUid.HeaderText = "Erstellt von"
        Me.colCRUid.MinimumWidth = 24
        Me.colCRUid.Name = "colCRUid"
        Me.colCRUid.ReadOnly = true
        Me.colCRUid.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colCRDat
        '
        Me.colCRDat.DataPropertyName = "CRDat"
        Me.colCRDat.HeaderText = "Erstellt am"
        Me.colCRDat.MinimumWidth = 24
        Me.colCRDat.Name = "colCRDat"
        Me.colCRDat.ReadOnly = true
        Me.colCRDat.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colCHUid
        '
        Me.colCHUid.DataPropertyName = "CHUser"
        Me.colCHUid.HeaderText = "geändert von"
        Me.colCHUid.MinimumWidth = 24
        Me.colCHUid.Name = "colCHUid"
        Me.colCHUid.ReadOnly = true
        Me.colCHUid.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colCHDat
        '
        Me.colCHDat.DataPropertyName = "CHDat"
        Me.colCHDat.HeaderText = "geändert am"
        Me.colCHDat.MinimumWidth = 24
        Me.colCHDat.Name = "colCHDat"
        Me.colCHDat.ReadOnly = true
        Me.colCHDat.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colFill
        '
        Me.colFill.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colFill.HeaderText = ""
        Me.colFill.MinimumWidth = 24
        Me.colFill.Name = "colFill"
        Me.colFill.ReadOnly = true
        Me.colFill.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.Panel1.BackColor = TORTERIO.TORTERIO_Theming.Theming.CurrentTheme.AccentColor
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(957, 3)
        Me.Panel1.TabIndex = 38
        Me.Panel1.Visible = false
        '
        'chkShowDetails
        '
        Me.chkShowDetails.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.chkShowDetails.AutoSize = true
        Me.chkShowDetails.Checked = true
        Me.chkShowDetails.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkShowDetails.Location = New System.Drawing.Point(335, 6)
        Me.chkShowDetails.Name = "chkShowDetails"
        Me.chkShowDetails.Size = New System.Drawing.Size(15, 14)
        Me.chkShowDetails.TabIndex = 39
        Me.chkShowDetails.UseVisualStyleBackColor = true
        '
        'chkShowDeleted
        '
        Me.chkShowDeleted.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.chkShowDeleted.AutoSize = true
        Me.chkShowDeleted.Location = New System.Drawing.Point(735, 6)
        Me.chkShowDeleted.Name = "chkShowDeleted"
        Me.chkShowDeleted.Size = New System.Drawing.Size(15, 14)
        Me.chkShowDeleted.TabIndex = 39
        Me.chkShowDeleted.UseVisualStyleBackColor = true
        '
        'Label1
        '
        Me.Label1.AutoSize = true
        Me.Label1.Font = New System.Drawing.Font("Arial", 12!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.Label1.Location = New System.Drawing.Point(-1, 3)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(0, 18)
        Me.Label1.TabIndex = 1
        '
        'Panel2
        '
        Me.Panel2.BackColor = TORTERIO.TORTERIO_Theming.Theming.CurrentTheme.AccentColor
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel2.Location = New System.Drawing.Point(0, 0)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(957, 3)
        Me.Panel2.TabIndex = 39
        Me.Panel2.Visible = false
        '
        'tabPersons
        '
        Me.tabPersons.Controls.Add(Me.tpPersons)
        Me.tabPersons.Controls.Add(Me.tabRooms)
        Me.tabPersons.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabPersons.Location = New System.Drawing.Point(0, 0)
        Me.tabPersons.Margin = New System.Windows.Forms.Padding(3, 5, 3, 3)
        Me.tabPersons.Name = "tabPersons"
        Me.tabPersons.SelectedIndex = 0
        Me.tabPersons.Size = New System.Drawing.Size(957, 147)
        Me.tabPersons.TabIndex = 36
        '
        'tpPersons
        '
        Me.tpPersons.Controls.Add(Me.TableLayoutPanel1)
        Me.tpPersons.Location = New System.Drawing.Point(4, 22)
        Me.tpPersons.Name = "tpPersons"
        Me.tpPersons.Padding = New System.Windows.Forms.Padding(3)
        Me.tpPersons.Size = New System.Drawing.Size(949, 121)
        Me.tpPersons.TabIndex = 0
        Me.tpPersons.Text = "Personen"
        Me.tpPersons.UseVisualStyleBackColor = true
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 7
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 117!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 30!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 174!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 40!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 116!))
        Me.TableLayoutPanel1.Controls.Add(Me.tbHochbau, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.tbHKLS, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.cmdHochbau, 2, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.cmdHKLS, 2, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.tbElektro, 4, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.tbSonstige, 4, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.cmdElektro, 5, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.cmdSonstige, 5, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.lbHKLS, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.lbElektro, 3, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lbSonstige, 3, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.Label3, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Label2, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.tbBetriebsrat, 1, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.cmdBetriebsrat, 2, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.lbSonstText, 3, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.tbSonstText, 4, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.txtDurchVon, 1, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.Label4, 0, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.cmdDurchVon, 2, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.cmdSave, 6, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.txtZurKenntnis, 4, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.Label5, 3, 3)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(3, 3)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 5
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(943, 115)
        Me.TableLayoutPanel1.TabIndex = 35
        '
        'tbHochbau
        '
        Me.tbHochbau.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.tbHochbau.BackColor = System.Drawing.SystemColors.Window
        Me.tbHochbau.Location = New System.Drawing.Point(120, 3)
        Me.tbHochbau.Name = "tbHochbau"
        Me.tbHochbau.ReadOnly = true
        Me.tbHochbau.Size = New System.Drawing.Size(227, 20)
        Me.tbHochbau.TabIndex = 4
        '
        'tbHKLS
        '
        Me.tbHKLS.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.tbHKLS.BackColor = System.Drawing.SystemColors.Window
        Me.tbHKLS.Location = New System.Drawing.Point(120, 31)
        Me.tbHKLS.Name = "tbHKLS"
        Me.tbHKLS.ReadOnly = true
        Me.tbHKLS.Size = New System.Drawing.Size(227, 20)
        Me.tbHKLS.TabIndex = 4
        '
        'cmdHochbau
        '
        Me.cmdHochbau.AutoSize = true
        Me.cmdHochbau.BackgroundImage = CType(resources.GetObject("cmdHochbau.BackgroundImage"),System.Drawing.Image)
        Me.cmdHochbau.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.cmdHochbau.FlatAppearance.BorderSize = 0
        Me.cmdHochbau.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdHochbau.ImageKey = "(Keine)"
        Me.cmdHochbau.Location = New System.Drawing.Point(353, 3)
        Me.cmdHochbau.MinimumSize = New System.Drawing.Size(21, 18)
        Me.cmdHochbau.Name = "cmdHochbau"
        Me.cmdHochbau.Size = New System.Drawing.Size(21, 18)
        Me.cmdHochbau.TabIndex = 221
        Me.cmdHochbau.UseVisualStyleBackColor = true
        '
        'cmdHKLS
        '
        Me.cmdHKLS.AutoSize = true
        Me.cmdHKLS.BackgroundImage = CType(resources.GetObject("cmdHKLS.BackgroundImage"),System.Drawing.Image)
        Me.cmdHKLS.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.cmdHKLS.FlatAppearance.BorderSize = 0
        Me.cmdHKLS.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdHKLS.ImageKey = "(Keine)"
        Me.cmdHKLS.Location = New System.Drawing.Point(353, 31)
        Me.cmdHKLS.MinimumSize = New System.Drawing.Size(21, 18)
        Me.cmdHKLS.Name = "cmdHKLS"
        Me.cmdHKLS.Size = New System.Drawing.Size(21, 18)
        Me.cmdHKLS.TabIndex = 221
        Me.cmdHKLS.UseVisualStyleBackColor = true
        '
        'tbElektro
        '
        Me.tbElektro.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.tbElektro.BackColor = System.Drawing.SystemColors.Window
        Me.tbElektro.Location = New System.Drawing.Point(557, 3)
        Me.tbElektro.Name = "tbElektro"
        Me.tbElektro.ReadOnly = true
        Me.tbElektro.Size = New System.Drawing.Size(227, 20)
        Me.tbElektro.TabIndex = 4
        '
        'tbSonstige
        '
        Me.tbSonstige.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.tbSonstige.BackColor = System.Drawing.SystemColors.Window
        Me.tbSonstige.Location = New System.Drawing.Point(557, 31)
        Me.tbSonstige.Name = "tbSonstige"
        Me.tbSonstige.ReadOnly = true
        Me.tbSonstige.Size = New System.Drawing.Size(227, 20)
        Me.tbSonstige.TabIndex = 4
        '
        'cmdElektro
        '
        Me.cmdElektro.AutoSize = true
        Me.cmdElektro.BackgroundImage = CType(resources.GetObject("cmdElektro.BackgroundImage"),System.Drawing.Image)
        Me.cmdElektro.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.cmdElektro.FlatAppearance.BorderSize = 0
        Me.cmdElektro.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdElektro.ImageKey = "(Keine)"
        Me.cmdElektro.Location = New System.Drawing.Point(790, 3)
        Me.cmdElektro.MinimumSize = New System.Drawing.Size(21, 18)
        Me.cmdElektro.Name = "cmdElektro"
        Me.cmdElektro.Size = New System.Drawing.Size(21, 18)
        Me.cmdElektro.TabIndex = 221
        Me.cmdElektro.UseVisualStyleBackColor = true
        '
        'cmdSonstige
        '
        Me.cmdSonstige.AutoSize = true
        Me.cmdSonstige.BackgroundImage = CType(resources.GetObject("cmdSonstige.BackgroundImage"),System.Drawing.Image)
        Me.cmdSonstige.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.cmdSonstige.FlatAppearance.BorderSize = 0
        Me.cmdSonstige.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdSonstige.ImageKey = "(Keine)"
        Me.cmdSonstige.Location = New System.Drawing.Point(790, 31)
        Me.cmdSonstige.MinimumSize = New System.Drawing.Size(21, 18)
        Me.cmdSonstige.Name = "cmdSonstige"
        Me.cmdSonstige.Size = New System.Drawing.Size(21, 18)
        Me.cmdSonstige.TabIndex = 221
        Me.cmdSonstige.UseVisualStyleBackColor = true
        '
        'lbHKLS
        '
        Me.lbHKLS.AutoSize = true
        Me.lbHKLS.Location = New System.Drawing.Point(3, 31)
        Me.lbHKLS.Margin = New System.Windows.Forms.Padding(3, 3, 3, 0)
        Me.lbHKLS.Name = "lbHKLS"
        Me.lbHKLS.Size = New System.Drawing.Size(88, 13)
        Me.lbHKLS.TabIndex = 1
        Me.lbHKLS.Text = "HKLS Bauleitung"
        '
        'lbElektro
        '
        Me.lbElektro.AutoSize = true
        Me.lbElektro.Location = New System.Drawing.Point(383, 3)
        Me.lbElektro.Margin = New System.Windows.Forms.Padding(3, 3, 3, 0)
        Me.lbElektro.Name = "lbElektro"
        Me.lbElektro.Size = New System.Drawing.Size(128, 13)
        Me.lbElektro.TabIndex = 2
        Me.lbElektro.Text = "Elektrotechnik Bauleitung"
        '
        'lbSonstige
        '
        Me.lbSonstige.AutoSize = true
        Me.lbSonstige.Location = New System.Drawing.Point(383, 31)
        Me.lbSonstige.Margin = New System.Windows.Forms.Padding(3, 3, 3, 0)
        Me.lbSonstige.Name = "lbSonstige"
        Me.lbSonstige.Size = New System.Drawing.Size(48, 13)
        Me.lbSonstige.TabIndex = 3
        Me.lbSonstige.Text = "Sonstige"
        '
        'Label3
        '
        Me.Label3.AutoSize = true
        Me.Label3.Location = New System.Drawing.Point(3, 3)
        Me.Label3.Margin = New System.Windows.Forms.Padding(3, 3, 3, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(104, 13)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "Hochbau Bauleitung"
        '
        'Label2
        '
        Me.Label2.AutoSize = true
        Me.Label2.Location = New System.Drawing.Point(3, 59)
        Me.Label2.Margin = New System.Windows.Forms.Padding(3, 3, 3, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(57, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Betriebsrat"
        '
        'tbBetriebsrat
        '
        Me.tbBetriebsrat.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.tbBetriebsrat.BackColor = System.Drawing.SystemColors.Window
        Me.tbBetriebsrat.Location = New System.Drawing.Point(120, 59)
        Me.tbBetriebsrat.Name = "tbBetriebsrat"
        Me.tbBetriebsrat.ReadOnly = true
        Me.tbBetriebsrat.Size = New System.Drawing.Size(227, 20)
        Me.tbBetriebsrat.TabIndex = 4
        '
        'cmdBetriebsrat
        '
        Me.cmdBetriebsrat.AutoSize = true
        Me.cmdBetriebsrat.BackgroundImage = CType(resources.GetObject("cmdBetriebsrat.BackgroundImage"),System.Drawing.Image)
        Me.cmdBetriebsrat.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.cmdBetriebsrat.FlatAppearance.BorderSize = 0
        Me.cmdBetriebsrat.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdBetriebsrat.ImageKey = "(Keine)"
        Me.cmdBetriebsrat.Location = New System.Drawing.Point(353, 59)
        Me.cmdBetriebsrat.MinimumSize = New System.Drawing.Size(21, 18)
        Me.cmdBetriebsrat.Name = "cmdBetriebsrat"
        Me.cmdBetriebsrat.Size = New System.Drawing.Size(21, 18)
        Me.cmdBetriebsrat.TabIndex = 221
        Me.cmdBetriebsrat.UseVisualStyleBackColor = true
        '
        'lbSonstText
        '
        Me.lbSonstText.AutoSize = true
        Me.lbSonstText.Location = New System.Drawing.Point(383, 59)
        Me.lbSonstText.Margin = New System.Windows.Forms.Padding(3, 3, 3, 0)
        Me.lbSonstText.Name = "lbSonstText"
        Me.lbSonstText.Size = New System.Drawing.Size(103, 13)
        Me.lbSonstText.TabIndex = 3
        Me.lbSonstText.Text = "Sonstige Teilnehmer"
        '
        'tbSonstText
        '
        Me.tbSonstText.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.tbSonstText.BackColor = System.Drawing.SystemColors.Window
        Me.tbSonstText.Location = New System.Drawing.Point(557, 59)
        Me.tbSonstText.Name = "tbSonstText"
        Me.tbSonstText.Size = New System.Drawing.Size(227, 20)
        Me.tbSonstText.TabIndex = 4
        '
        'txtDurchVon
        '
        Me.txtDurchVon.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.txtDurchVon.BackColor = System.Drawing.SystemColors.Window
        Me.txtDurchVon.Location = New System.Drawing.Point(120, 87)
        Me.txtDurchVon.Name = "txtDurchVon"
        Me.txtDurchVon.ReadOnly = true
        Me.txtDurchVon.Size = New System.Drawing.Size(227, 20)
        Me.txtDurchVon.TabIndex = 4
        '
        'Label4
        '
        Me.Label4.AutoSize = true
        Me.Label4.Location = New System.Drawing.Point(3, 87)
        Me.Label4.Margin = New System.Windows.Forms.Padding(3, 3, 3, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(88, 13)
        Me.Label4.TabIndex = 1
        Me.Label4.Text = "durchgeführt von"
        '
        'cmdDurchVon
        '
        Me.cmdDurchVon.AutoSize = true
        Me.cmdDurchVon.BackgroundImage = CType(resources.GetObject("cmdDurchVon.BackgroundImage"),System.Drawing.Image)
        Me.cmdDurchVon.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.cmdDurchVon.FlatAppearance.BorderSize = 0
        Me.cmdDurchVon.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdDurchVon.ImageKey = "(Keine)"
        Me.cmdDurchVon.Location = New System.Drawing.Point(353, 87)
        Me.cmdDurchVon.MinimumSize = New System.Drawing.Size(21, 18)
        Me.cmdDurchVon.Name = "cmdDurchVon"
        Me.cmdDurchVon.Size = New System.Drawing.Size(21, 18)
        Me.cmdDurchVon.TabIndex = 221
        Me.cmdDurchVon.UseVisualStyleBackColor = true
        '
        'cmdSave
        '
        Me.cmdSave.Image = CType(resources.GetObject("cmdSave.Image"),System.Drawing.Image)
        Me.cmdSave.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdSave.Location = New System.Drawing.Point(830, 87)
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.Size = New System.Drawing.Size(82, 22)
        Me.cmdSave.TabIndex = 5
        Me.cmdSave.Text = "Speichern"
        Me.cmdSave.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdSave.UseVisualStyleBackColor = true
        Me.cmdSave.Visible = false
        '
        'txtZurKenntnis
        '
        Me.txtZurKenntnis.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.txtZurKenntnis.BackColor = System.Drawing.SystemColors.Window
        Me.txtZurKenntnis.Location = New System.Drawing.Point(557, 87)
        Me.txtZurKenntnis.Name = "txtZurKenntnis"
        Me.txtZurKenntnis.Size = New System.Drawing.Size(227, 20)
        Me.txtZurKenntnis.TabIndex = 4
        '
        'Label5
        '
        Me.Label5.AutoSize = true
        Me.Label5.Location = New System.Drawing.Point(383, 87)
        Me.Label5.Margin = New System.Windows.Forms.Padding(3, 3, 3, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(150, 13)
        Me.Label5.TabIndex = 1
        Me.Label5.Text = "weitere Personen zur Kenntnis"
        '
        'tabRooms
        '
        Me.tabRooms.Controls.Add(Me.dgRooms)
        Me.tabRooms.Location = New System.Drawing.Point(4, 22)
        Me.tabRooms.Name = "tabRooms"
        Me.tabRooms.Padding = New System.Windows.Forms.Padding(3)
        Me.tabRooms.Size = New System.Drawing.Size(949, 121)
        Me.tabRooms.TabIndex = 2
        Me.tabRooms.Text = "Räume"
        Me.tabRooms.UseVisualStyleBackColor = true
        '
        'dgRooms
        '
        Me.dgRooms.AllowUserToAddRows = false
        Me.dgRooms.AllowUserToDeleteRows = false
        Me.dgRooms.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.dgRooms.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgRooms.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colBez, Me.colTSNR, Me.colRNR, Me.DataGridViewCheckBoxColumn1, Me.DataGridViewTextBoxColumn2})
        Me.dgRooms.DefaultCellBehavior = CType(4,TORTERIO.ADGV.ADGVColumnHeaderCellBehavior)
        Me.dgRooms.DefaultDateTimeGrouping = CType(6,TORTERIO.ADGV.ADGVFilterMenuDateTimeGrouping)
        Me.dgRooms.Location = New System.Drawing.Point(6, 6)
        Me.dgRooms.Name = "dgRooms"
        Me.dgRooms.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgRooms.Size = New System.Drawing.Size(937, 49)
        Me.dgRooms.SortDescription = CType(resources.GetObject("dgRooms.SortDescription"),System.Collections.Generic.Dictionary(Of String, String))
        Me.dgRooms.TabIndex = 3
        '
        'colBez
        '
        Me.colBez.DataPropertyName = "Bezeichnung"
        Me.colBez.HeaderText = "Raumbezeichnung"
        Me.colBez.MinimumWidth = 24
        Me.colBez.Name = "colBez"
        Me.colBez.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colBez.Width = 210
        '
        'colTSNR
        '
        Me.colTSNR.DataPropertyName = "TSNR"
        Me.colTSNR.HeaderText = "Türschildnummer"
        Me.colTSNR.MinimumWidth = 24
        Me.colTSNR.Name = "colTSNR"
        Me.colTSNR.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colRNR
        '
        Me.colRNR.DataPropertyName = "Raumnummer"
        Me.colRNR.HeaderText = "Raumnummer"
        Me.colRNR.MinimumWidth = 24
        Me.colRNR.Name = "colRNR"
        Me.colRNR.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'DataGridViewCheckBoxColumn1
        '
        Me.DataGridViewCheckBoxColumn1.DataPropertyName = "IS_CHECKED"
        Me.DataGridViewCheckBoxColumn1.HeaderText = "Bericht"
        Me.DataGridViewCheckBoxColumn1.MinimumWidth = 24
        Me.DataGridViewCheckBoxColumn1.Name = "DataGridViewCheckBoxColumn1"
        Me.DataGridViewCheckBoxColumn1.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'DataGridViewTextBoxColumn2
        '
        Me.DataGridViewTextBoxColumn2.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn2.HeaderText = ""
        Me.DataGridViewTextBoxColumn2.MinimumWidth = 24
        Me.DataGridViewTextBoxColumn2.Name = "DataGridViewTextBoxColumn2"
        Me.DataGridViewTextBoxColumn2.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'panHTrim_Filter
        '
        Me.panHTrim_Filter.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.panHTrim_Filter.BackColor = TORTERIO.TORTERIO_Theming.Theming.CurrentTheme.AccentColor
        Me.panHTrim_Filter.Location = New System.Drawing.Point(4, 31)
        Me.panHTrim_Filter.Name = "panHTrim_Filter"
        Me.panHTrim_Filter.Size = New System.Drawing.Size(950, 3)
        Me.panHTrim_Filter.TabIndex = 37
        '
        'splMain
        '
        Me.splMain.BackColor = TORTERIO.TORTERIO_Theming.Theming.CurrentTheme.AccentColor
        Me.splMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splMain.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.splMain.Location = New System.Drawing.Point(0, 0)
        Me.splMain.Name = "splMain"
        Me.splMain.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'splMain.Panel1
        '
        Me.splMain.Panel1.BackColor = System.Drawing.Color.White
        Me.splMain.Panel1.Controls.Add(Me.splReport)
        Me.splMain.Panel1.Controls.Add(Me.cmdReport)
        Me.splMain.Panel1.Controls.Add(Me.cmdReloadList)
        Me.splMain.Panel1.Controls.Add(Me.btnClearFilter)
        Me.splMain.Panel1.Controls.Add(Me.cmdSaveView)
        Me.splMain.Panel1.Controls.Add(Me.dgAnlagenList)
        Me.splMain.Panel1.Controls.Add(Me.chkShowRGOnly)
        Me.splMain.Panel1.Controls.Add(Me.dgLiegObjList)
        Me.splMain.Panel1.Controls.Add(Me.panHTrim_Filter)
        Me.splMain.Panel1.Controls.Add(Me.dgFilterLiegObjList)
        Me.splMain.Panel1MinSize = 200
        '
        'splMain.Panel2
        '
        Me.splMain.Panel2.Controls.Add(Me.splRGList)
        Me.splMain.Panel2MinSize = 300
        Me.splMain.Size = New System.Drawing.Size(957, 842)
        Me.splMain.SplitterDistance = 432
        Me.splMain.TabIndex = 43
        '
        'splReport
        '
        Me.splReport.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.splReport.AutoSize = true
        Me.splReport.ContextMenuStrip = Me.cmnuSplitReport
        Me.splReport.Location = New System.Drawing.Point(190, 4)
        Me.splReport.Name = "splReport"
        Me.splReport.Size = New System.Drawing.Size(75, 23)
        Me.splReport.SplitMenu = Nothing
        Me.splReport.SplitMenuStrip = Me.cmnuSplitReport
        Me.splReport.TabIndex = 46
        Me.splReport.Text = "Report"
        Me.splReport.UseVisualStyleBackColor = true
        '
        'cmnuSplitReport
        '
        Me.cmnuSplitReport.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuReport, Me.mnuReportEinsatzSFK})
        Me.cmnuSplitReport.Name = "cmnuSplitReport"
        Me.cmnuSplitReport.Size = New System.Drawing.Size(252, 48)
        '
        'mnuReport
        '
        Me.mnuReport.Name = "mnuReport"
        Me.mnuReport.Size = New System.Drawing.Size(251, 22)
        Me.mnuReport.Text = "Report Fenster anzeigen..."
        '
        'mnuReportEinsatzSFK
        '
        Me.mnuReportEinsatzSFK.Name = "mnuReportEinsatzSFK"
        Me.mnuReportEinsatzSFK.Size = New System.Drawing.Size(251, 22)
        Me.mnuReportEinsatzSFK.Text = "Bericht Einsatzzeiten SFK starten..."
        '
        'cmdReport
        '
        Me.cmdReport.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.cmdReport.Location = New System.Drawing.Point(596, 4)
        Me.cmdReport.Name = "cmdReport"
        Me.cmdReport.Size = New System.Drawing.Size(75, 23)
        Me.cmdReport.TabIndex = 45
        Me.cmdReport.Text = "Report"
        Me.cmdReport.UseVisualStyleBackColor = true
        Me.cmdReport.Visible = false
        '
        'cmdReloadList
        '
        Me.cmdReloadList.Location = New System.Drawing.Point(130, 2)
        Me.cmdReloadList.Name = "cmdReloadList"
        Me.cmdReloadList.Size = New System.Drawing.Size(106, 23)
        Me.cmdReloadList.TabIndex = 44
        Me.cmdReloadList.Text = "Liste neu laden"
        Me.cmdReloadList.UseVisualStyleBackColor = true
        '
        'btnClearFilter
        '
        Me.btnClearFilter.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.btnClearFilter.Location = New System.Drawing.Point(271, 4)
        Me.btnClearFilter.Name = "btnClearFilter"
        Me.btnClearFilter.Size = New System.Drawing.Size(106, 23)
        Me.btnClearFilter.TabIndex = 44
        Me.btnClearFilter.Text = "Alle Filter löschen"
        Me.btnClearFilter.UseVisualStyleBackColor = true
        '
        'cmdSaveView
        '
        Me.cmdSaveView.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.cmdSaveView.Location = New System.Drawing.Point(383, 4)
        Me.cmdSaveView.Name = "cmdSaveView"
        Me.cmdSaveView.Size = New System.Drawing.Size(106, 23)
        Me.cmdSaveView.TabIndex = 44
        Me.cmdSaveView.Text = "Ansicht speichern"
        Me.cmdSaveView.UseVisualStyleBackColor = true
        '
        'dgAnlagenList
        '
        Me.dgAnlagenList.AllowUserToAddRows = false
        Me.dgAnlagenList.AllowUserToDeleteRows = false
        Me.dgAnlagenList.AllowUserToOrderColumns = true
        Me.dgAnlagenList.AllowUserToResizeRows = false
        Me.dgAnlagenList.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.dgAnlagenList.BackgroundColor = System.Drawing.Color.White
        Me.dgAnlagenList.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.dgAnlagenList.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgAnlagenList.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colPIDX_HID, Me.colPIDX_Name, Me.colPIDX_StatusInfo, Me.colPIDX_Select, Me.DataGridViewTextBoxColumn19})
        Me.dgAnlagenList.DefaultCellBehavior = CType(4,TORTERIO.ADGV.ADGVColumnHeaderCellBehavior)
        Me.dgAnlagenList.DefaultDateTimeGrouping = CType(6,TORTERIO.ADGV.ADGVFilterMenuDateTimeGrouping)
        Me.dgAnlagenList.EnableHeadersVisualStyles = false
        Me.dgAnlagenList.Location = New System.Drawing.Point(3, 37)
        Me.dgAnlagenList.Margin = New System.Windows.Forms.Padding(0)
        Me.dgAnlagenList.MultiSelect = false
        Me.dgAnlagenList.Name = "dgAnlagenList"
        Me.dgAnlagenList.RowHeadersWidth = 25
        Me.dgAnlagenList.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgAnlagenList.ShowEditingIcon = false
        Me.dgAnlagenList.Size = New System.Drawing.Size(950, 388)
        Me.dgAnlagenList.SortDescription = CType(resources.GetObject("dgAnlagenList.SortDescription"),System.Collections.Generic.Dictionary(Of String, String))
        Me.dgAnlagenList.TabIndex = 43
        Me.dgAnlagenList.Visible = false
        '
        'colPIDX_HID
        '
        Me.colPIDX_HID.DataPropertyName = "HID"
        Me.colPIDX_HID.HeaderText = "Schlüssel"
        Me.colPIDX_HID.MinimumWidth = 24
        Me.colPIDX_HID.Name = "colPIDX_HID"
        Me.colPIDX_HID.ReadOnly = true
        Me.colPIDX_HID.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colPIDX_HID.Width = 150
        '
        'colPIDX_Name
        '
        Me.colPIDX_Name.DataPropertyName = "Name"
        Me.colPIDX_Name.HeaderText = "Name"
        Me.colPIDX_Name.MinimumWidth = 24
        Me.colPIDX_Name.Name = "colPIDX_Name"
        Me.colPIDX_Name.ReadOnly = true
        Me.colPIDX_Name.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.colPIDX_Name.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colPIDX_Name.Width = 290
        '
        'colPIDX_StatusInfo
        '
        Me.colPIDX_StatusInfo.DataPropertyName = "STATUS_TEXT"
        Me.colPIDX_StatusInfo.HeaderText = "Status Info"
        Me.colPIDX_StatusInfo.MinimumWidth = 24
        Me.colPIDX_StatusInfo.Name = "colPIDX_StatusInfo"
        Me.colPIDX_StatusInfo.ReadOnly = true
        Me.colPIDX_StatusInfo.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colPIDX_Select
        '
        Me.colPIDX_Select.HeaderText = ""
        Me.colPIDX_Select.MinimumWidth = 24
        Me.colPIDX_Select.Name = "colPIDX_Select"
        Me.colPIDX_Select.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colPIDX_Select.Width = 24
        '
        'DataGridViewTextBoxColumn19
        '
        Me.DataGridViewTextBoxColumn19.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn19.HeaderText = ""
        Me.DataGridViewTextBoxColumn19.MinimumWidth = 24
        Me.DataGridViewTextBoxColumn19.Name = "DataGridViewTextBoxColumn19"
        Me.DataGridViewTextBoxColumn19.ReadOnly = true
        Me.DataGridViewTextBoxColumn19.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'chkShowRGOnly
        '
        Me.chkShowRGOnly.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.chkShowRGOnly.AutoSize = true
        Me.chkShowRGOnly.Checked = true
        Me.chkShowRGOnly.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkShowRGOnly.Location = New System.Drawing.Point(735, 8)
        Me.chkShowRGOnly.Name = "chkShowRGOnly"
        Me.chkShowRGOnly.Size = New System.Drawing.Size(15, 14)
        Me.chkShowRGOnly.TabIndex = 39
        Me.chkShowRGOnly.UseVisualStyleBackColor = true
        '
        'dgLiegObjList
        '
        Me.dgLiegObjList.AllowUserToAddRows = false
        Me.dgLiegObjList.AllowUserToDeleteRows = false
        Me.dgLiegObjList.AllowUserToOrderColumns = true
        Me.dgLiegObjList.AllowUserToResizeRows = false
        Me.dgLiegObjList.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.dgLiegObjList.BackgroundColor = System.Drawing.Color.White
        Me.dgLiegObjList.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.dgLiegObjList.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgLiegObjList.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colObjTyp, Me.colWirtschaftskoerper, Me.colObjBez, Me.colAdresse, Me.colStatusInfo, Me.colLIEGID, Me.colObjId, Me.colSelect, Me.DataGridViewTextBoxColumn1})
        Me.dgLiegObjList.DefaultCellBehavior = CType(4,TORTERIO.ADGV.ADGVColumnHeaderCellBehavior)
        Me.dgLiegObjList.DefaultDateTimeGrouping = CType(6,TORTERIO.ADGV.ADGVFilterMenuDateTimeGrouping)
        Me.dgLiegObjList.EnableHeadersVisualStyles = false
        Me.dgLiegObjList.Location = New System.Drawing.Point(3, 37)
        Me.dgLiegObjList.Margin = New System.Windows.Forms.Padding(0)
        Me.dgLiegObjList.MultiSelect = false
        Me.dgLiegObjList.Name = "dgLiegObjList"
        Me.dgLiegObjList.RowHeadersWidth = 25
        Me.dgLiegObjList.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgLiegObjList.ShowEditingIcon = false
        Me.dgLiegObjList.Size = New System.Drawing.Size(950, 388)
        Me.dgLiegObjList.SortDescription = CType(resources.GetObject("dgLiegObjList.SortDescription"),System.Collections.Generic.Dictionary(Of String, String))
        Me.dgLiegObjList.TabIndex = 38
        '
        'colObjTyp
        '
        Me.colObjTyp.DataPropertyName = "ObjektTYP"
        Me.colObjTyp.HeaderText = "Objekttyp"
        Me.colObjTyp.MinimumWidth = 24
        Me.colObjTyp.Name = "colObjTyp"
        Me.colObjTyp.ReadOnly = true
        Me.colObjTyp.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colObjTyp.Width = 150
        '
        'colWirtschaftskoerper
        '
        Me.colWirtschaftskoerper.DataPropertyName = "Wirtschaftskoerper"
        Me.colWirtschaftskoerper.HeaderText = "Wirtschaftseinheit"
        Me.colWirtschaftskoerper.MinimumWidth = 24
        Me.colWirtschaftskoerper.Name = "colWirtschaftskoerper"
        Me.colWirtschaftskoerper.ReadOnly = true
        Me.colWirtschaftskoerper.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.colWirtschaftskoerper.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colWirtschaftskoerper.Width = 290
        '
        'colObjBez
        '
        Me.colObjBez.DataPropertyName = "objektbezeichnung"
        DataGridViewCellStyle9.NullValue = "**ND**"
        Me.colObjBez.DefaultCellStyle = DataGridViewCellStyle9
        Me.colObjBez.HeaderText = "Obj. Bezeichnung"
        Me.colObjBez.MinimumWidth = 24
        Me.colObjBez.Name = "colObjBez"
        Me.colObjBez.ReadOnly = true
        Me.colObjBez.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colObjBez.Width = 140
        '
        'colAdresse
        '
        Me.colAdresse.DataPropertyName = "Adresse"
        Me.colAdresse.HeaderText = "Adresse"
        Me.colAdresse.MinimumWidth = 24
        Me.colAdresse.Name = "colAdresse"
        Me.colAdresse.ReadOnly = true
        Me.colAdresse.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.colAdresse.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colAdresse.Width = 180
        '
        'colStatusInfo
        '
        Me.colStatusInfo.DataPropertyName = "STATUS_TEXT"
        Me.colStatusInfo.HeaderText = "Status Info"
        Me.colStatusInfo.MinimumWidth = 24
        Me.colStatusInfo.Name = "colStatusInfo"
        Me.colStatusInfo.ReadOnly = true
        Me.colStatusInfo.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colLIEGID
        '
        Me.colLIEGID.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colLIEGID.DataPropertyName = "LIEGID"
        DataGridViewCellStyle10.NullValue = "**ND**"
        Me.colLIEGID.DefaultCellStyle = DataGridViewCellStyle10
        Me.colLIEGID.HeaderText = "Lieg-ID"
        Me.colLIEGID.MinimumWidth = 24
        Me.colLIEGID.Name = "colLIEGID"
        Me.colLIEGID.ReadOnly = true
        Me.colLIEGID.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.colLIEGID.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colLIEGID.Width = 73
        '
        'colObjId
        '
        Me.colObjId.DataPropertyName = "objid"
        DataGridViewCellStyle11.NullValue = "**ND**"
        Me.colObjId.DefaultCellStyle = DataGridViewCellStyle11
        Me.colObjId.HeaderText = "Objekt-ID"
        Me.colObjId.MinimumWidth = 24
        Me.colObjId.Name = "colObjId"
        Me.colObjId.ReadOnly = true
        Me.colObjId.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.colObjId.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colObjId.Width = 70
        '
        'colSelect
        '
        Me.colSelect.HeaderText = ""
        Me.colSelect.MinimumWidth = 24
        Me.colSelect.Name = "colSelect"
        Me.colSelect.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colSelect.Width = 24
        '
        'DataGridViewTextBoxColumn1
        '
        Me.DataGridViewTextBoxColumn1.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn1.HeaderText = ""
        Me.DataGridViewTextBoxColumn1.MinimumWidth = 24
        Me.DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        Me.DataGridViewTextBoxColumn1.ReadOnly = true
        Me.DataGridViewTextBoxColumn1.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'dgFilterLiegObjList
        '
        Me.dgFilterLiegObjList.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.dgFilterLiegObjList.Datagrid = Me.dgLiegObjList
        Me.dgFilterLiegObjList.ExcludeColumns = New String(-1) {}
        Me.dgFilterLiegObjList.FilterDelay = 250
        Me.dgFilterLiegObjList.FilterLabel = Nothing
        Me.dgFilterLiegObjList.FilterPrefix = Nothing
        Me.dgFilterLiegObjList.FilterPrefixOr = false
        Me.dgFilterLiegObjList.Location = New System.Drawing.Point(756, 3)
        Me.dgFilterLiegObjList.ManualFilter = Nothing
        Me.dgFilterLiegObjList.ManualFilterOr = false
        Me.dgFilterLiegObjList.MinimumSize = New System.Drawing.Size(0, 22)
        Me.dgFilterLiegObjList.Name = "dgFilterLiegObjList"
        Me.dgFilterLiegObjList.SetFiltertext = ""
        Me.dgFilterLiegObjList.Size = New System.Drawing.Size(197, 22)
        Me.dgFilterLiegObjList.TabIndex = 42
        '
        'cmbListType
        '
        Me.cmbListType.DisplayMember = "Name"
        Me.cmbListType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbListType.FormattingEnabled = true
        Me.cmbListType.Location = New System.Drawing.Point(3, 3)
        Me.cmbListType.Name = "cmbListType"
        Me.cmbListType.Size = New System.Drawing.Size(121, 21)
        Me.cmbListType.TabIndex = 43
        Me.cmbListType.ValueMember = "ListType"
        '
        'DataGridViewTextBoxColumn9
        '
        Me.DataGridViewTextBoxColumn9.DataPropertyName = "Wirtschaftskoerper"
        Me.DataGridViewTextBoxColumn9.HeaderText = "Wirtschaftseinheit"
        Me.DataGridViewTextBoxColumn9.Name = "DataGridViewTextBoxColumn9"
        Me.DataGridViewTextBoxColumn9.ReadOnly = true
        Me.DataGridViewTextBoxColumn9.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewTextBoxColumn9.Width = 290
        '
        'DataGridViewTextBoxColumn10
        '
        Me.DataGridViewTextBoxColumn10.DataPropertyName = "objektbezeichnung"
        DataGridViewCellStyle5.NullValue = "**ND**"
        Me.DataGridViewTextBoxColumn10.DefaultCellStyle = DataGridViewCellStyle5
        Me.DataGridViewTextBoxColumn10.HeaderText = "Obj. Bezeichnung"
        Me.DataGridViewTextBoxColumn10.Name = "DataGridViewTextBoxColumn10"
        Me.DataGridViewTextBoxColumn10.ReadOnly = true
        Me.DataGridViewTextBoxColumn10.Width = 140
        '
        'DataGridViewTextBoxColumn11
        '
        Me.DataGridViewTextBoxColumn11.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.DataGridViewTextBoxColumn11.DataPropertyName = "LIEGID"
        DataGridViewCellStyle6.NullValue = "**ND**"
        Me.DataGridViewTextBoxColumn11.DefaultCellStyle = DataGridViewCellStyle6
        Me.DataGridViewTextBoxColumn11.HeaderText = "Lieg-ID"
        Me.DataGridViewTextBoxColumn11.Name = "DataGridViewTextBoxColumn11"
        Me.DataGridViewTextBoxColumn11.ReadOnly = true
        Me.DataGridViewTextBoxColumn11.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        '
        'DataGridViewTextBoxColumn12
        '
        Me.DataGridViewTextBoxColumn12.DataPropertyName = "objid"
        DataGridViewCellStyle7.NullValue = "**ND**"
        Me.DataGridViewTextBoxColumn12.DefaultCellStyle = DataGridViewCellStyle7
        Me.DataGridViewTextBoxColumn12.HeaderText = "Objekt-ID"
        Me.DataGridViewTextBoxColumn12.Name = "DataGridViewTextBoxColumn12"
        Me.DataGridViewTextBoxColumn12.ReadOnly = true
        Me.DataGridViewTextBoxColumn12.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewTextBoxColumn12.Width = 70
        '
        'DataGridViewTextBoxColumn13
        '
        Me.DataGridViewTextBoxColumn13.DataPropertyName = "Adresse"
        Me.DataGridViewTextBoxColumn13.HeaderText = "Adresse"
        Me.DataGridViewTextBoxColumn13.Name = "DataGridViewTextBoxColumn13"
        Me.DataGridViewTextBoxColumn13.ReadOnly = true
        Me.DataGridViewTextBoxColumn13.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewTextBoxColumn13.Width = 180
        '
        'DataGridViewCheckBoxColumn2
        '
        Me.DataGridViewCheckBoxColumn2.HeaderText = ""
        Me.DataGridViewCheckBoxColumn2.Name = "DataGridViewCheckBoxColumn2"
        Me.DataGridViewCheckBoxColumn2.Width = 20
        '
        'DataGridViewTextBoxColumn14
        '
        Me.DataGridViewTextBoxColumn14.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn14.HeaderText = ""
        Me.DataGridViewTextBoxColumn14.Name = "DataGridViewTextBoxColumn14"
        Me.DataGridViewTextBoxColumn14.ReadOnly = true
        '
        'DataGridViewTextBoxColumn15
        '
        Me.DataGridViewTextBoxColumn15.DataPropertyName = "BESCHREIBUNG"
        Me.DataGridViewTextBoxColumn15.HeaderText = "Beschreibung"
        Me.DataGridViewTextBoxColumn15.Name = "DataGridViewTextBoxColumn15"
        Me.DataGridViewTextBoxColumn15.Width = 210
        '
        'CalendarColumn1
        '
        Me.CalendarColumn1.DataPropertyName = "BEGINN_DT"
        CalendarCellStyle5.Format = "dd.MM.yyyy"
        Me.CalendarColumn1.DefaultCellStyle = CalendarCellStyle5
        Me.CalendarColumn1.EditOnEnter = false
        Me.CalendarColumn1.HeaderText = "Beginn"
        Me.CalendarColumn1.Name = "CalendarColumn1"
        '
        'CalendarColumn2
        '
        Me.CalendarColumn2.DataPropertyName = "ENDE_DT"
        CalendarCellStyle4.Format = "dd.MM.yyyy"
        Me.CalendarColumn2.DefaultCellStyle = CalendarCellStyle4
        Me.CalendarColumn2.EditOnEnter = false
        Me.CalendarColumn2.HeaderText = "Ende"
        Me.CalendarColumn2.Name = "CalendarColumn2"
        '
        'DataGridViewCheckBoxColumn3
        '
        Me.DataGridViewCheckBoxColumn3.DataPropertyName = "ABGESCHLOSSEN"
        Me.DataGridViewCheckBoxColumn3.HeaderText = "Abgeschlossen"
        Me.DataGridViewCheckBoxColumn3.Name = "DataGridViewCheckBoxColumn3"
        '
        'DataGridViewTextBoxColumn16
        '
        Me.DataGridViewTextBoxColumn16.DataPropertyName = "ABGESCHLOSSEN_DT"
        Me.DataGridViewTextBoxColumn16.HeaderText = "Abgeschlossen am"
        Me.DataGridViewTextBoxColumn16.Name = "DataGridViewTextBoxColumn16"
        '
        'DataGridViewTextBoxColumn17
        '
        Me.DataGridViewTextBoxColumn17.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn17.HeaderText = ""
        Me.DataGridViewTextBoxColumn17.Name = "DataGridViewTextBoxColumn17"
        '
        'DataGridViewImageColumn1
        '
        Me.DataGridViewImageColumn1.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.DataGridViewImageColumn1.HeaderText = ""
        Me.DataGridViewImageColumn1.Image = CType(resources.GetObject("DataGridViewImageColumn1.Image"),System.Drawing.Image)
        Me.DataGridViewImageColumn1.ImageLayout = System.Windows.Forms.DataGridViewImageCellLayout.Zoom
        Me.DataGridViewImageColumn1.MinimumWidth = 24
        Me.DataGridViewImageColumn1.Name = "DataGridViewImageColumn1"
        Me.DataGridViewImageColumn1.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'DataGridViewImageColumn2
        '
        Me.DataGridViewImageColumn2.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.DataGridViewImageColumn2.HeaderText = ""
        Me.DataGridViewImageColumn2.Image = CType(resources.GetObject("DataGridViewImageColumn2.Image"),System.Drawing.Image)
        Me.DataGridViewImageColumn2.ImageLayout = System.Windows.Forms.DataGridViewImageCellLayout.Zoom
        Me.DataGridViewImageColumn2.MinimumWidth = 24
        Me.DataGridViewImageColumn2.Name = "DataGridViewImageColumn2"
        Me.DataGridViewImageColumn2.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'ucRGList
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.cmbListType)
        Me.Controls.Add(Me.splMain)
        Me.Name = "ucRGList"
        Me.Size = New System.Drawing.Size(957, 842)
        Me.cmnuRG.ResumeLayout(false)
        Me.splRGList.Panel1.ResumeLayout(false)
        Me.splRGList.Panel2.ResumeLayout(false)
        CType(Me.splRGList,System.ComponentModel.ISupportInitialize).EndInit
        Me.splRGList.ResumeLayout(false)
        Me.Panel3.ResumeLayout(false)
        Me.Panel3.PerformLayout
        CType(Me.dgRGList,System.ComponentModel.ISupportInitialize).EndInit
        Me.tabPersons.ResumeLayout(false)
        Me.tpPersons.ResumeLayout(false)
        Me.TableLayoutPanel1.ResumeLayout(false)
        Me.TableLayoutPanel1.PerformLayout
        Me.tabRooms.ResumeLayout(false)
        CType(Me.dgRooms,System.ComponentModel.ISupportInitialize).EndInit
        Me.splMain.Panel1.ResumeLayout(false)
        Me.splMain.Panel1.PerformLayout
        Me.splMain.Panel2.ResumeLayout(false)
        CType(Me.splMain,System.ComponentModel.ISupportInitialize).EndInit
        Me.splMain.ResumeLayout(false)
        Me.cmnuSplitReport.ResumeLayout(false)
        CType(Me.dgAnlagenList,System.ComponentModel.ISupportInitialize).EndInit
        CType(Me.dgLiegObjList,System.ComponentModel.ISupportInitialize).EndInit
        Me.ResumeLayout(false)
    End Sub
End Class
