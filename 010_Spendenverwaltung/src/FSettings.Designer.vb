<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FSettings
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.tlpSettings = New System.Windows.Forms.TableLayoutPanel()
        Me.tbFastnrFonTn = New System.Windows.Forms.TextBox()
        Me.tbFastnrOrg = New System.Windows.Forms.TextBox()
        Me.tbBereich = New System.Windows.Forms.TextBox()
        Me.tbBereichsNummer = New System.Windows.Forms.TextBox()
        Me.tbTid = New System.Windows.Forms.TextBox()
        Me.tbBenid = New System.Windows.Forms.TextBox()
        Me.tbPin = New System.Windows.Forms.TextBox()
        Me.tbUserId = New System.Windows.Forms.TextBox()
        Me.tbGvOuId = New System.Windows.Forms.TextBox()
        Me.tbCn = New System.Windows.Forms.TextBox()
        Me.tbGvSecClass = New System.Windows.Forms.TextBox()
        Me.tbOu = New System.Windows.Forms.TextBox()
        Me.cbIsTestvbBK = New System.Windows.Forms.CheckBox()
        Me.cbIsTestFreigabe = New System.Windows.Forms.CheckBox()
        Me.tbvbPkWebLink = New System.Windows.Forms.TextBox()
        Me.tbvbPkWebLinkTest = New System.Windows.Forms.TextBox()
        Me.tbSpendenLoginWebLink = New System.Windows.Forms.TextBox()
        Me.tbSpendenWebLink = New System.Windows.Forms.TextBox()
        Me.tbDataBoxWebLink = New System.Windows.Forms.TextBox()
        Me.bOK = New System.Windows.Forms.Button()
        Me.bCancel = New System.Windows.Forms.Button()
        Me.tlpSettings.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlpSettings
        '
        Me.tlpSettings.ColumnCount = 2
        Me.tlpSettings.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 200.0!))
        Me.tlpSettings.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpSettings.Controls.Add(New System.Windows.Forms.Label() With {.Text = "Fastnr/FON-TN", .AutoSize = True, .Anchor = System.Windows.Forms.AnchorStyles.Left}, 0, 0)
        Me.tlpSettings.Controls.Add(Me.tbFastnrFonTn, 1, 0)
        Me.tlpSettings.Controls.Add(New System.Windows.Forms.Label() With {.Text = "Fastnr Organisation", .AutoSize = True, .Anchor = System.Windows.Forms.AnchorStyles.Left}, 0, 1)
        Me.tlpSettings.Controls.Add(Me.tbFastnrOrg, 1, 1)
        Me.tlpSettings.Controls.Add(New System.Windows.Forms.Label() With {.Text = "Bereich", .AutoSize = True, .Anchor = System.Windows.Forms.AnchorStyles.Left}, 0, 2)
        Me.tlpSettings.Controls.Add(Me.tbBereich, 1, 2)
        Me.tlpSettings.Controls.Add(New System.Windows.Forms.Label() With {.Text = "Bereichsnummer", .AutoSize = True, .Anchor = System.Windows.Forms.AnchorStyles.Left}, 0, 3)
        Me.tlpSettings.Controls.Add(Me.tbBereichsNummer, 1, 3)
        Me.tlpSettings.Controls.Add(New System.Windows.Forms.Label() With {.Text = "Teilnehmer-ID (tid)", .AutoSize = True, .Anchor = System.Windows.Forms.AnchorStyles.Left}, 0, 4)
        Me.tlpSettings.Controls.Add(Me.tbTid, 1, 4)
        Me.tlpSettings.Controls.Add(New System.Windows.Forms.Label() With {.Text = "Benutzer-ID (leer = unverändert)", .AutoSize = True, .Anchor = System.Windows.Forms.AnchorStyles.Left}, 0, 5)
        Me.tlpSettings.Controls.Add(Me.tbBenid, 1, 5)
        Me.tlpSettings.Controls.Add(New System.Windows.Forms.Label() With {.Text = "PIN (leer = unverändert)", .AutoSize = True, .Anchor = System.Windows.Forms.AnchorStyles.Left}, 0, 6)
        Me.tlpSettings.Controls.Add(Me.tbPin, 1, 6)
        Me.tlpSettings.Controls.Add(New System.Windows.Forms.Label() With {.Text = "userId", .AutoSize = True, .Anchor = System.Windows.Forms.AnchorStyles.Left}, 0, 7)
        Me.tlpSettings.Controls.Add(Me.tbUserId, 1, 7)
        Me.tlpSettings.Controls.Add(New System.Windows.Forms.Label() With {.Text = "gvOuId", .AutoSize = True, .Anchor = System.Windows.Forms.AnchorStyles.Left}, 0, 8)
        Me.tlpSettings.Controls.Add(Me.tbGvOuId, 1, 8)
        Me.tlpSettings.Controls.Add(New System.Windows.Forms.Label() With {.Text = "cn", .AutoSize = True, .Anchor = System.Windows.Forms.AnchorStyles.Left}, 0, 9)
        Me.tlpSettings.Controls.Add(Me.tbCn, 1, 9)
        Me.tlpSettings.Controls.Add(New System.Windows.Forms.Label() With {.Text = "gvSecClass", .AutoSize = True, .Anchor = System.Windows.Forms.AnchorStyles.Left}, 0, 10)
        Me.tlpSettings.Controls.Add(Me.tbGvSecClass, 1, 10)
        Me.tlpSettings.Controls.Add(New System.Windows.Forms.Label() With {.Text = "ou", .AutoSize = True, .Anchor = System.Windows.Forms.AnchorStyles.Left}, 0, 11)
        Me.tlpSettings.Controls.Add(Me.tbOu, 1, 11)
        Me.tlpSettings.Controls.Add(New System.Windows.Forms.Label() With {.Text = "vbPK Testsystem", .AutoSize = True, .Anchor = System.Windows.Forms.AnchorStyles.Left}, 0, 12)
        Me.tlpSettings.Controls.Add(Me.cbIsTestvbBK, 1, 12)
        Me.tlpSettings.Controls.Add(New System.Windows.Forms.Label() With {.Text = "Freigabe Testsystem", .AutoSize = True, .Anchor = System.Windows.Forms.AnchorStyles.Left}, 0, 13)
        Me.tlpSettings.Controls.Add(Me.cbIsTestFreigabe, 1, 13)
        Me.tlpSettings.Controls.Add(New System.Windows.Forms.Label() With {.Text = "vbPK Webservice", .AutoSize = True, .Anchor = System.Windows.Forms.AnchorStyles.Left}, 0, 14)
        Me.tlpSettings.Controls.Add(Me.tbvbPkWebLink, 1, 14)
        Me.tlpSettings.Controls.Add(New System.Windows.Forms.Label() With {.Text = "vbPK Webservice Test", .AutoSize = True, .Anchor = System.Windows.Forms.AnchorStyles.Left}, 0, 15)
        Me.tlpSettings.Controls.Add(Me.tbvbPkWebLinkTest, 1, 15)
        Me.tlpSettings.Controls.Add(New System.Windows.Forms.Label() With {.Text = "FinanzOnline Login", .AutoSize = True, .Anchor = System.Windows.Forms.AnchorStyles.Left}, 0, 16)
        Me.tlpSettings.Controls.Add(Me.tbSpendenLoginWebLink, 1, 16)
        Me.tlpSettings.Controls.Add(New System.Windows.Forms.Label() With {.Text = "FinanzOnline Upload", .AutoSize = True, .Anchor = System.Windows.Forms.AnchorStyles.Left}, 0, 17)
        Me.tlpSettings.Controls.Add(Me.tbSpendenWebLink, 1, 17)
        Me.tlpSettings.Controls.Add(New System.Windows.Forms.Label() With {.Text = "FinanzOnline DataBox", .AutoSize = True, .Anchor = System.Windows.Forms.AnchorStyles.Left}, 0, 18)
        Me.tlpSettings.Controls.Add(Me.tbDataBoxWebLink, 1, 18)
        Me.tlpSettings.Controls.Add(Me.bOK, 0, 19)
        Me.tlpSettings.Controls.Add(Me.bCancel, 1, 19)
        Me.tlpSettings.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlpSettings.Name = "tlpSettings"
        Me.tlpSettings.RowCount = 20
        Me.tlpSettings.TabIndex = 0
        '
        'tbFastnrFonTn
        '
        Me.tbFastnrFonTn.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tbFastnrFonTn.Name = "tbFastnrFonTn"
        '
        'tbFastnrOrg
        '
        Me.tbFastnrOrg.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tbFastnrOrg.Name = "tbFastnrOrg"
        '
        'tbBereich
        '
        Me.tbBereich.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tbBereich.Name = "tbBereich"
        '
        'tbBereichsNummer
        '
        Me.tbBereichsNummer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tbBereichsNummer.Name = "tbBereichsNummer"
        '
        'tbTid
        '
        Me.tbTid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tbTid.Name = "tbTid"
        '
        'tbBenid
        '
        Me.tbBenid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tbBenid.Name = "tbBenid"
        '
        'tbPin
        '
        Me.tbPin.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tbPin.UseSystemPasswordChar = True
        Me.tbPin.Name = "tbPin"
        '
        'tbUserId
        '
        Me.tbUserId.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tbUserId.Name = "tbUserId"
        '
        'tbGvOuId
        '
        Me.tbGvOuId.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tbGvOuId.Name = "tbGvOuId"
        '
        'tbCn
        '
        Me.tbCn.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tbCn.Name = "tbCn"
        '
        'tbGvSecClass
        '
        Me.tbGvSecClass.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tbGvSecClass.Name = "tbGvSecClass"
        '
        'tbOu
        '
        Me.tbOu.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tbOu.Name = "tbOu"
        '
        'cbIsTestvbBK
        '
        Me.cbIsTestvbBK.AutoSize = True
        Me.cbIsTestvbBK.Name = "cbIsTestvbBK"
        '
        'cbIsTestFreigabe
        '
        Me.cbIsTestFreigabe.AutoSize = True
        Me.cbIsTestFreigabe.Name = "cbIsTestFreigabe"
        '
        'tbvbPkWebLink
        '
        Me.tbvbPkWebLink.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tbvbPkWebLink.Name = "tbvbPkWebLink"
        '
        'tbvbPkWebLinkTest
        '
        Me.tbvbPkWebLinkTest.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tbvbPkWebLinkTest.Name = "tbvbPkWebLinkTest"
        '
        'tbSpendenLoginWebLink
        '
        Me.tbSpendenLoginWebLink.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tbSpendenLoginWebLink.Name = "tbSpendenLoginWebLink"
        '
        'tbSpendenWebLink
        '
        Me.tbSpendenWebLink.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tbSpendenWebLink.Name = "tbSpendenWebLink"
        '
        'tbDataBoxWebLink
        '
        Me.tbDataBoxWebLink.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tbDataBoxWebLink.Name = "tbDataBoxWebLink"
        '
        'bOK
        '
        Me.bOK.Name = "bOK"
        Me.bOK.Text = "Speichern"
        Me.bOK.UseVisualStyleBackColor = True
        '
        'bCancel
        '
        Me.bCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.bCancel.Name = "bCancel"
        Me.bCancel.Text = "Abbrechen"
        Me.bCancel.UseVisualStyleBackColor = True
        '
        'FSettings
        '
        Me.AcceptButton = Me.bOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.bCancel
        Me.ClientSize = New System.Drawing.Size(620, 560)
        Me.Controls.Add(Me.tlpSettings)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FSettings"
        Me.ShowInTaskbar = False
        Me.Text = "Einstellungen"
        Me.tlpSettings.ResumeLayout(False)
        Me.tlpSettings.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents tlpSettings As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents tbFastnrFonTn As System.Windows.Forms.TextBox
    Friend WithEvents tbFastnrOrg As System.Windows.Forms.TextBox
    Friend WithEvents tbBereich As System.Windows.Forms.TextBox
    Friend WithEvents tbBereichsNummer As System.Windows.Forms.TextBox
    Friend WithEvents tbTid As System.Windows.Forms.TextBox
    Friend WithEvents tbBenid As System.Windows.Forms.TextBox
    Friend WithEvents tbPin As System.Windows.Forms.TextBox
    Friend WithEvents tbUserId As System.Windows.Forms.TextBox
    Friend WithEvents tbGvOuId As System.Windows.Forms.TextBox
    Friend WithEvents tbCn As System.Windows.Forms.TextBox
    Friend WithEvents tbGvSecClass As System.Windows.Forms.TextBox
    Friend WithEvents tbOu As System.Windows.Forms.TextBox
    Friend WithEvents cbIsTestvbBK As System.Windows.Forms.CheckBox
    Friend WithEvents cbIsTestFreigabe As System.Windows.Forms.CheckBox
    Friend WithEvents tbvbPkWebLink As System.Windows.Forms.TextBox
    Friend WithEvents tbvbPkWebLinkTest As System.Windows.Forms.TextBox
    Friend WithEvents tbSpendenLoginWebLink As System.Windows.Forms.TextBox
    Friend WithEvents tbSpendenWebLink As System.Windows.Forms.TextBox
    Friend WithEvents tbDataBoxWebLink As System.Windows.Forms.TextBox
    Friend WithEvents bOK As System.Windows.Forms.Button
    Friend WithEvents bCancel As System.Windows.Forms.Button
End Class
