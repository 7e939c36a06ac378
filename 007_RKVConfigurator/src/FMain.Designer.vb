<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FMain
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FMain))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.bBrowse = New System.Windows.Forms.Button()
        Me.cbDBs = New System.Windows.Forms.ComboBox()
        Me.tbRKVPath = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.bExplorer = New System.Windows.Forms.Button()
        Me.bReloadAll = New System.Windows.Forms.Button()
        Me.ttInfo = New System.Windows.Forms.ToolTip(Me.components)
        Me.UcConfigMain1 = New RKV.Config.ucConfigMain()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(13, 41)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(25, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "DB:"
        '
        'bBrowse
        '
        Me.bBrowse.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bBrowse.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.bBrowse.Image = CType(resources.GetObject("bBrowse.Image"), System.Drawing.Image)
        Me.bBrowse.Location = New System.Drawing.Point(718, 9)
        Me.bBrowse.Name = "bBrowse"
        Me.bBrowse.Size = New System.Drawing.Size(24, 24)
        Me.bBrowse.TabIndex = 3
        Me.bBrowse.UseVisualStyleBackColor = True
        '
        'cbDBs
        '
        Me.cbDBs.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbDBs.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbDBs.FormattingEnabled = True
        Me.cbDBs.Location = New System.Drawing.Point(51, 38)
        Me.cbDBs.Name = "cbDBs"
        Me.cbDBs.Size = New System.Drawing.Size(691, 21)
        Me.cbDBs.Sorted = True
        Me.cbDBs.TabIndex = 1
        '
        'tbRKVPath
        '
        Me.tbRKVPath.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbRKVPath.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.tbRKVPath.DataBindings.Add(New System.Windows.Forms.Binding("Text", My.MySettings.Default, "DBPath", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.tbRKVPath.Location = New System.Drawing.Point(51, 12)
        Me.tbRKVPath.Name = "tbRKVPath"
        Me.tbRKVPath.ReadOnly = True
        Me.tbRKVPath.Size = New System.Drawing.Size(661, 20)
        Me.tbRKVPath.TabIndex = 4
        Me.tbRKVPath.Text = My.MySettings.Default.DBPath
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(13, 15)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(32, 13)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "RKV:"
        '
        'bExplorer
        '
        Me.bExplorer.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bExplorer.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.bExplorer.Image = CType(resources.GetObject("bExplorer.Image"), System.Drawing.Image)
        Me.bExplorer.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.bExplorer.Location = New System.Drawing.Point(748, 9)
        Me.bExplorer.Name = "bExplorer"
        Me.bExplorer.Size = New System.Drawing.Size(24, 24)
        Me.bExplorer.TabIndex = 6
        Me.bExplorer.UseVisualStyleBackColor = True
        '
        'bReloadAll
        '
        Me.bReloadAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bReloadAll.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.bReloadAll.Image = CType(resources.GetObject("bReloadAll.Image"), System.Drawing.Image)
        Me.bReloadAll.Location = New System.Drawing.Point(748, 35)
        Me.bReloadAll.Name = "bReloadAll"
        Me.bReloadAll.Size = New System.Drawing.Size(24, 24)
        Me.bReloadAll.TabIndex = 7
        Me.bReloadAll.UseVisualStyleBackColor = True
        '
        'UcConfigMain1
        '
        Me.UcConfigMain1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.UcConfigMain1.Location = New System.Drawing.Point(12, 80)
        Me.UcConfigMain1.Name = "UcConfigMain1"
        Me.UcConfigMain1.Size = New System.Drawing.Size(760, 470)
        Me.UcConfigMain1.TabIndex = 0
        '
        'FMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(784, 562)
        Me.Controls.Add(Me.bReloadAll)
        Me.Controls.Add(Me.bExplorer)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.tbRKVPath)
        Me.Controls.Add(Me.bBrowse)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cbDBs)
        Me.Controls.Add(Me.UcConfigMain1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "RKV Konfigurator"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents UcConfigMain1 As RKV.Config.ucConfigMain
    Friend WithEvents cbDBs As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents bBrowse As System.Windows.Forms.Button
    Friend WithEvents tbRKVPath As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents bExplorer As System.Windows.Forms.Button
    Friend WithEvents bReloadAll As System.Windows.Forms.Button
    Friend WithEvents ttInfo As System.Windows.Forms.ToolTip

End Class
