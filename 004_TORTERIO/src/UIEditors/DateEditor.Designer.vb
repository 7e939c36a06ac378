Namespace UIEditors
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DateEditor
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
        Me.moncal = New System.Windows.Forms.MonthCalendar()
        Me.chkDateEmpty = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'moncal
        '
        Me.moncal.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.moncal.Location = New System.Drawing.Point(0, 0)
        Me.moncal.MaxSelectionCount = 1
        Me.moncal.Name = "moncal"
        Me.moncal.TabIndex = 0
        '
        'chkDateEmpty
        '
        Me.chkDateEmpty.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.chkDateEmpty.AutoSize = True
        Me.chkDateEmpty.Location = New System.Drawing.Point(2, 156)
        Me.chkDateEmpty.Name = "chkDateEmpty"
        Me.chkDateEmpty.Size = New System.Drawing.Size(92, 17)
        Me.chkDateEmpty.TabIndex = 1
        Me.chkDateEmpty.Text = "Leeres Datum"
        Me.chkDateEmpty.UseVisualStyleBackColor = True
        '
        'DateEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.chkDateEmpty)
        Me.Controls.Add(Me.moncal)
        Me.Name = "DateEditor"
        Me.Size = New System.Drawing.Size(165, 176)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents moncal As System.Windows.Forms.MonthCalendar
    Friend WithEvents chkDateEmpty As System.Windows.Forms.CheckBox

End Class
End Namespace
