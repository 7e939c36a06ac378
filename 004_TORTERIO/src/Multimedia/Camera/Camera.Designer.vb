Namespace Multimedia.Camera
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Camera
    Inherits System.Windows.Forms.UserControl

    'UserControl-Überschreibungen löschen ihre Komponentenliste.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Camera))
        Me.cmdFormats = New System.Windows.Forms.ComboBox()
        Me.cmdSources = New System.Windows.Forms.ComboBox()
        Me.cmdTakePhoto = New System.Windows.Forms.Button()
        Me.picCamera = New System.Windows.Forms.PictureBox()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        CType(Me.picCamera, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdFormats
        '
        Me.cmdFormats.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmdFormats.FormattingEnabled = True
        Me.cmdFormats.Location = New System.Drawing.Point(196, 3)
        Me.cmdFormats.Name = "cmdFormats"
        Me.cmdFormats.Size = New System.Drawing.Size(294, 21)
        Me.cmdFormats.TabIndex = 5
        '
        'cmdSources
        '
        Me.cmdSources.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmdSources.FormattingEnabled = True
        Me.cmdSources.Location = New System.Drawing.Point(3, 3)
        Me.cmdSources.Name = "cmdSources"
        Me.cmdSources.Size = New System.Drawing.Size(187, 21)
        Me.cmdSources.TabIndex = 6
        '
        'cmdTakePhoto
        '
        Me.cmdTakePhoto.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.cmdTakePhoto.Image = CType(resources.GetObject("cmdTakePhoto.Image"), System.Drawing.Image)
        Me.cmdTakePhoto.Location = New System.Drawing.Point(295, 454)
        Me.cmdTakePhoto.Name = "cmdTakePhoto"
        Me.cmdTakePhoto.Size = New System.Drawing.Size(50, 23)
        Me.cmdTakePhoto.TabIndex = 7
        Me.cmdTakePhoto.UseVisualStyleBackColor = True
        '
        'picCamera
        '
        Me.picCamera.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.picCamera.Location = New System.Drawing.Point(3, 30)
        Me.picCamera.Name = "picCamera"
        Me.picCamera.Size = New System.Drawing.Size(634, 418)
        Me.picCamera.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picCamera.TabIndex = 8
        Me.picCamera.TabStop = False
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.cmdOK.Image = CType(resources.GetObject("cmdOK.Image"), System.Drawing.Image)
        Me.cmdOK.Location = New System.Drawing.Point(267, 454)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(50, 23)
        Me.cmdOK.TabIndex = 7
        Me.cmdOK.UseVisualStyleBackColor = True
        Me.cmdOK.Visible = False
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.cmdCancel.Image = CType(resources.GetObject("cmdCancel.Image"), System.Drawing.Image)
        Me.cmdCancel.Location = New System.Drawing.Point(323, 454)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(50, 23)
        Me.cmdCancel.TabIndex = 7
        Me.cmdCancel.UseVisualStyleBackColor = True
        Me.cmdCancel.Visible = False
        '
        'Camera
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.cmdTakePhoto)
        Me.Controls.Add(Me.picCamera)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.cmdFormats)
        Me.Controls.Add(Me.cmdSources)
        Me.Name = "Camera"
        Me.Size = New System.Drawing.Size(640, 480)
        CType(Me.picCamera, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents cmdFormats As ComboBox
    Friend WithEvents cmdSources As ComboBox
    Friend WithEvents cmdTakePhoto As Button
    Friend WithEvents picCamera As PictureBox
    Friend WithEvents cmdOK As Button
    Friend WithEvents cmdCancel As Button
End Class
End Namespace
