<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TORTERIOPropertyGrid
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
        Me.elhPropGrid = New System.Windows.Forms.Integration.ElementHost()
        Me.SuspendLayout()
        '
        'elhPropGrid
        '
        Me.elhPropGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.elhPropGrid.Location = New System.Drawing.Point(0, 0)
        Me.elhPropGrid.Name = "elhPropGrid"
        Me.elhPropGrid.Size = New System.Drawing.Size(150, 150)
        Me.elhPropGrid.TabIndex = 0
        Me.elhPropGrid.Text = "ElementHost1"
        Me.elhPropGrid.Child = Nothing
        '
        'TORTERIOPropertyGrid
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.elhPropGrid)
        Me.Name = "TORTERIOPropertyGrid"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents elhPropGrid As System.Windows.Forms.Integration.ElementHost

End Class
