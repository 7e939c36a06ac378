<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FMain
    Inherits System.Windows.Forms.Form

    'Form überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle28 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle29 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle30 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FMain))
        Dim DataGridViewCellStyle31 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle32 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.cmsSpende = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.KopierenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiClipboardImport = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiRefNrCopy = New System.Windows.Forms.ToolStripMenuItem()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel2 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel3 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsmiSettings = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.cbOnlyEchtDaten = New System.Windows.Forms.CheckBox()
        Me.bDelete = New System.Windows.Forms.Button()
        Me.cbBmfCheckError = New System.Windows.Forms.CheckBox()
        Me.cbBmfNoCheck = New System.Windows.Forms.CheckBox()
        Me.bCheckBMF = New System.Windows.Forms.Button()
        Me.cbFilterDouble = New System.Windows.Forms.CheckBox()
        Me.dgvSpenden = New TORTERIO.ADGV.AdvancedDataGridView()
        Me.colID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colMultiDelete = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.colDelete = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.colDouble = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.colTestData = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.colErstellt = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colTitle = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colVorName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colNachName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colGeb = New TORTERIO.CalendarColumn()
        Me.colSpende = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colBMI = New System.Windows.Forms.DataGridViewImageColumn()
        Me.colBMF = New System.Windows.Forms.DataGridViewImageColumn()
        Me.colBMFChecked = New System.Windows.Forms.DataGridViewImageColumn()
        Me.colSpendenJahr = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colPLZ = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colStreet = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colHausNr = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colUID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colStatus = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.colBMFCheckStatus = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.colGebOrt = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colGebName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colSex = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colStaat = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colStaatAdresse = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colOrt = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colGemeinde = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colvbPKError = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colError = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.collComment = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colRefNR = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colFill = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDeleteted = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.nudYearFilter = New System.Windows.Forms.NumericUpDown()
        Me.cbYearFilterActive = New System.Windows.Forms.CheckBox()
        Me.cbSpendenError = New System.Windows.Forms.CheckBox()
        Me.cbVbPKError = New System.Windows.Forms.CheckBox()
        Me.bGetvbPK = New System.Windows.Forms.Button()
        Me.cbShowClosed = New System.Windows.Forms.CheckBox()
        Me.dgfbSpenden = New TORTERIO.DataGridFilterBox()
        Me.cbShowOpen = New System.Windows.Forms.CheckBox()
        Me.bReload = New System.Windows.Forms.Button()
        Me.bCommitAll = New System.Windows.Forms.Button()
        Me.ilStatus = New System.Windows.Forms.ImageList(Me.components)
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.tsmiHelp = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiSupport = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiInfoWeb = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiTestSystem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiTest = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmsSpende.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        CType(Me.dgvSpenden, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudYearFilter, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmsSpende
        '
        Me.cmsSpende.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.KopierenToolStripMenuItem, Me.tsmiClipboardImport, Me.tsmiRefNrCopy})
        Me.cmsSpende.Name = "cmsSpende"
        Me.cmsSpende.Size = New System.Drawing.Size(321, 70)
        '
        'KopierenToolStripMenuItem
        '
        Me.KopierenToolStripMenuItem.Name = "KopierenToolStripMenuItem"
        Me.KopierenToolStripMenuItem.Size = New System.Drawing.Size(320, 22)
        Me.KopierenToolStripMenuItem.Text = "Spender kopieren"
        '
        'tsmiClipboardImport
        '
        Me.tsmiClipboardImport.Name = "tsmiClipboardImport"
        Me.tsmiClipboardImport.Size = New System.Drawing.Size(320, 22)
        Me.tsmiClipboardImport.Text = "Spenden aus der Zwischenablage übernehmen"
        '
        'tsmiRefNrCopy
        '
        Me.tsmiRefNrCopy.Name = "tsmiRefNrCopy"
        Me.tsmiRefNrCopy.Size = New System.Drawing.Size(320, 22)
        Me.tsmiRefNrCopy.Text = "Refeneznummer kopieren"
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel1, Me.ToolStripStatusLabel2, Me.ToolStripStatusLabel3})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 606)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.StatusStrip1.Size = New System.Drawing.Size(1340, 22)
        Me.StatusStrip1.TabIndex = 1
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(464, 17)
        Me.ToolStripStatusLabel1.Text = "Nutzung ausschließlich für Freiwillige Feuerwehren des Beispielverbandes"
        '
        'ToolStripStatusLabel2
        '
        Me.ToolStripStatusLabel2.Name = "ToolStripStatusLabel2"
        Me.ToolStripStatusLabel2.Size = New System.Drawing.Size(596, 17)
        Me.ToolStripStatusLabel2.Spring = True
        '
        'ToolStripStatusLabel3
        '
        Me.ToolStripStatusLabel3.Name = "ToolStripStatusLabel3"
        Me.ToolStripStatusLabel3.Size = New System.Drawing.Size(265, 17)
        Me.ToolStripStatusLabel3.Text = "Copyright ©  2018 by Muster Software"
        '
        'tsmiSettings
        '
        Me.tsmiSettings.Name = "tsmiSettings"
        Me.tsmiSettings.Size = New System.Drawing.Size(90, 20)
        Me.tsmiSettings.Text = "Einstellungen"
        '
        'tsmiLog
        '
        Me.tsmiLog.Name = "tsmiLog"
        Me.tsmiLog.Size = New System.Drawing.Size(39, 20)
        Me.tsmiLog.Text = "Log"
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.Panel1.Controls.Add(Me.cbOnlyEchtDaten)
        Me.Panel1.Controls.Add(Me.bDelete)
        Me.Panel1.Controls.Add(Me.cbBmfCheckError)
        Me.Panel1.Controls.Add(Me.cbBmfNoCheck)
        Me.Panel1.Controls.Add(Me.bCheckBMF)
        Me.Panel1.Controls.Add(Me.cbFilterDouble)
        Me.Panel1.Controls.Add(Me.dgvSpenden)
        Me.Panel1.Controls.Add(Me.nudYearFilter)
        Me.Panel1.Controls.Add(Me.cbYearFilterActive)
        Me.Panel1.Controls.Add(Me.cbSpendenError)
        Me.Panel1.Controls.Add(Me.cbVbPKError)
        Me.Panel1.Controls.Add(Me.bGetvbPK)
        Me.Panel1.Controls.Add(Me.cbShowClosed)
        Me.Panel1.Controls.Add(Me.dgfbSpenden)
        Me.Panel1.Controls.Add(Me.cbShowOpen)
        Me.Panel1.Controls.Add(Me.bReload)
        Me.Panel1.Controls.Add(Me.bCommitAll)
        Me.Panel1.Location = New System.Drawing.Point(12, 27)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(1316, 576)
        Me.Panel1.TabIndex = 4
        '
        'cbOnlyEchtDaten
        '
        Me.cbOnlyEchtDaten.AutoSize = True
        Me.cbOnlyEchtDaten.Location = New System.Drawing.Point(889, 8)
        Me.cbOnlyEchtDaten.Name = "cbOnlyEchtDaten"
        Me.cbOnlyEchtDaten.Size = New System.Drawing.Size(93, 17)
        Me.cbOnlyEchtDaten.TabIndex = 49
        Me.cbOnlyEchtDaten.Text = "nur Echtdaten"
        Me.cbOnlyEchtDaten.UseVisualStyleBackColor = True
        '
        'bDelete
        '
        Me.bDelete.Image = Global.Spendenverwaltung.My.Resources.Resources.delete
        Me.bDelete.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.bDelete.Location = New System.Drawing.Point(82, 3)
        Me.bDelete.Name = "bDelete"
        Me.bDelete.Size = New System.Drawing.Size(76, 23)
        Me.bDelete.TabIndex = 48
        Me.bDelete.Text = "    Löschen"
        Me.bDelete.UseVisualStyleBackColor = True
        '
        'cbBmfCheckError
        '
        Me.cbBmfCheckError.AutoSize = True
        Me.cbBmfCheckError.Location = New System.Drawing.Point(760, 7)
        Me.cbBmfCheckError.Name = "cbBmfCheckError"
        Me.cbBmfCheckError.Size = New System.Drawing.Size(123, 17)
        Me.cbBmfCheckError.TabIndex = 47
        Me.cbBmfCheckError.Text = "BMF bestätigt Fehler"
        Me.cbBmfCheckError.UseVisualStyleBackColor = True
        '
        'cbBmfNoCheck
        '
        Me.cbBmfNoCheck.AutoSize = True
        Me.cbBmfNoCheck.Location = New System.Drawing.Point(639, 7)
        Me.cbBmfNoCheck.Name = "cbBmfNoCheck"
        Me.cbBmfNoCheck.Size = New System.Drawing.Size(117, 17)
        Me.cbBmfNoCheck.TabIndex = 46
        Me.cbBmfNoCheck.Text = "BMF nicht bestätigt"
        Me.cbBmfNoCheck.UseVisualStyleBackColor = True
        '
        'bCheckBMF
        '
        Me.bCheckBMF.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bCheckBMF.Image = Global.Spendenverwaltung.My.Resources.Resources.FormRunHS
        Me.bCheckBMF.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.bCheckBMF.Location = New System.Drawing.Point(1196, 550)
        Me.bCheckBMF.Name = "bCheckBMF"
        Me.bCheckBMF.Size = New System.Drawing.Size(115, 23)
        Me.bCheckBMF.TabIndex = 45
        Me.bCheckBMF.Text = "   BMF bestätigen"
        Me.bCheckBMF.UseVisualStyleBackColor = True
        '
        'cbFilterDouble
        '
        Me.cbFilterDouble.AutoSize = True
        Me.cbFilterDouble.Location = New System.Drawing.Point(564, 7)
        Me.cbFilterDouble.Name = "cbFilterDouble"
        Me.cbFilterDouble.Size = New System.Drawing.Size(69, 17)
        Me.cbFilterDouble.TabIndex = 44
        Me.cbFilterDouble.Text = "Doppelte"
        Me.cbFilterDouble.UseVisualStyleBackColor = True
        '
        'dgvSpenden
        '
        Me.dgvSpenden.AllowUserToDeleteRows = False
        Me.dgvSpenden.AllowUserToOrderColumns = True
        Me.dgvSpenden.AllowUserToResizeRows = False
        Me.dgvSpenden.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvSpenden.BackgroundColor = System.Drawing.Color.White
        Me.dgvSpenden.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvSpenden.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colID, Me.colMultiDelete, Me.colDelete, Me.colDouble, Me.colTestData, Me.colErstellt, Me.colTitle, Me.colVorName, Me.colNachName, Me.colGeb, Me.colSpende, Me.colBMI, Me.colBMF, Me.colBMFChecked, Me.colSpendenJahr, Me.colPLZ, Me.colStreet, Me.colHausNr, Me.colUID, Me.colStatus, Me.colBMFCheckStatus, Me.colGebOrt, Me.colGebName, Me.colSex, Me.colStaat, Me.colStaatAdresse, Me.colOrt, Me.colGemeinde, Me.colvbPKError, Me.colError, Me.collComment, Me.colRefNR, Me.colFill, Me.colDeleteted})
        Me.dgvSpenden.ContextMenuStrip = Me.cmsSpende
        Me.dgvSpenden.DefaultCellBehavior = TORTERIO.ADGV.ADGVColumnHeaderCellBehavior.SortingFiltering
        Me.dgvSpenden.DefaultDateTimeGrouping = TORTERIO.ADGV.ADGVFilterMenuDateTimeGrouping.Year
        Me.dgvSpenden.Location = New System.Drawing.Point(3, 32)
        Me.dgvSpenden.MultiSelect = False
        Me.dgvSpenden.Name = "dgvSpenden"
        Me.dgvSpenden.RowHeadersVisible = False
        Me.dgvSpenden.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvSpenden.Size = New System.Drawing.Size(1310, 512)
        Me.dgvSpenden.TabIndex = 5
        '
        'colID
        '
        Me.colID.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colID.DataPropertyName = "NR"
        Me.colID.HeaderText = "Nr."
        Me.colID.MinimumWidth = 24
        Me.colID.Name = "colID"
        Me.colID.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colID.Visible = False
        '
        'colMultiDelete
        '
        Me.colMultiDelete.HeaderText = ""
        Me.colMultiDelete.MinimumWidth = 24
        Me.colMultiDelete.Name = "colMultiDelete"
        Me.colMultiDelete.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colMultiDelete.Width = 25
        '
        'colDelete
        '
        Me.colDelete.DataPropertyName = "DELETED"
        Me.colDelete.HeaderText = ""
        Me.colDelete.MinimumWidth = 24
        Me.colDelete.Name = "colDelete"
        Me.colDelete.ReadOnly = True
        Me.colDelete.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.colDelete.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colDelete.Text = "Löschen"
        Me.colDelete.UseColumnTextForLinkValue = True
        Me.colDelete.Width = 60
        '
        'colDouble
        '
        Me.colDouble.DataPropertyName = "DOUBLE"
        Me.colDouble.HeaderText = "Doppelt"
        Me.colDouble.MinimumWidth = 24
        Me.colDouble.Name = "colDouble"
        Me.colDouble.ReadOnly = True
        Me.colDouble.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.colDouble.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colDouble.Width = 50
        '
        'colTestData
        '
        Me.colTestData.HeaderText = "Testdaten"
        Me.colTestData.MinimumWidth = 24
        Me.colTestData.Name = "colTestData"
        Me.colTestData.ReadOnly = True
        Me.colTestData.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colTestData.Width = 60
        '
        'colErstellt
        '
        Me.colErstellt.DataPropertyName = "CRDAT"
        Me.colErstellt.HeaderText = "Erstellt"
        Me.colErstellt.MinimumWidth = 24
        Me.colErstellt.Name = "colErstellt"
        Me.colErstellt.ReadOnly = True
        Me.colErstellt.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colTitle
        '
        Me.colTitle.DataPropertyName = "TITEL"
        Me.colTitle.HeaderText = "Titel"
        Me.colTitle.MinimumWidth = 24
        Me.colTitle.Name = "colTitle"
        Me.colTitle.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colTitle.Width = 60
        '
        'colVorName
        '
        Me.colVorName.DataPropertyName = "VORNAME"
        Me.colVorName.HeaderText = "Vorname"
        Me.colVorName.MinimumWidth = 24
        Me.colVorName.Name = "colVorName"
        Me.colVorName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colNachName
        '
        Me.colNachName.DataPropertyName = "NACHNAME"
        Me.colNachName.HeaderText = "Nachname"
        Me.colNachName.MinimumWidth = 24
        Me.colNachName.Name = "colNachName"
        Me.colNachName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colGeb
        '
        Me.colGeb.DataPropertyName = "GEB_DATUM"
        DataGridViewCellStyle28.Format = "d"
        Me.colGeb.DefaultCellStyle = DataGridViewCellStyle28
        Me.colGeb.EditOnEnter = False
        Me.colGeb.HeaderText = "Geburtstag"
        Me.colGeb.MinimumWidth = 24
        Me.colGeb.Name = "colGeb"
        Me.colGeb.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.colGeb.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colSpende
        '
        Me.colSpende.DataPropertyName = "SPENDE"
        DataGridViewCellStyle29.Format = "C2"
        DataGridViewCellStyle29.NullValue = "0"
        Me.colSpende.DefaultCellStyle = DataGridViewCellStyle29
        Me.colSpende.HeaderText = "Spende €"
        Me.colSpende.MinimumWidth = 24
        Me.colSpende.Name = "colSpende"
        Me.colSpende.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colBMI
        '
        DataGridViewCellStyle30.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.colBMI.DefaultCellStyle = DataGridViewCellStyle30
        Me.colBMI.HeaderText = "BMI"
        Me.colBMI.Image = CType(resources.GetObject("colBMI.Image"), System.Drawing.Image)
        Me.colBMI.ImageLayout = System.Windows.Forms.DataGridViewImageCellLayout.Zoom
        Me.colBMI.MinimumWidth = 24
        Me.colBMI.Name = "colBMI"
        Me.colBMI.ReadOnly = True
        Me.colBMI.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.colBMI.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colBMI.Width = 50
        '
        'colBMF
        '
        DataGridViewCellStyle31.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.colBMF.DefaultCellStyle = DataGridViewCellStyle31
        Me.colBMF.HeaderText = "BMF"
        Me.colBMF.Image = CType(resources.GetObject("colBMF.Image"), System.Drawing.Image)
        Me.colBMF.ImageLayout = System.Windows.Forms.DataGridViewImageCellLayout.Zoom
        Me.colBMF.MinimumWidth = 24
        Me.colBMF.Name = "colBMF"
        Me.colBMF.ReadOnly = True
        Me.colBMF.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.colBMF.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colBMF.Width = 50
        '
        'colBMFChecked
        '
        DataGridViewCellStyle32.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.colBMFChecked.DefaultCellStyle = DataGridViewCellStyle32
        Me.colBMFChecked.HeaderText = "BMF bestätigt"
        Me.colBMFChecked.Image = Global.Spendenverwaltung.My.Resources.Resources.delete
        Me.colBMFChecked.ImageLayout = System.Windows.Forms.DataGridViewImageCellLayout.Zoom
        Me.colBMFChecked.MinimumWidth = 24
        Me.colBMFChecked.Name = "colBMFChecked"
        Me.colBMFChecked.ReadOnly = True
        Me.colBMFChecked.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colBMFChecked.Width = 50
        '
        'colSpendenJahr
        '
        Me.colSpendenJahr.DataPropertyName = "SPENDENJAHR"
        Me.colSpendenJahr.HeaderText = "Spendenjahr"
        Me.colSpendenJahr.MinimumWidth = 24
        Me.colSpendenJahr.Name = "colSpendenJahr"
        Me.colSpendenJahr.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colPLZ
        '
        Me.colPLZ.DataPropertyName = "PLZ"
        Me.colPLZ.HeaderText = "PLZ"
        Me.colPLZ.MinimumWidth = 24
        Me.colPLZ.Name = "colPLZ"
        Me.colPLZ.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colPLZ.Width = 40
        '
        'colStreet
        '
        Me.colStreet.DataPropertyName = "STRASSE"
        Me.colStreet.HeaderText = "Straße"
        Me.colStreet.MinimumWidth = 24
        Me.colStreet.Name = "colStreet"
        Me.colStreet.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colHausNr
        '
        Me.colHausNr.DataPropertyName = "HAUS_NR"
        Me.colHausNr.HeaderText = "Haus Nr."
        Me.colHausNr.MinimumWidth = 24
        Me.colHausNr.Name = "colHausNr"
        Me.colHausNr.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colUID
        '
        Me.colUID.DataPropertyName = "UID"
        Me.colUID.HeaderText = "UID"
        Me.colUID.MinimumWidth = 24
        Me.colUID.Name = "colUID"
        Me.colUID.ReadOnly = True
        Me.colUID.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colUID.Visible = False
        '
        'colStatus
        '
        Me.colStatus.DataPropertyName = "DURCHGEFUEHRT"
        Me.colStatus.HeaderText = "Durchgeführt"
        Me.colStatus.MinimumWidth = 24
        Me.colStatus.Name = "colStatus"
        Me.colStatus.ReadOnly = True
        Me.colStatus.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.colStatus.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colStatus.Visible = False
        '
        'colBMFCheckStatus
        '
        Me.colBMFCheckStatus.DataPropertyName = "BMFCHECK"
        Me.colBMFCheckStatus.HeaderText = "colBMFCheckStatus"
        Me.colBMFCheckStatus.MinimumWidth = 24
        Me.colBMFCheckStatus.Name = "colBMFCheckStatus"
        Me.colBMFCheckStatus.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.colBMFCheckStatus.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colBMFCheckStatus.Visible = False
        '
        'colGebOrt
        '
        Me.colGebOrt.DataPropertyName = "GEB_ORT"
        Me.colGebOrt.HeaderText = "Geb. Ort"
        Me.colGebOrt.MinimumWidth = 24
        Me.colGebOrt.Name = "colGebOrt"
        Me.colGebOrt.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colGebOrt.Visible = False
        '
        'colGebName
        '
        Me.colGebName.DataPropertyName = "GEB_NAME"
        Me.colGebName.HeaderText = "Geb. Name"
        Me.colGebName.MinimumWidth = 24
        Me.colGebName.Name = "colGebName"
        Me.colGebName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colGebName.Visible = False
        '
        'colSex
        '
        Me.colSex.DataPropertyName = "SEX"
        Me.colSex.HeaderText = "Geschlecht"
        Me.colSex.MinimumWidth = 24
        Me.colSex.Name = "colSex"
        Me.colSex.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colSex.Visible = False
        '
        'colStaat
        '
        Me.colStaat.DataPropertyName = "STAAT"
        Me.colStaat.HeaderText = "Staatsangehörigkeit"
        Me.colStaat.MinimumWidth = 24
        Me.colStaat.Name = "colStaat"
        Me.colStaat.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colStaat.Visible = False
        '
        'colStaatAdresse
        '
        Me.colStaatAdresse.DataPropertyName = "ADRESSE_STAAT"
        Me.colStaatAdresse.HeaderText = "Anschrift Staat"
        Me.colStaatAdresse.MinimumWidth = 24
        Me.colStaatAdresse.Name = "colStaatAdresse"
        Me.colStaatAdresse.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colStaatAdresse.Visible = False
        '
        'colOrt
        '
        Me.colOrt.DataPropertyName = "ORT"
        Me.colOrt.HeaderText = "Ort"
        Me.colOrt.MinimumWidth = 24
        Me.colOrt.Name = "colOrt"
        Me.colOrt.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colOrt.Visible = False
        '
        'colGemeinde
        '
        Me.colGemeinde.DataPropertyName = "GEMEINDE"
        Me.colGemeinde.HeaderText = "Gemeinde"
        Me.colGemeinde.MinimumWidth = 24
        Me.colGemeinde.Name = "colGemeinde"
        Me.colGemeinde.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colGemeinde.Visible = False
        '
        'colvbPKError
        '
        Me.colvbPKError.DataPropertyName = "VBPKERROR"
        Me.colvbPKError.HeaderText = "vbPk Fehler"
        Me.colvbPKError.MinimumWidth = 24
        Me.colvbPKError.Name = "colvbPKError"
        Me.colvbPKError.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colvbPKError.Visible = False
        '
        'colError
        '
        Me.colError.DataPropertyName = "ERROR"
        Me.colError.HeaderText = "Spenden Fehler"
        Me.colError.MinimumWidth = 24
        Me.colError.Name = "colError"
        Me.colError.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colError.Visible = False
        '
        'collComment
        '
        Me.collComment.DataPropertyName = "COMMENT"
        Me.collComment.HeaderText = "Kommentar"
        Me.collComment.MinimumWidth = 24
        Me.collComment.Name = "collComment"
        Me.collComment.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colRefNR
        '
        Me.colRefNR.DataPropertyName = "REFNR"
        Me.colRefNR.HeaderText = "RefNr"
        Me.colRefNR.MinimumWidth = 24
        Me.colRefNR.Name = "colRefNR"
        Me.colRefNR.ReadOnly = True
        Me.colRefNR.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colRefNR.Width = 150
        '
        'colFill
        '
        Me.colFill.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colFill.HeaderText = ""
        Me.colFill.MinimumWidth = 24
        Me.colFill.Name = "colFill"
        Me.colFill.ReadOnly = True
        Me.colFill.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colDeleteted
        '
        Me.colDeleteted.DataPropertyName = "DELETED"
        Me.colDeleteted.HeaderText = ""
        Me.colDeleteted.MinimumWidth = 24
        Me.colDeleteted.Name = "colDeleteted"
        Me.colDeleteted.ReadOnly = True
        Me.colDeleteted.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colDeleteted.Visible = False
        '
        'nudYearFilter
        '
        Me.nudYearFilter.Location = New System.Drawing.Point(479, 5)
        Me.nudYearFilter.Maximum = New Decimal(New Integer() {4000, 0, 0, 0})
        Me.nudYearFilter.Name = "nudYearFilter"
        Me.nudYearFilter.Size = New System.Drawing.Size(79, 20)
        Me.nudYearFilter.TabIndex = 4
        '
        'cbYearFilterActive
        '
        Me.cbYearFilterActive.AutoSize = True
        Me.cbYearFilterActive.Location = New System.Drawing.Point(458, 7)
        Me.cbYearFilterActive.Name = "cbYearFilterActive"
        Me.cbYearFilterActive.Size = New System.Drawing.Size(15, 14)
        Me.cbYearFilterActive.TabIndex = 3
        Me.cbYearFilterActive.UseVisualStyleBackColor = True
        '
        'cbSpendenError
        '
        Me.cbSpendenError.AutoSize = True
        Me.cbSpendenError.Location = New System.Drawing.Point(693, 9)
        Me.cbSpendenError.Name = "cbSpendenError"
        Me.cbSpendenError.Size = New System.Drawing.Size(101, 17)
        Me.cbSpendenError.TabIndex = 43
        Me.cbSpendenError.Text = "Spenden Fehler"
        Me.cbSpendenError.UseVisualStyleBackColor = True
        Me.cbSpendenError.Visible = False
        '
        'cbVbPKError
        '
        Me.cbVbPKError.AutoSize = True
        Me.cbVbPKError.Location = New System.Drawing.Point(671, 8)
        Me.cbVbPKError.Name = "cbVbPKError"
        Me.cbVbPKError.Size = New System.Drawing.Size(83, 17)
        Me.cbVbPKError.TabIndex = 42
        Me.cbVbPKError.Text = "vbPk Fehler"
        Me.cbVbPKError.UseVisualStyleBackColor = True
        Me.cbVbPKError.Visible = False
        '
        'bGetvbPK
        '
        Me.bGetvbPK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bGetvbPK.Image = Global.Spendenverwaltung.My.Resources.Resources.key
        Me.bGetvbPK.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.bGetvbPK.Location = New System.Drawing.Point(950, 550)
        Me.bGetvbPK.Name = "bGetvbPK"
        Me.bGetvbPK.Size = New System.Drawing.Size(115, 23)
        Me.bGetvbPK.TabIndex = 6
        Me.bGetvbPK.Text = "  Alle  vbPK holen"
        Me.bGetvbPK.UseVisualStyleBackColor = True
        '
        'cbShowClosed
        '
        Me.cbShowClosed.AutoSize = True
        Me.cbShowClosed.Location = New System.Drawing.Point(303, 6)
        Me.cbShowClosed.Name = "cbShowClosed"
        Me.cbShowClosed.Size = New System.Drawing.Size(149, 17)
        Me.cbShowClosed.TabIndex = 2
        Me.cbShowClosed.Text = "abgeschlossene Spenden"
        Me.cbShowClosed.UseVisualStyleBackColor = True
        '
        'dgfbSpenden
        '
        Me.dgfbSpenden.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgfbSpenden.Datagrid = Me.dgvSpenden
        Me.dgfbSpenden.ExcludeColumns = New String(-1) {}
        Me.dgfbSpenden.FilterDelay = 500
        Me.dgfbSpenden.FilterLabel = Nothing
        Me.dgfbSpenden.FilterPrefix = Nothing
        Me.dgfbSpenden.FilterPrefixOr = False
        Me.dgfbSpenden.Location = New System.Drawing.Point(1140, 4)
        Me.dgfbSpenden.ManualFilter = Nothing
        Me.dgfbSpenden.ManualFilterOr = False
        Me.dgfbSpenden.MinimumSize = New System.Drawing.Size(0, 22)
        Me.dgfbSpenden.Name = "dgfbSpenden"
        Me.dgfbSpenden.SetFiltertext = "Suchtext hier eingeben..."
        Me.dgfbSpenden.Size = New System.Drawing.Size(173, 22)
        Me.dgfbSpenden.TabIndex = 39
        '
        'cbShowOpen
        '
        Me.cbShowOpen.AutoSize = True
        Me.cbShowOpen.Location = New System.Drawing.Point(164, 7)
        Me.cbShowOpen.Name = "cbShowOpen"
        Me.cbShowOpen.Size = New System.Drawing.Size(133, 17)
        Me.cbShowOpen.TabIndex = 1
        Me.cbShowOpen.Text = "ausstehende Spenden"
        Me.cbShowOpen.UseVisualStyleBackColor = True
        '
        'bReload
        '
        Me.bReload.Image = Global.Spendenverwaltung.My.Resources.Resources.Refresh
        Me.bReload.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.bReload.Location = New System.Drawing.Point(3, 3)
        Me.bReload.Name = "bReload"
        Me.bReload.Size = New System.Drawing.Size(76, 23)
        Me.bReload.TabIndex = 0
        Me.bReload.Text = "    Neu laden"
        Me.bReload.UseVisualStyleBackColor = True
        '
        'bCommitAll
        '
        Me.bCommitAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bCommitAll.Image = Global.Spendenverwaltung.My.Resources.Resources.FormRunHS
        Me.bCommitAll.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.bCommitAll.Location = New System.Drawing.Point(1075, 550)
        Me.bCommitAll.Name = "bCommitAll"
        Me.bCommitAll.Size = New System.Drawing.Size(115, 23)
        Me.bCommitAll.TabIndex = 7
        Me.bCommitAll.Text = "   Alle Freigeben"
        Me.bCommitAll.UseVisualStyleBackColor = True
        '
        'ilStatus
        '
        Me.ilStatus.ImageStream = CType(resources.GetObject("ilStatus.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ilStatus.TransparentColor = System.Drawing.Color.Transparent
        Me.ilStatus.Images.SetKeyName(0, "x.png")
        Me.ilStatus.Images.SetKeyName(1, "OK.png")
        Me.ilStatus.Images.SetKeyName(2, "Execute.png")
        Me.ilStatus.Images.SetKeyName(3, "help_lm.bmp")
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmiSettings, Me.tsmiLog, Me.tsmiHelp, Me.tsmiTestSystem, Me.ToolStripMenuItem1})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.MenuStrip1.Size = New System.Drawing.Size(1340, 24)
        Me.MenuStrip1.TabIndex = 2
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'tsmiHelp
        '
        Me.tsmiHelp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmiSupport, Me.tsmiInfoWeb})
        Me.tsmiHelp.Name = "tsmiHelp"
        Me.tsmiHelp.Size = New System.Drawing.Size(24, 20)
        Me.tsmiHelp.Text = "?"
        '
        'tsmiSupport
        '
        Me.tsmiSupport.Name = "tsmiSupport"
        Me.tsmiSupport.Size = New System.Drawing.Size(116, 22)
        Me.tsmiSupport.Text = "Support"
        '
        'tsmiInfoWeb
        '
        Me.tsmiInfoWeb.Name = "tsmiInfoWeb"
        Me.tsmiInfoWeb.Size = New System.Drawing.Size(116, 22)
        Me.tsmiInfoWeb.Text = "Info"
        '
        'tsmiTestSystem
        '
        Me.tsmiTestSystem.ForeColor = System.Drawing.Color.Red
        Me.tsmiTestSystem.Name = "tsmiTestSystem"
        Me.tsmiTestSystem.Size = New System.Drawing.Size(239, 20)
        Me.tsmiTestSystem.Text = "Achtung Sie befinden Sich im Testsystem!"
        Me.tsmiTestSystem.Visible = False
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmiTest})
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(127, 20)
        Me.ToolStripMenuItem1.Text = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Visible = False
        '
        'tsmiTest
        '
        Me.tsmiTest.Name = "tsmiTest"
        Me.tsmiTest.Size = New System.Drawing.Size(95, 22)
        Me.tsmiTest.Text = "Test"
        '
        'FMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(1340, 628)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "FMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Spenden"
        Me.cmsSpende.ResumeLayout(False)
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.dgvSpenden, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudYearFilter, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents tsmiSettings As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents bReload As System.Windows.Forms.Button
    Friend WithEvents bCommitAll As System.Windows.Forms.Button
    Friend WithEvents cbShowOpen As System.Windows.Forms.CheckBox
    Friend WithEvents dgfbSpenden As TORTERIO.DataGridFilterBox
    Friend WithEvents cbShowClosed As System.Windows.Forms.CheckBox
    Friend WithEvents bGetvbPK As System.Windows.Forms.Button
    Friend WithEvents dgvSpenden As TORTERIO.ADGV.AdvancedDataGridView
    Friend WithEvents ToolStripStatusLabel2 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel3 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents cbSpendenError As System.Windows.Forms.CheckBox
    Friend WithEvents cbVbPKError As System.Windows.Forms.CheckBox
    Friend WithEvents nudYearFilter As System.Windows.Forms.NumericUpDown
    Friend WithEvents cbYearFilterActive As System.Windows.Forms.CheckBox
    Friend WithEvents tsmiLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ilStatus As System.Windows.Forms.ImageList
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents cmsSpende As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents KopierenToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsmiClipboardImport As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsmiTestSystem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsmiHelp As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsmiSupport As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsmiInfoWeb As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cbFilterDouble As System.Windows.Forms.CheckBox
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsmiTest As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents bCheckBMF As System.Windows.Forms.Button
    Friend WithEvents cbBmfCheckError As System.Windows.Forms.CheckBox
    Friend WithEvents cbBmfNoCheck As System.Windows.Forms.CheckBox
    Friend WithEvents bDelete As System.Windows.Forms.Button
    Friend WithEvents cbOnlyEchtDaten As System.Windows.Forms.CheckBox
    Friend WithEvents colID As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colMultiDelete As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents colDelete As System.Windows.Forms.DataGridViewLinkColumn
    Friend WithEvents colDouble As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents colTestData As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents colErstellt As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colTitle As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colVorName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colNachName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colGeb As TORTERIO.CalendarColumn
    Friend WithEvents colSpende As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colBMI As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents colBMF As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents colBMFChecked As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents colSpendenJahr As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colPLZ As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colStreet As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colHausNr As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colUID As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colStatus As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents colBMFCheckStatus As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents colGebOrt As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colGebName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colSex As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colStaat As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colStaatAdresse As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colOrt As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colGemeinde As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colvbPKError As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colError As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents collComment As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colRefNR As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colFill As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDeleteted As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents tsmiRefNrCopy As System.Windows.Forms.ToolStripMenuItem
End Class
