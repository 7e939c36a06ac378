<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucRGElementsFilter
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
        Me.cmdSelectNodes = New System.Windows.Forms.Button()
        Me.dgFilter = New TORTERIO.ADGV.AdvancedDataGridView()
        Me.cmdAddDOXElements = New System.Windows.Forms.Button()
        Me.cmbAppSpaces = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.DataGridView1 = New TORTERIO.ADGV.AdvancedDataGridView()
        Me.DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn3 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn4 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn5 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewComboBoxColumn1 = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.DataGridViewLinkColumn1 = New TORTERIO.TORTERIO_LinkColumn()
        Me.DataGridViewTextBoxColumn6 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.colElementArt = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colFilterType = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colElementKey = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colElementArtFilter = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colEditType = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.colRemove = New TORTERIO.TORTERIO_LinkColumn()
        Me.colFill = New System.Windows.Forms.DataGridViewTextBoxColumn()
        CType(Me.dgFilter, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdSelectNodes
        '
        Me.cmdSelectNodes.Location = New System.Drawing.Point(3, 3)
        Me.cmdSelectNodes.Name = "cmdSelectNodes"
        Me.cmdSelectNodes.Size = New System.Drawing.Size(167, 23)
        Me.cmdSelectNodes.TabIndex = 0
        Me.cmdSelectNodes.Text = "Grundelemente hinzufügen"
        Me.cmdSelectNodes.UseVisualStyleBackColor = True
        '
        'dgFilter
        '
        Me.dgFilter.AllowUserToAddRows = False
        Me.dgFilter.AllowUserToDeleteRows = False
        Me.dgFilter.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.dgFilter.BackgroundColor = System.Drawing.Color.White
        Me.dgFilter.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgFilter.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colElementArt, Me.colFilterType, Me.colName, Me.colElementKey, Me.colElementArtFilter, Me.colEditType, Me.colRemove, Me.colFill})
        Me.dgFilter.Location = New System.Drawing.Point(3, 32)
        Me.dgFilter.Name = "dgFilter"
        Me.dgFilter.ReadOnly = True
        Me.dgFilter.Size = New System.Drawing.Size(881, 232)
        Me.dgFilter.TabIndex = 1
        '
        'cmdAddDOXElements
        '
        Me.cmdAddDOXElements.Location = New System.Drawing.Point(3, 40)
        Me.cmdAddDOXElements.Name = "cmdAddDOXElements"
        Me.cmdAddDOXElements.Size = New System.Drawing.Size(167, 23)
        Me.cmdAddDOXElements.TabIndex = 2
        Me.cmdAddDOXElements.Text = "Geräte hinzufügen"
        Me.cmdAddDOXElements.UseVisualStyleBackColor = True
        '
        'cmbAppSpaces
        '
        Me.cmbAppSpaces.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbAppSpaces.FormattingEnabled = True
        Me.cmbAppSpaces.Location = New System.Drawing.Point(115, 13)
        Me.cmbAppSpaces.Name = "cmbAppSpaces"
        Me.cmbAppSpaces.Size = New System.Drawing.Size(205, 21)
        Me.cmbAppSpaces.TabIndex = 3
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(10, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(99, 13)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Applikationsbereich"
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(3, 3)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.cmdSelectNodes)
        Me.SplitContainer1.Panel1.Controls.Add(Me.dgFilter)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.cmbAppSpaces)
        Me.SplitContainer1.Panel2.Controls.Add(Me.DataGridView1)
        Me.SplitContainer1.Panel2.Controls.Add(Me.Label1)
        Me.SplitContainer1.Panel2.Controls.Add(Me.cmdAddDOXElements)
        Me.SplitContainer1.Size = New System.Drawing.Size(887, 609)
        Me.SplitContainer1.SplitterDistance = 267
        Me.SplitContainer1.TabIndex = 5
        '
        'DataGridView1
        '
        Me.DataGridView1.AllowUserToAddRows = False
        Me.DataGridView1.AllowUserToDeleteRows = False
        Me.DataGridView1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.DataGridView1.BackgroundColor = System.Drawing.Color.White
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView1.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewTextBoxColumn1, Me.DataGridViewTextBoxColumn2, Me.DataGridViewTextBoxColumn3, Me.DataGridViewTextBoxColumn4, Me.DataGridViewTextBoxColumn5, Me.DataGridViewComboBoxColumn1, Me.DataGridViewLinkColumn1, Me.DataGridViewTextBoxColumn6})
        Me.DataGridView1.Location = New System.Drawing.Point(3, 69)
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.ReadOnly = True
        Me.DataGridView1.Size = New System.Drawing.Size(881, 266)
        Me.DataGridView1.TabIndex = 1
        '
        'DataGridViewTextBoxColumn1
        '
        Me.DataGridViewTextBoxColumn1.DataPropertyName = "ArtName"
        Me.DataGridViewTextBoxColumn1.HeaderText = ""
        Me.DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        Me.DataGridViewTextBoxColumn1.ReadOnly = True
        '
        'DataGridViewTextBoxColumn2
        '
        Me.DataGridViewTextBoxColumn2.HeaderText = "Art"
        Me.DataGridViewTextBoxColumn2.Name = "DataGridViewTextBoxColumn2"
        Me.DataGridViewTextBoxColumn2.ReadOnly = True
        '
        'DataGridViewTextBoxColumn3
        '
        Me.DataGridViewTextBoxColumn3.DataPropertyName = "NAME"
        Me.DataGridViewTextBoxColumn3.HeaderText = "Name"
        Me.DataGridViewTextBoxColumn3.Name = "DataGridViewTextBoxColumn3"
        Me.DataGridViewTextBoxColumn3.ReadOnly = True
        Me.DataGridViewTextBoxColumn3.Width = 160
        '
        'DataGridViewTextBoxColumn4
        '
        Me.DataGridViewTextBoxColumn4.DataPropertyName = "FILTER_ELEMENT_KEY"
        Me.DataGridViewTextBoxColumn4.HeaderText = "Schlüssel"
        Me.DataGridViewTextBoxColumn4.Name = "DataGridViewTextBoxColumn4"
        Me.DataGridViewTextBoxColumn4.ReadOnly = True
        '
        'DataGridViewTextBoxColumn5
        '
        Me.DataGridViewTextBoxColumn5.DataPropertyName = "Räume"
        Me.DataGridViewTextBoxColumn5.HeaderText = "Element Art"
        Me.DataGridViewTextBoxColumn5.Name = "DataGridViewTextBoxColumn5"
        Me.DataGridViewTextBoxColumn5.ReadOnly = True
        Me.DataGridViewTextBoxColumn5.Width = 110
        '
        'DataGridViewComboBoxColumn1
        '
        Me.DataGridViewComboBoxColumn1.HeaderText = "Bearbeitungsart"
        Me.DataGridViewComboBoxColumn1.Name = "DataGridViewComboBoxColumn1"
        Me.DataGridViewComboBoxColumn1.ReadOnly = True
        '
        'DataGridViewLinkColumn1
        '
        Me.DataGridViewLinkColumn1.HeaderText = ""
        Me.DataGridViewLinkColumn1.Name = "DataGridViewLinkColumn1"
        Me.DataGridViewLinkColumn1.ReadOnly = True
        Me.DataGridViewLinkColumn1.Text = "Entfernen"
        '
        'DataGridViewTextBoxColumn6
        '
        Me.DataGridViewTextBoxColumn6.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn6.HeaderText = ""
        Me.DataGridViewTextBoxColumn6.Name = "DataGridViewTextBoxColumn6"
        Me.DataGridViewTextBoxColumn6.ReadOnly = True
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 1
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.Controls.Add(Me.SplitContainer1, 0, 0)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 2
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 35.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(893, 650)
        Me.TableLayoutPanel1.TabIndex = 6
        '
        'colElementArt
        '
        Me.colElementArt.DataPropertyName = "ArtName"
        Me.colElementArt.HeaderText = ""
        Me.colElementArt.Name = "colElementArt"
        Me.colElementArt.ReadOnly = True
        '
        'colFilterType
        '
        Me.colFilterType.HeaderText = "Modus"
        Me.colFilterType.Name = "colFilterType"
        Me.colFilterType.ReadOnly = True
        '
        'colName
        '
        Me.colName.DataPropertyName = "NAME"
        Me.colName.HeaderText = "Name"
        Me.colName.Name = "colName"
        Me.colName.ReadOnly = True
        Me.colName.Width = 160
        '
        'colElementKey
        '
        Me.colElementKey.DataPropertyName = "FILTER_ELEMENT_KEY"
        Me.colElementKey.HeaderText = "Schlüssel"
        Me.colElementKey.Name = "colElementKey"
        Me.colElementKey.ReadOnly = True
        '
        'colElementArtFilter
        '
        Me.colElementArtFilter.DataPropertyName = "Räume"
        Me.colElementArtFilter.HeaderText = "Element Art"
        Me.colElementArtFilter.Name = "colElementArtFilter"
        Me.colElementArtFilter.ReadOnly = True
        Me.colElementArtFilter.Width = 110
        '
        'colEditType
        '
        Me.colEditType.HeaderText = "Bearbeitungsart"
        Me.colEditType.Name = "colEditType"
        Me.colEditType.ReadOnly = True
        '
        'colRemove
        '
        Me.colRemove.HeaderText = ""
        Me.colRemove.Name = "colRemove"
        Me.colRemove.ReadOnly = True
        Me.colRemove.Text = "Entfernen"
        '
        'colFill
        '
        Me.colFill.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colFill.HeaderText = ""
        Me.colFill.Name = "colFill"
        Me.colFill.ReadOnly = True
        '
        'ucRGElementsFilter
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Name = "ucRGElementsFilter"
        Me.Size = New System.Drawing.Size(893, 650)
        CType(Me.dgFilter, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.Panel2.PerformLayout()
        Me.SplitContainer1.ResumeLayout(False)
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cmdSelectNodes As System.Windows.Forms.Button
    Friend WithEvents dgFilter As TORTERIO.ADGV.AdvancedDataGridView
    Friend WithEvents cmdAddDOXElements As System.Windows.Forms.Button
    Friend WithEvents cmbAppSpaces As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents DataGridView1 As TORTERIO.ADGV.AdvancedDataGridView
    Friend WithEvents DataGridViewTextBoxColumn1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn3 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn4 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn5 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewComboBoxColumn1 As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents DataGridViewLinkColumn1 As TORTERIO.TORTERIO_LinkColumn
    Friend WithEvents DataGridViewTextBoxColumn6 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colElementArt As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colFilterType As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colElementKey As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colElementArtFilter As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colEditType As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents colRemove As TORTERIO.TORTERIO_LinkColumn
    Friend WithEvents colFill As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel

End Class
