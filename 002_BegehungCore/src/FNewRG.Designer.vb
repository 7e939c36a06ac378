<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FNewRG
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtBeschreibung = New System.Windows.Forms.TextBox()
        Me.cmbTyp = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.errPro = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.Label3 = New System.Windows.Forms.Label()
        Me.dpBeginn = New System.Windows.Forms.DateTimePicker()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.numDauerStunden = New System.Windows.Forms.NumericUpDown()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.numDauerMinuten = New System.Windows.Forms.NumericUpDown()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.dpEnde = New System.Windows.Forms.DateTimePicker()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtBeschrLang = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.dpBeaufAm = New System.Windows.Forms.DateTimePicker()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.pBeschreibung = New System.Windows.Forms.Panel()
        Me.pBemerkung = New System.Windows.Forms.Panel()
        Me.pElementTyp = New System.Windows.Forms.Panel()
        Me.pWann = New System.Windows.Forms.Panel()
        Me.pElementArt = New System.Windows.Forms.Panel()
        Me.ElementHost2 = New System.Windows.Forms.Integration.ElementHost()
        Me.lcbArt = New LookupComboBox()
        Me.flpControls = New System.Windows.Forms.FlowLayoutPanel()
        Me.pDauer = New System.Windows.Forms.Panel()
        Me.pErstbegehung = New System.Windows.Forms.Panel()
        Me.lErstbegehung = New System.Windows.Forms.Label()
        Me.cbErstbegehung = New System.Windows.Forms.CheckBox()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.errPro, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numDauerStunden, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numDauerMinuten, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pBeschreibung.SuspendLayout()
        Me.pBemerkung.SuspendLayout()
        Me.pElementTyp.SuspendLayout()
        Me.pWann.SuspendLayout()
        Me.pElementArt.SuspendLayout()
        Me.flpControls.SuspendLayout()
        Me.pDauer.SuspendLayout()
        Me.pErstbegehung.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(240, 372)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 29.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Location = New System.Drawing.Point(3, 3)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(67, 23)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = "OK"
        Me.OK_Button.UseVisualStyleBackColor = True
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(76, 3)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(67, 23)
        Me.Cancel_Button.TabIndex = 1
        Me.Cancel_Button.Text = "Abbrechen"
        Me.Cancel_Button.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(1, 6)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(72, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Beschreibung"
        '
        'txtBeschreibung
        '
        Me.txtBeschreibung.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBeschreibung.Location = New System.Drawing.Point(97, 3)
        Me.txtBeschreibung.Multiline = True
        Me.txtBeschreibung.Name = "txtBeschreibung"
        Me.txtBeschreibung.Size = New System.Drawing.Size(271, 60)
        Me.txtBeschreibung.TabIndex = 2
        '
        'cmbTyp
        '
        Me.cmbTyp.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbTyp.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTyp.FormattingEnabled = True
        Me.cmbTyp.Location = New System.Drawing.Point(97, 3)
        Me.cmbTyp.Name = "cmbTyp"
        Me.cmbTyp.Size = New System.Drawing.Size(271, 21)
        Me.cmbTyp.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(1, 6)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(39, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Label2"
        '
        'errPro
        '
        Me.errPro.ContainerControl = Me
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(1, 6)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(36, 13)
        Me.Label3.TabIndex = 35
        Me.Label3.Text = "Wann"
        '
        'dpBeginn
        '
        Me.dpBeginn.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dpBeginn.Location = New System.Drawing.Point(177, 9)
        Me.dpBeginn.Name = "dpBeginn"
        Me.dpBeginn.Size = New System.Drawing.Size(118, 20)
        Me.dpBeginn.TabIndex = 2
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(1, 6)
        Me.Label6.Margin = New System.Windows.Forms.Padding(3, 6, 3, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(36, 13)
        Me.Label6.TabIndex = 43
        Me.Label6.Text = "Dauer"
        '
        'numDauerStunden
        '
        Me.numDauerStunden.Location = New System.Drawing.Point(97, 3)
        Me.numDauerStunden.Maximum = New Decimal(New Integer() {48, 0, 0, 0})
        Me.numDauerStunden.Name = "numDauerStunden"
        Me.numDauerStunden.Size = New System.Drawing.Size(42, 20)
        Me.numDauerStunden.TabIndex = 2
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(142, 7)
        Me.Label11.Margin = New System.Windows.Forms.Padding(0, 6, 3, 0)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(13, 13)
        Me.Label11.TabIndex = 1
        Me.Label11.Text = "h"
        '
        'numDauerMinuten
        '
        Me.numDauerMinuten.Location = New System.Drawing.Point(161, 3)
        Me.numDauerMinuten.Maximum = New Decimal(New Integer() {59, 0, 0, 0})
        Me.numDauerMinuten.Name = "numDauerMinuten"
        Me.numDauerMinuten.Size = New System.Drawing.Size(38, 20)
        Me.numDauerMinuten.TabIndex = 49
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(202, 7)
        Me.Label12.Margin = New System.Windows.Forms.Padding(0, 6, 3, 0)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(23, 13)
        Me.Label12.TabIndex = 4
        Me.Label12.Text = "min"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(1, 6)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(39, 13)
        Me.Label4.TabIndex = 1
        Me.Label4.Text = "Label4"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(97, 13)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(40, 13)
        Me.Label5.TabIndex = 35
        Me.Label5.Text = "Beginn"
        '
        'dpEnde
        '
        Me.dpEnde.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dpEnde.Location = New System.Drawing.Point(177, 35)
        Me.dpEnde.Name = "dpEnde"
        Me.dpEnde.Size = New System.Drawing.Size(118, 20)
        Me.dpEnde.TabIndex = 2
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(97, 39)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(32, 13)
        Me.Label7.TabIndex = 35
        Me.Label7.Text = "Ende"
        '
        'txtBeschrLang
        '
        Me.txtBeschrLang.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBeschrLang.Location = New System.Drawing.Point(97, 3)
        Me.txtBeschrLang.Multiline = True
        Me.txtBeschrLang.Name = "txtBeschrLang"
        Me.txtBeschrLang.Size = New System.Drawing.Size(271, 60)
        Me.txtBeschrLang.TabIndex = 51
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(1, 6)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(61, 13)
        Me.Label8.TabIndex = 50
        Me.Label8.Text = "Bemerkung"
        '
        'dpBeaufAm
        '
        Me.dpBeaufAm.Checked = False
        Me.dpBeaufAm.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dpBeaufAm.Location = New System.Drawing.Point(177, 61)
        Me.dpBeaufAm.Name = "dpBeaufAm"
        Me.dpBeaufAm.ShowCheckBox = True
        Me.dpBeaufAm.Size = New System.Drawing.Size(118, 20)
        Me.dpBeaufAm.TabIndex = 2
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(97, 65)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(73, 13)
        Me.Label9.TabIndex = 35
        Me.Label9.Text = "Beauftragt am"
        '
        'pBeschreibung
        '
        Me.pBeschreibung.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pBeschreibung.Controls.Add(Me.txtBeschreibung)
        Me.pBeschreibung.Controls.Add(Me.Label1)
        Me.pBeschreibung.Location = New System.Drawing.Point(0, 0)
        Me.pBeschreibung.Margin = New System.Windows.Forms.Padding(0)
        Me.pBeschreibung.Name = "pBeschreibung"
        Me.pBeschreibung.Size = New System.Drawing.Size(371, 73)
        Me.pBeschreibung.TabIndex = 54
        '
        'pBemerkung
        '
        Me.pBemerkung.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pBemerkung.Controls.Add(Me.txtBeschrLang)
        Me.pBemerkung.Controls.Add(Me.Label8)
        Me.pBemerkung.Location = New System.Drawing.Point(0, 73)
        Me.pBemerkung.Margin = New System.Windows.Forms.Padding(0)
        Me.pBemerkung.Name = "pBemerkung"
        Me.pBemerkung.Size = New System.Drawing.Size(371, 73)
        Me.pBemerkung.TabIndex = 55
        '
        'pElementTyp
        '
        Me.pElementTyp.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pElementTyp.Controls.Add(Me.cmbTyp)
        Me.pElementTyp.Controls.Add(Me.Label2)
        Me.pElementTyp.Location = New System.Drawing.Point(0, 146)
        Me.pElementTyp.Margin = New System.Windows.Forms.Padding(0)
        Me.pElementTyp.Name = "pElementTyp"
        Me.pElementTyp.Size = New System.Drawing.Size(371, 30)
        Me.pElementTyp.TabIndex = 56
        '
        'pWann
        '
        Me.pWann.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pWann.Controls.Add(Me.Label3)
        Me.pWann.Controls.Add(Me.dpBeginn)
        Me.pWann.Controls.Add(Me.dpEnde)
        Me.pWann.Controls.Add(Me.dpBeaufAm)
        Me.pWann.Controls.Add(Me.Label5)
        Me.pWann.Controls.Add(Me.Label7)
        Me.pWann.Controls.Add(Me.Label9)
        Me.pWann.Location = New System.Drawing.Point(0, 176)
        Me.pWann.Margin = New System.Windows.Forms.Padding(0)
        Me.pWann.Name = "pWann"
        Me.pWann.Size = New System.Drawing.Size(371, 89)
        Me.pWann.TabIndex = 57
        '
        'pElementArt
        '
        Me.pElementArt.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pElementArt.Controls.Add(Me.Label4)
        Me.pElementArt.Controls.Add(Me.ElementHost2)
        Me.pElementArt.Location = New System.Drawing.Point(0, 290)
        Me.pElementArt.Margin = New System.Windows.Forms.Padding(0)
        Me.pElementArt.Name = "pElementArt"
        Me.pElementArt.Size = New System.Drawing.Size(371, 26)
        Me.pElementArt.TabIndex = 58
        '
        'ElementHost2
        '
        Me.ElementHost2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ElementHost2.Location = New System.Drawing.Point(97, 2)
        Me.ElementHost2.Name = "ElementHost2"
        Me.ElementHost2.Size = New System.Drawing.Size(271, 21)
        Me.ElementHost2.TabIndex = 53
        Me.ElementHost2.Text = "ElementHost2"
        Me.ElementHost2.Child = Me.lcbArt
        '
        'flpControls
        '
        Me.flpControls.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.flpControls.Controls.Add(Me.pBeschreibung)
        Me.flpControls.Controls.Add(Me.pBemerkung)
        Me.flpControls.Controls.Add(Me.pElementTyp)
        Me.flpControls.Controls.Add(Me.pWann)
        Me.flpControls.Controls.Add(Me.pDauer)
        Me.flpControls.Controls.Add(Me.pElementArt)
        Me.flpControls.Controls.Add(Me.pErstbegehung)
        Me.flpControls.Location = New System.Drawing.Point(12, 12)
        Me.flpControls.Name = "flpControls"
        Me.flpControls.Size = New System.Drawing.Size(374, 354)
        Me.flpControls.TabIndex = 59
        '
        'pDauer
        '
        Me.pDauer.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pDauer.Controls.Add(Me.Label6)
        Me.pDauer.Controls.Add(Me.numDauerMinuten)
        Me.pDauer.Controls.Add(Me.Label12)
        Me.pDauer.Controls.Add(Me.Label11)
        Me.pDauer.Controls.Add(Me.numDauerStunden)
        Me.pDauer.Location = New System.Drawing.Point(0, 265)
        Me.pDauer.Margin = New System.Windows.Forms.Padding(0)
        Me.pDauer.Name = "pDauer"
        Me.pDauer.Size = New System.Drawing.Size(371, 25)
        Me.pDauer.TabIndex = 59
        '
        'pErstbegehung
        '
        Me.pErstbegehung.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pErstbegehung.Controls.Add(Me.cbErstbegehung)
        Me.pErstbegehung.Controls.Add(Me.lErstbegehung)
        Me.pErstbegehung.Location = New System.Drawing.Point(0, 316)
        Me.pErstbegehung.Margin = New System.Windows.Forms.Padding(0)
        Me.pErstbegehung.Name = "pErstbegehung"
        Me.pErstbegehung.Size = New System.Drawing.Size(371, 26)
        Me.pErstbegehung.TabIndex = 59
        '
        'lErstbegehung
        '
        Me.lErstbegehung.AutoSize = True
        Me.lErstbegehung.Location = New System.Drawing.Point(1, 6)
        Me.lErstbegehung.Name = "lErstbegehung"
        Me.lErstbegehung.Size = New System.Drawing.Size(73, 13)
        Me.lErstbegehung.TabIndex = 1
        Me.lErstbegehung.Text = "Jährliche Begehung"
        '
        'cbErstbegehung
        '
        Me.cbErstbegehung.AutoSize = True
        Me.cbErstbegehung.Location = New System.Drawing.Point(105, 6)
        Me.cbErstbegehung.Name = "cbErstbegehung"
        Me.cbErstbegehung.Size = New System.Drawing.Size(15, 14)
        Me.cbErstbegehung.TabIndex = 2
        Me.cbErstbegehung.UseVisualStyleBackColor = True
        '
        'FNewRG
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoValidate = System.Windows.Forms.AutoValidate.EnableAllowFocusChange
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(398, 413)
        Me.Controls.Add(Me.flpControls)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FNewRG"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.TableLayoutPanel1.ResumeLayout(False)
        CType(Me.errPro, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numDauerStunden, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numDauerMinuten, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pBeschreibung.ResumeLayout(False)
        Me.pBeschreibung.PerformLayout()
        Me.pBemerkung.ResumeLayout(False)
        Me.pBemerkung.PerformLayout()
        Me.pElementTyp.ResumeLayout(False)
        Me.pElementTyp.PerformLayout()
        Me.pWann.ResumeLayout(False)
        Me.pWann.PerformLayout()
        Me.pElementArt.ResumeLayout(False)
        Me.pElementArt.PerformLayout()
        Me.flpControls.ResumeLayout(False)
        Me.pDauer.ResumeLayout(False)
        Me.pDauer.PerformLayout()
        Me.pErstbegehung.ResumeLayout(False)
        Me.pErstbegehung.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtBeschreibung As System.Windows.Forms.TextBox
    Friend WithEvents cmbTyp As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents errPro As System.Windows.Forms.ErrorProvider
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents numDauerStunden As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents numDauerMinuten As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents dpBeginn As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents dpEnde As System.Windows.Forms.DateTimePicker
    Friend WithEvents txtBeschrLang As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents dpBeaufAm As System.Windows.Forms.DateTimePicker
    Friend WithEvents ElementHost2 As System.Windows.Forms.Integration.ElementHost
    Friend lcbArt As LookupComboBox
    Friend WithEvents pElementArt As System.Windows.Forms.Panel
    Friend WithEvents pWann As System.Windows.Forms.Panel
    Friend WithEvents pElementTyp As System.Windows.Forms.Panel
    Friend WithEvents pBemerkung As System.Windows.Forms.Panel
    Friend WithEvents pBeschreibung As System.Windows.Forms.Panel
    Friend WithEvents flpControls As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents pDauer As System.Windows.Forms.Panel
    Friend WithEvents pErstbegehung As System.Windows.Forms.Panel
    Friend WithEvents cbErstbegehung As System.Windows.Forms.CheckBox
    Friend WithEvents lErstbegehung As System.Windows.Forms.Label
End Class
