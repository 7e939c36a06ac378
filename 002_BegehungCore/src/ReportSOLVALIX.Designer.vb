<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ReportSOLVALIX
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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
        Me.btnRun = New System.Windows.Forms.Button()
        Me.tbAst = New System.Windows.Forms.TextBox()
        Me.cbAll = New System.Windows.Forms.CheckBox()
        Me.tabconReport = New System.Windows.Forms.TabControl()
        Me.tabAst = New System.Windows.Forms.TabPage()
        Me.tabMitarbeiter = New System.Windows.Forms.TabPage()
        Me.dgMitarbeiter = New TORTERIO.TORTERIO_DataGridView()
        Me.tabMonat = New System.Windows.Forms.TabPage()
        Me.dgMonat = New TORTERIO.TORTERIO_DataGridView()
        Me.colChecked = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.colName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewCheckBoxColumn1 = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.colMonat = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.tabconReport.SuspendLayout()
        Me.tabAst.SuspendLayout()
        Me.tabMitarbeiter.SuspendLayout()
        CType(Me.dgMitarbeiter, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabMonat.SuspendLayout()
        CType(Me.dgMonat, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnRun
        '
        Me.btnRun.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRun.Location = New System.Drawing.Point(298, 242)
        Me.btnRun.Name = "btnRun"
        Me.btnRun.Size = New System.Drawing.Size(107, 23)
        Me.btnRun.TabIndex = 9
        Me.btnRun.Text = "Bericht Starten"
        Me.btnRun.UseVisualStyleBackColor = True
        '
        'tbAst
        '
        Me.tbAst.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbAst.Location = New System.Drawing.Point(116, 7)
        Me.tbAst.Name = "tbAst"
        Me.tbAst.Size = New System.Drawing.Size(273, 20)
        Me.tbAst.TabIndex = 10
        '
        'cbAll
        '
        Me.cbAll.AutoSize = True
        Me.cbAll.Location = New System.Drawing.Point(6, 9)
        Me.cbAll.Name = "cbAll"
        Me.cbAll.Size = New System.Drawing.Size(104, 17)
        Me.cbAll.TabIndex = 11
        Me.cbAll.Text = "Alle Arbeitsstätte"
        Me.cbAll.UseVisualStyleBackColor = True
        '
        'tabconReport
        '
        Me.tabconReport.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabconReport.Controls.Add(Me.tabAst)
        Me.tabconReport.Controls.Add(Me.tabMitarbeiter)
        Me.tabconReport.Controls.Add(Me.tabMonat)
        Me.tabconReport.Location = New System.Drawing.Point(12, 12)
        Me.tabconReport.Name = "tabconReport"
        Me.tabconReport.SelectedIndex = 0
        Me.tabconReport.Size = New System.Drawing.Size(403, 224)
        Me.tabconReport.TabIndex = 12
        '
        'tabAst
        '
        Me.tabAst.Controls.Add(Me.cbAll)
        Me.tabAst.Controls.Add(Me.tbAst)
        Me.tabAst.Location = New System.Drawing.Point(4, 22)
        Me.tabAst.Name = "tabAst"
        Me.tabAst.Padding = New System.Windows.Forms.Padding(3)
        Me.tabAst.Size = New System.Drawing.Size(395, 198)
        Me.tabAst.TabIndex = 0
        Me.tabAst.Text = "Arbeitsstätten"
        Me.tabAst.UseVisualStyleBackColor = True
        '
        'tabMitarbeiter
        '
        Me.tabMitarbeiter.Controls.Add(Me.dgMitarbeiter)
        Me.tabMitarbeiter.Location = New System.Drawing.Point(4, 22)
        Me.tabMitarbeiter.Margin = New System.Windows.Forms.Padding(0)
        Me.tabMitarbeiter.Name = "tabMitarbeiter"
        Me.tabMitarbeiter.Padding = New System.Windows.Forms.Padding(3)
        Me.tabMitarbeiter.Size = New System.Drawing.Size(395, 198)
        Me.tabMitarbeiter.TabIndex = 1
        Me.tabMitarbeiter.Text = "Mitarbeiter"
        Me.tabMitarbeiter.UseVisualStyleBackColor = True
        '
        'dgMitarbeiter
        '
        Me.dgMitarbeiter.BackgroundColor = System.Drawing.Color.White
        Me.dgMitarbeiter.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgMitarbeiter.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colChecked, Me.colName})
        Me.dgMitarbeiter.Location = New System.Drawing.Point(0, 0)
        Me.dgMitarbeiter.Name = "dgMitarbeiter"
        Me.dgMitarbeiter.RowHeadersVisible = False
        Me.dgMitarbeiter.Size = New System.Drawing.Size(395, 198)
        Me.dgMitarbeiter.TabIndex = 0
        Me.dgMitarbeiter.Dock = DockStyle.Fill
        '
        'tabMonat
        '
        Me.tabMonat.Controls.Add(Me.dgMonat)
        Me.tabMonat.Location = New System.Drawing.Point(4, 22)
        Me.tabMonat.Name = "tabMonat"
        Me.tabMonat.Size = New System.Drawing.Size(395, 198)
        Me.tabMonat.TabIndex = 2
        Me.tabMonat.Text = "Monate"
        Me.tabMonat.UseVisualStyleBackColor = True
        '
        'dgMonat
        '
        Me.dgMonat.BackgroundColor = System.Drawing.Color.White
        Me.dgMonat.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgMonat.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewCheckBoxColumn1, Me.colMonat})
        Me.dgMonat.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgMonat.Location = New System.Drawing.Point(0, 0)
        Me.dgMonat.Name = "dgMonat"
        Me.dgMonat.RowHeadersVisible = False
        Me.dgMonat.Size = New System.Drawing.Size(395, 198)
        Me.dgMonat.TabIndex = 0
        '
        'colChecked
        '
        Me.colChecked.DataPropertyName = "Checked"
        Me.colChecked.HeaderText = ""
        Me.colChecked.Name = "colChecked"
        Me.colChecked.Width = 30
        '
        'colName
        '
        Me.colName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colName.DataPropertyName = "Name"
        Me.colName.HeaderText = "Name"
        Me.colName.Name = "colName"
        '
        'DataGridViewCheckBoxColumn1
        '
        Me.DataGridViewCheckBoxColumn1.DataPropertyName = "Checked"
        Me.DataGridViewCheckBoxColumn1.HeaderText = ""
        Me.DataGridViewCheckBoxColumn1.Name = "DataGridViewCheckBoxColumn1"
        Me.DataGridViewCheckBoxColumn1.Width = 30
        '
        'colMonat
        '
        Me.colMonat.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colMonat.DataPropertyName = "date"
        Me.colMonat.HeaderText = "Monat"
        Me.colMonat.Name = "colMonat"
        '
        'ReportSOLVALIX
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(427, 272)
        Me.Controls.Add(Me.tabconReport)
        Me.Controls.Add(Me.btnRun)
        Me.Name = "ReportSOLVALIX"
        Me.ShowIcon = False
        Me.Tag = ""
        Me.Text = "Bericht"
        Me.tabconReport.ResumeLayout(False)
        Me.tabAst.ResumeLayout(False)
        Me.tabAst.PerformLayout()
        Me.tabMitarbeiter.ResumeLayout(False)
        CType(Me.dgMitarbeiter, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabMonat.ResumeLayout(False)
        CType(Me.dgMonat, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents btnRun As System.Windows.Forms.Button
    Friend WithEvents tbAst As System.Windows.Forms.TextBox
    Friend WithEvents cbAll As System.Windows.Forms.CheckBox
    Friend WithEvents tabconReport As System.Windows.Forms.TabControl
    Friend WithEvents tabAst As System.Windows.Forms.TabPage
    Friend WithEvents tabMitarbeiter As System.Windows.Forms.TabPage
    Friend WithEvents tabMonat As System.Windows.Forms.TabPage
    Friend WithEvents dgMitarbeiter As TORTERIO.TORTERIO_DataGridView
    Friend WithEvents dgMonat As TORTERIO.TORTERIO_DataGridView
    Friend WithEvents colChecked As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents colName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewCheckBoxColumn1 As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents colMonat As System.Windows.Forms.DataGridViewTextBoxColumn
End Class
