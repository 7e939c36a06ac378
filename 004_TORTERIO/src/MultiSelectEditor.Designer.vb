<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MultiSelectEditor
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.splMain = New System.Windows.Forms.SplitContainer()
        Me.trvValues = New TORTERIO_TreeView()
        Me.panResize = New System.Windows.Forms.Panel()
        Me.splMain.Panel1.SuspendLayout()
        Me.splMain.Panel2.SuspendLayout()
        Me.splMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'splMain
        '
        Me.splMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splMain.IsSplitterFixed = True
        Me.splMain.Location = New System.Drawing.Point(0, 0)
        Me.splMain.Name = "splMain"
        Me.splMain.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'splMain.Panel1
        '
        Me.splMain.Panel1.Controls.Add(Me.trvValues)
        Me.splMain.Panel1MinSize = 20
        '
        'splMain.Panel2
        '
        Me.splMain.Panel2.Controls.Add(Me.panResize)
        Me.splMain.Panel2MinSize = 20
        Me.splMain.Size = New System.Drawing.Size(196, 246)
        Me.splMain.SplitterDistance = 221
        Me.splMain.TabIndex = 0
        Me.splMain.Text = "SplitContainer1"
        '
        'trvValues
        '
        Me.trvValues.CheckBoxes = True
        Me.trvValues.Dock = System.Windows.Forms.DockStyle.Fill
        Me.trvValues.FullRowSelect = True
        Me.trvValues.HideSelection = False
        Me.trvValues.Location = New System.Drawing.Point(0, 0)
        Me.trvValues.Name = "trvValues"
        Me.trvValues.ShowLines = False
        Me.trvValues.ShowNodeToolTips = True
        Me.trvValues.ShowPlusMinus = False
        Me.trvValues.ShowRootLines = False
        Me.trvValues.Size = New System.Drawing.Size(196, 221)
        Me.trvValues.TabIndex = 0
        '
        'panResize
        '
        Me.panResize.BackgroundImage = Global.TORTERIO.My.Resources.Resources.resize
        Me.panResize.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.panResize.Dock = System.Windows.Forms.DockStyle.Left
        Me.panResize.Location = New System.Drawing.Point(0, 0)
        Me.panResize.Name = "panResize"
        Me.panResize.Size = New System.Drawing.Size(22, 21)
        Me.panResize.TabIndex = 0
        '
        'MultiSelectEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.splMain)
        Me.Name = "MultiSelectEditor"
        Me.Size = New System.Drawing.Size(196, 246)
        Me.splMain.Panel1.ResumeLayout(False)
        Me.splMain.Panel2.ResumeLayout(False)
        Me.splMain.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents splMain As System.Windows.Forms.SplitContainer
    Friend WithEvents trvValues As System.Windows.Forms.TreeView
    Friend WithEvents panResize As System.Windows.Forms.Panel

End Class
