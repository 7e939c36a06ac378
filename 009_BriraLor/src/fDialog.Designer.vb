<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class fDialog
    Inherits System.Windows.Forms.Form

    Friend WithEvents cbWatchCommands As System.Windows.Forms.CheckBox
    Friend WithEvents lblIntervall As System.Windows.Forms.Label
    Friend WithEvents nudIntervall As System.Windows.Forms.NumericUpDown
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button

    Private Sub InitializeComponent()
        Me.cbWatchCommands = New System.Windows.Forms.CheckBox()
        Me.lblIntervall = New System.Windows.Forms.Label()
        Me.nudIntervall = New System.Windows.Forms.NumericUpDown()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        CType(Me.nudIntervall, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cbWatchCommands
        '
        Me.cbWatchCommands.AutoSize = True
        Me.cbWatchCommands.Location = New System.Drawing.Point(12, 12)
        Me.cbWatchCommands.Name = "cbWatchCommands"
        Me.cbWatchCommands.Text = "RKVView-Befehle überwachen"
        '
        'lblIntervall
        '
        Me.lblIntervall.AutoSize = True
        Me.lblIntervall.Location = New System.Drawing.Point(12, 44)
        Me.lblIntervall.Name = "lblIntervall"
        Me.lblIntervall.Text = "Intervall (Sekunden):"
        '
        'nudIntervall
        '
        Me.nudIntervall.Location = New System.Drawing.Point(150, 42)
        Me.nudIntervall.Minimum = New Decimal(1)
        Me.nudIntervall.Maximum = New Decimal(3600)
        Me.nudIntervall.Name = "nudIntervall"
        Me.nudIntervall.Size = New System.Drawing.Size(70, 20)
        Me.nudIntervall.Value = New Decimal(5)
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(64, 80)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(145, 80)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.Text = "Abbrechen"
        '
        'fDialog
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(234, 115)
        Me.Controls.Add(Me.cbWatchCommands)
        Me.Controls.Add(Me.lblIntervall)
        Me.Controls.Add(Me.nudIntervall)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "fDialog"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "RKVView-Befehle"
        CType(Me.nudIntervall, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

End Class
