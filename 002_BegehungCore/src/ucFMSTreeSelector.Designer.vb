<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucFMSTreeSelector
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ucFMSTreeSelector))
        Me.trvFMS = New TORTERIO.TORTERIO_TreeView()
        Me.imgDataTree = New System.Windows.Forms.ImageList(Me.components)
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lstTypes = New TORTERIO.TORTERIO_ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(),System.Windows.Forms.ColumnHeader)
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer()
        Me.dgvRooms = New TORTERIO.ADGV.AdvancedDataGridView()
        Me.colChecked = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.colTSNR = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colRNR = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colRKVID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colRaumnutz = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDetNutz = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colKategorie = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colBeleg = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.colFill = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cmbNorm = New System.Windows.Forms.ComboBox()
        Me.cmbTypes = New System.Windows.Forms.ComboBox()
        Me.cmdRemoveType = New System.Windows.Forms.Button()
        Me.cmdAddType = New System.Windows.Forms.Button()
        CType(Me.SplitContainer1,System.ComponentModel.ISupportInitialize).BeginInit
        Me.SplitContainer1.Panel1.SuspendLayout
        Me.SplitContainer1.Panel2.SuspendLayout
        Me.SplitContainer1.SuspendLayout
        CType(Me.SplitContainer2,System.ComponentModel.ISupportInitialize).BeginInit
        Me.SplitContainer2.Panel1.SuspendLayout
        Me.SplitContainer2.Panel2.SuspendLayout
        Me.SplitContainer2.SuspendLayout
        CType(Me.dgvRooms,System.ComponentModel.ISupportInitialize).BeginInit
        Me.Panel1.SuspendLayout
        Me.SuspendLayout
        '
        'trvFMS
        '
        Me.trvFMS.CheckBoxes = true
        Me.trvFMS.Dock = System.Windows.Forms.DockStyle.Fill
        Me.trvFMS.ImageIndex = 0
        Me.trvFMS.ImageList = Me.imgDataTree
        Me.trvFMS.Location = New System.Drawing.Point(0, 0)
        Me.trvFMS.Name = "trvFMS"
        Me.trvFMS.SelectedImageIndex = 0
        Me.trvFMS.Size = New System.Drawing.Size(201, 204)
        Me.trvFMS.TabIndex = 3
        '
        'imgDataTree
        '
        Me.imgDataTree.ImageStream = CType(resources.GetObject("imgDataTree.ImageStream"),System.Windows.Forms.ImageListStreamer)
        Me.imgDataTree.TransparentColor = System.Drawing.Color.White
        Me.imgDataTree.Images.SetKeyName(0, "ansicht")
        Me.imgDataTree.Images.SetKeyName(1, "aussenpl")
        Me.imgDataTree.Images.SetKeyName(2, "gesch")
        Me.imgDataTree.Images.SetKeyName(3, "objekt")
        Me.imgDataTree.Images.SetKeyName(4, "schnitt")
        Me.imgDataTree.Images.SetKeyName(5, "hollaus")
        Me.imgDataTree.Images.SetKeyName(6, "boxout")
        Me.imgDataTree.Images.SetKeyName(7, "box")
        Me.imgDataTree.Images.SetKeyName(8, "dwf_NotFound")
        Me.imgDataTree.Images.SetKeyName(9, "dir")
        Me.imgDataTree.Images.SetKeyName(10, "filedefault")
        Me.imgDataTree.Images.SetKeyName(11, "dwf")
        Me.imgDataTree.Images.SetKeyName(12, "mdb")
        Me.imgDataTree.Images.SetKeyName(13, "zip")
        Me.imgDataTree.Images.SetKeyName(14, "pic")
        Me.imgDataTree.Images.SetKeyName(15, "doc")
        Me.imgDataTree.Images.SetKeyName(16, "dwg")
        Me.imgDataTree.Images.SetKeyName(17, "pdf")
        Me.imgDataTree.Images.SetKeyName(18, "txt")
        Me.imgDataTree.Images.SetKeyName(19, "xls")
        Me.imgDataTree.Images.SetKeyName(20, "GBMP")
        Me.imgDataTree.Images.SetKeyName(21, "lieg")
        Me.imgDataTree.Images.SetKeyName(22, "land")
        Me.imgDataTree.Images.SetKeyName(23, "lieg_ix")
        Me.imgDataTree.Images.SetKeyName(24, "abort")
        Me.imgDataTree.Images.SetKeyName(25, "Refresh.bmp")
        Me.imgDataTree.Images.SetKeyName(26, "empty")
        '
        'Label1
        '
        Me.Label1.AutoSize = true
        Me.Label1.Location = New System.Drawing.Point(3, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(51, 13)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Elemente"
        '
        'Label2
        '
        Me.Label2.AutoSize = true
        Me.Label2.Location = New System.Drawing.Point(3, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(44, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Gewerk"
        '
        'lstTypes
        '
        Me.lstTypes.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top  _
            Or System.Windows.Forms.AnchorStyles.Bottom)  _
            Or System.Windows.Forms.AnchorStyles.Left)  _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.lstTypes.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1})
        Me.lstTypes.FullRowSelect = true
        Me.lstTypes.Location = New System.Drawing.Point(6, 48)
        Me.lstTypes.MultiSelect = false
        Me.lstTypes.Name = "lstTypes"
        Me.lstTypes.Size = New System.Drawing.Size(603, 169)
        Me.lstTypes.TabIndex = 5
        Me.lstTypes.UseCompatibleStateImageBehavior = false
        Me.lstTypes.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Gewerk"
        Me.ColumnHeader1.Width = 305
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.SplitContainer2)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Label1)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.cmbTypes)
        Me.SplitContainer1.Panel2.Controls.Add(Me.cmdRemoveType)
        Me.SplitContainer1.Panel2.Controls.Add(Me.cmdAddType)
        Me.SplitContainer1.Panel2.Controls.Add(Me.Label2)
        Me.SplitContainer1.Panel2.Controls.Add(Me.lstTypes)
        Me.SplitContainer1.Size = New System.Drawing.Size(612, 447)
        Me.SplitContainer1.SplitterDistance = 223
        Me.SplitContainer1.TabIndex = 6
        '
        'SplitContainer2
        '
        Me.SplitContainer2.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top  _
            Or System.Windows.Forms.AnchorStyles.Bottom)  _
            Or System.Windows.Forms.AnchorStyles.Left)  _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.SplitContainer2.Location = New System.Drawing.Point(6, 16)
        Me.SplitContainer2.Name = "SplitContainer2"
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.Controls.Add(Me.trvFMS)
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.dgvRooms)
        Me.SplitContainer2.Panel2.Controls.Add(Me.Panel1)
        Me.SplitContainer2.Size = New System.Drawing.Size(603, 204)
        Me.SplitContainer2.SplitterDistance = 201
        Me.SplitContainer2.TabIndex = 6
        '
        'dgvRooms
        '
        Me.dgvRooms.AllowUserToAddRows = false
        Me.dgvRooms.AllowUserToDeleteRows = false
        Me.dgvRooms.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top  _
            Or System.Windows.Forms.AnchorStyles.Bottom)  _
            Or System.Windows.Forms.AnchorStyles.Left)  _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.dgvRooms.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvRooms.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colChecked, Me.colTSNR, Me.colRNR, Me.colRKVID, Me.colRaumnutz, Me.colDetNutz, Me.colKategorie, Me.colBeleg, Me.colFill})
        Me.dgvRooms.DefaultCellBehavior = TORTERIO.ADGV.ADGVColumnHeaderCellBehavior.SortingFiltering
        Me.dgvRooms.DefaultDateTimeGrouping = TORTERIO.ADGV.ADGVFilterMenuDateTimeGrouping.Second
        Me.dgvRooms.Location = New System.Drawing.Point(0, 27)
        Me.dgvRooms.Name = "dgvRooms"
        Me.dgvRooms.Size = New System.Drawing.Size(398, 177)
        Me.dgvRooms.TabIndex = 5
        '
        'colChecked
        '
        Me.colChecked.DataPropertyName = "IsChecked"
        Me.colChecked.FalseValue = "False"
        Me.colChecked.HeaderText = ""
        Me.colChecked.MinimumWidth = 24
        Me.colChecked.Name = "colChecked"
        Me.colChecked.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colChecked.TrueValue = "True"
        Me.colChecked.Width = 30
        '
        'colTSNR
        '
        Me.colTSNR.DataPropertyName = "TUERSNR"
        Me.colTSNR.HeaderText = "Türschildnummer"
        Me.colTSNR.MinimumWidth = 24
        Me.colTSNR.Name = "colTSNR"
        Me.colTSNR.ReadOnly = true
        Me.colTSNR.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colRNR
        '
        Me.colRNR.DataPropertyName = "RAUMBUCHNUMMER"
        Me.colRNR.HeaderText = "Raumnummer"
        Me.colRNR.MinimumWidth = 24
        Me.colRNR.Name = "colRNR"
        Me.colRNR.ReadOnly = true
        Me.colRNR.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colRKVID
        '
        Me.colRKVID.DataPropertyName = "RKV_ID"
        Me.colRKVID.HeaderText = "RKV_ID"
        Me.colRKVID.MinimumWidth = 24
        Me.colRKVID.Name = "colRKVID"
        Me.colRKVID.ReadOnly = true
        Me.colRKVID.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colRaumnutz
        '
        Me.colRaumnutz.DataPropertyName = "NUTZUNG"
        Me.colRaumnutz.HeaderText = "Raumnutzung"
        Me.colRaumnutz.MinimumWidth = 24
        Me.colRaumnutz.Name = "colRaumnutz"
        Me.colRaumnutz.ReadOnly = true
        Me.colRaumnutz.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colDetNutz
        '
        Me.colDetNutz.DataPropertyName = "FLNUTZ_TEXT"
        Me.colDetNutz.HeaderText = "Detailnutzung"
        Me.colDetNutz.MinimumWidth = 24
        Me.colDetNutz.Name = "colDetNutz"
        Me.colDetNutz.ReadOnly = true
        Me.colDetNutz.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colKategorie
        '
        Me.colKategorie.DataPropertyName = "FLNUTZKAT_TEXT"
        Me.colKategorie.HeaderText = "Kategorie"
        Me.colKategorie.MinimumWidth = 24
        Me.colKategorie.Name = "colKategorie"
        Me.colKategorie.ReadOnly = true
        Me.colKategorie.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colBeleg
        '
        Me.colBeleg.DataPropertyName = "Belegungsplanung"
        Me.colBeleg.FalseValue = ""
        Me.colBeleg.HeaderText = "Belegungsplanung vorhanden"
        Me.colBeleg.MinimumWidth = 24
        Me.colBeleg.Name = "colBeleg"
        Me.colBeleg.ReadOnly = true
        Me.colBeleg.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colBeleg.TrueValue = ""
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
        Me.Panel1.Controls.Add(Me.Label3)
        Me.Panel1.Controls.Add(Me.cmbNorm)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Right
        Me.Panel1.Location = New System.Drawing.Point(144, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(254, 204)
        Me.Panel1.TabIndex = 8
        '
        'Label3
        '
        Me.Label3.Anchor = CType((System.Windows.Forms.AnchorStyles.Top  _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.Label3.AutoSize = true
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.Label3.Location = New System.Drawing.Point(11, 6)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(113, 13)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "Flächennutzung nach "
        '
        'cmbNorm
        '
        Me.cmbNorm.Anchor = CType((System.Windows.Forms.AnchorStyles.Top  _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.cmbNorm.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbNorm.FormattingEnabled = true
        Me.cmbNorm.Location = New System.Drawing.Point(130, 3)
        Me.cmbNorm.Name = "cmbNorm"
        Me.cmbNorm.Size = New System.Drawing.Size(121, 21)
        Me.cmbNorm.TabIndex = 6
        '
        'cmbTypes
        '
        Me.cmbTypes.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTypes.FormattingEnabled = true
        Me.cmbTypes.Items.AddRange(New Object() {"Räume"})
        Me.cmbTypes.Location = New System.Drawing.Point(6, 21)
        Me.cmbTypes.Name = "cmbTypes"
        Me.cmbTypes.Size = New System.Drawing.Size(186, 21)
        Me.cmbTypes.TabIndex = 7
        '
        'cmdRemoveType
        '
        Me.cmdRemoveType.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.cmdRemoveType.Image = Global.Begehung.Core.My.Resources.Resources.Delete_16
        Me.cmdRemoveType.Location = New System.Drawing.Point(570, 19)
        Me.cmdRemoveType.Name = "cmdRemoveType"
        Me.cmdRemoveType.Size = New System.Drawing.Size(39, 23)
        Me.cmdRemoveType.TabIndex = 6
        Me.cmdRemoveType.UseVisualStyleBackColor = true
        '
        'cmdAddType
        '
        Me.cmdAddType.Location = New System.Drawing.Point(198, 19)
        Me.cmdAddType.Name = "cmdAddType"
        Me.cmdAddType.Size = New System.Drawing.Size(75, 23)
        Me.cmdAddType.TabIndex = 6
        Me.cmdAddType.Text = "Hinzufügen"
        Me.cmdAddType.UseVisualStyleBackColor = true
        '
        'ucFMSTreeSelector
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.SplitContainer1)
        Me.Name = "ucFMSTreeSelector"
        Me.Size = New System.Drawing.Size(612, 447)
        Me.SplitContainer1.Panel1.ResumeLayout(false)
        Me.SplitContainer1.Panel1.PerformLayout
        Me.SplitContainer1.Panel2.ResumeLayout(false)
        Me.SplitContainer1.Panel2.PerformLayout
        CType(Me.SplitContainer1,System.ComponentModel.ISupportInitialize).EndInit
        Me.SplitContainer1.ResumeLayout(false)
        Me.SplitContainer2.Panel1.ResumeLayout(false)
        Me.SplitContainer2.Panel2.ResumeLayout(false)
        CType(Me.SplitContainer2,System.ComponentModel.ISupportInitialize).EndInit
        Me.SplitContainer2.ResumeLayout(false)
        CType(Me.dgvRooms,System.ComponentModel.ISupportInitialize).EndInit
        Me.Panel1.ResumeLayout(false)
        Me.Panel1.PerformLayout
        Me.ResumeLayout(false)

End Sub
    Friend WithEvents trvFMS As System.Windows.Forms.TreeView
    Friend WithEvents imgDataTree As System.Windows.Forms.ImageList
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lstTypes As System.Windows.Forms.ListView
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents cmbTypes As System.Windows.Forms.ComboBox
    Friend WithEvents cmdRemoveType As System.Windows.Forms.Button
    Friend WithEvents cmdAddType As System.Windows.Forms.Button
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents SplitContainer2 As System.Windows.Forms.SplitContainer
    Friend WithEvents cmbNorm As System.Windows.Forms.ComboBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents colChecked As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents colTSNR As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colRNR As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colRKVID As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colRaumnutz As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDetNutz As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colKategorie As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colBeleg As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents colFill As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgvRooms As TORTERIO.ADGV.AdvancedDataGridView
End Class
