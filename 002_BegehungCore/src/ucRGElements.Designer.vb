<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucRGElements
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
        Me.dgElements = New TORTERIO.ADGV.AdvancedDataGridView
        Me.ucElementFilter = New Begehung.Core.ucRGElementsFilter
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer
        Me.cmdApplyFilter = New System.Windows.Forms.Button
        Me.colElementArt = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colElementKey = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colElementData = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colFill = New System.Windows.Forms.DataGridViewTextBoxColumn
        CType(Me.dgElements, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'dgElements
        '
        Me.dgElements.AllowUserToAddRows = False
        Me.dgElements.AllowUserToDeleteRows = False
        Me.dgElements.BackgroundColor = System.Drawing.Color.White
        Me.dgElements.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgElements.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colElementArt, Me.colElementKey, Me.colElementData, Me.colFill})
        Me.dgElements.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgElements.Location = New System.Drawing.Point(0, 0)
        Me.dgElements.Name = "dgElements"
        Me.dgElements.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgElements.Size = New System.Drawing.Size(894, 244)
        Me.dgElements.TabIndex = 0
        '
        'ucElementFilter
        '
        Me.ucElementFilter.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.ucElementFilter.Location = New System.Drawing.Point(3, 3)
        Me.ucElementFilter.Name = "ucElementFilter"
        Me.ucElementFilter.RGId = New System.Guid("00000000-0000-0000-0000-000000000000")
        Me.ucElementFilter.Size = New System.Drawing.Size(888, 213)
        Me.ucElementFilter.TabIndex = 1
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
        Me.SplitContainer1.Panel1.Controls.Add(Me.cmdApplyFilter)
        Me.SplitContainer1.Panel1.Controls.Add(Me.ucElementFilter)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.dgElements)
        Me.SplitContainer1.Size = New System.Drawing.Size(894, 496)
        Me.SplitContainer1.SplitterDistance = 248
        Me.SplitContainer1.TabIndex = 2
        '
        'cmdApplyFilter
        '
        Me.cmdApplyFilter.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdApplyFilter.Location = New System.Drawing.Point(3, 222)
        Me.cmdApplyFilter.Name = "cmdApplyFilter"
        Me.cmdApplyFilter.Size = New System.Drawing.Size(130, 23)
        Me.cmdApplyFilter.TabIndex = 2
        Me.cmdApplyFilter.Text = "Filter anwenden"
        Me.cmdApplyFilter.UseVisualStyleBackColor = True
        '
        'colElementArt
        '
        Me.colElementArt.DataPropertyName = "EL_TYP_NAME"
        Me.colElementArt.HeaderText = "Typ"
        Me.colElementArt.Name = "colElementArt"
        '
        'colElementKey
        '
        Me.colElementKey.DataPropertyName = "EL_ID"
        Me.colElementKey.HeaderText = "Schlüssel"
        Me.colElementKey.Name = "colElementKey"
        '
        'colElementData
        '
        Me.colElementData.DataPropertyName = "EL_INFO"
        Me.colElementData.HeaderText = "Info"
        Me.colElementData.Name = "colElementData"
        Me.colElementData.Width = 370
        '
        'colFill
        '
        Me.colFill.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colFill.HeaderText = ""
        Me.colFill.Name = "colFill"
        Me.colFill.ReadOnly = True
        '
        'ucRGElements
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.SplitContainer1)
        Me.Name = "ucRGElements"
        Me.Size = New System.Drawing.Size(894, 496)
        CType(Me.dgElements, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents dgElements As TORTERIO.ADGV.AdvancedDataGridView
    Friend WithEvents ucElementFilter As Begehung.Core.ucRGElementsFilter
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents cmdApplyFilter As System.Windows.Forms.Button
    Friend WithEvents colElementArt As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colElementKey As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colElementData As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colFill As System.Windows.Forms.DataGridViewTextBoxColumn

End Class
