''' <summary>
''' Dialog content for ExtendedFileCopy: source and target folder, check of the structure (path
''' length conflicts listed), copy with progress, cancel. StukturCopyFinished reports the end.
''' </summary>
Public Class ucExtendedFileCopy
    Inherits UserControl

    Public Event StukturCopyFinished(canceld As Boolean)

    Private WithEvents m_Copy As New ExtendedFileCopy()
    Private m_Copying As Boolean
    Private txtQuelle As New TextBox With {.Name = "txtQuelle", .Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top}
    Private txtZiel As New TextBox With {.Name = "txtZiel", .Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top}
    Private WithEvents cmdQuelle As New Button With {.Name = "cmdQuelle", .Text = "...", .Anchor = AnchorStyles.Right Or AnchorStyles.Top}
    Private WithEvents cmdZiel As New Button With {.Name = "cmdZiel", .Text = "...", .Anchor = AnchorStyles.Right Or AnchorStyles.Top}
    Private dgConflicts As New DataGridView With {.Name = "dgConflicts", .ReadOnly = True, .AllowUserToAddRows = False,
        .Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top Or AnchorStyles.Bottom}
    Private lblInfo As New Label With {.Name = "lblInfo", .AutoSize = True, .Anchor = AnchorStyles.Left Or AnchorStyles.Bottom}
    Private pbCopy As New ProgressBar With {.Name = "pbCopy", .Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom}
    Private WithEvents cmdCheck As New Button With {.Name = "cmdCheck", .Text = "Prüfen", .Anchor = AnchorStyles.Right Or AnchorStyles.Bottom}
    Private WithEvents cmdCopy As New Button With {.Name = "cmdCopy", .Text = "Kopieren", .Enabled = False, .Anchor = AnchorStyles.Right Or AnchorStyles.Bottom}
    Private WithEvents cmdCancel As New Button With {.Name = "cmdCancel", .Text = "Abbrechen", .Anchor = AnchorStyles.Right Or AnchorStyles.Bottom}

    Public Sub New()
        Size = New Size(400, 300)
        Dim lblQuelle As New Label With {.Text = "Quellordner:", .Location = New Point(6, 9), .AutoSize = True}
        Dim lblZiel As New Label With {.Text = "Zielordner:", .Location = New Point(6, 36), .AutoSize = True}
        txtQuelle.SetBounds(80, 6, Width - 120, 20)
        txtZiel.SetBounds(80, 33, Width - 120, 20)
        cmdQuelle.SetBounds(Width - 34, 5, 28, 22)
        cmdZiel.SetBounds(Width - 34, 32, 28, 22)
        dgConflicts.SetBounds(6, 60, Width - 12, Height - 130)
        pbCopy.SetBounds(6, Height - 64, Width - 12, 16)
        lblInfo.Location = New Point(6, Height - 40)
        cmdCheck.SetBounds(Width - 246, Height - 30, 75, 24)
        cmdCopy.SetBounds(Width - 165, Height - 30, 75, 24)
        cmdCancel.SetBounds(Width - 84, Height - 30, 78, 24)
        Controls.AddRange(New Control() {lblQuelle, lblZiel, txtQuelle, txtZiel, cmdQuelle, cmdZiel, dgConflicts, pbCopy, lblInfo, cmdCheck, cmdCopy, cmdCancel})
    End Sub

    Public Property QuellOrdner As String
        Get
            Return txtQuelle.Text
        End Get
        Set(value As String)
            txtQuelle.Text = value
        End Set
    End Property

    Public Property ZielOrdner As String
        Get
            Return txtZiel.Text
        End Get
        Set(value As String)
            txtZiel.Text = value
        End Set
    End Property

    Private Sub cmdQuelle_Click(sender As Object, e As EventArgs) Handles cmdQuelle.Click
        QuellOrdner = BrowseFolder(QuellOrdner)
    End Sub

    Private Sub cmdZiel_Click(sender As Object, e As EventArgs) Handles cmdZiel.Click
        ZielOrdner = BrowseFolder(ZielOrdner)
    End Sub

    Private Function BrowseFolder(current As String) As String
        Using dlg As New FolderBrowserDialog With {.SelectedPath = current}
            If dlg.ShowDialog(Me) = DialogResult.OK Then Return dlg.SelectedPath
        End Using
        Return current
    End Function

    ''' <summary>
    ''' Scans the source; copying is allowed only when no target path is too long.
    ''' </summary>
    Private Sub cmdCheck_Click(sender As Object, e As EventArgs) Handles cmdCheck.Click
        Dim ok As Boolean = m_Copy.CheckFolderStructure(QuellOrdner, ZielOrdner)
        dgConflicts.DataSource = m_Copy.ConflictedElements
        If dgConflicts.Columns.Contains("strukturElement") Then dgConflicts.Columns("strukturElement").Visible = False
        lblInfo.Text = String.Format("{0} Elemente, {1:0.00} MB, {2} Konflikte", m_Copy.Elements.Count, m_Copy.FileSize, m_Copy.ConflictedElements.Rows.Count)
        cmdCopy.Enabled = ok
    End Sub

    Private Sub cmdCopy_Click(sender As Object, e As EventArgs) Handles cmdCopy.Click
        m_Copying = True
        cmdCopy.Enabled = False
        cmdCheck.Enabled = False
        pbCopy.Maximum = Math.Max(1, m_Copy.Elements.Count)
        pbCopy.Value = 0
        m_Copy.CopyStructur()
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        If m_Copying Then
            m_Copy.CancelCopy()
        Else
            RaiseEvent StukturCopyFinished(True)
        End If
    End Sub

    Private Sub m_Copy_FileCopied(element As StrukturElement) Handles m_Copy.FileCopied
        m_Copy.CopiedSize += element.FileSize
        pbCopy.Value = Math.Min(pbCopy.Maximum, pbCopy.Value + 1)
        lblInfo.Text = String.Format("{0:0.00} von {1:0.00} MB kopiert", m_Copy.CopiedSize, m_Copy.FileSize)
    End Sub

    Private Sub m_Copy_CopyFinished(canceld As Boolean) Handles m_Copy.CopyFinished
        m_Copying = False
        cmdCheck.Enabled = True
        RaiseEvent StukturCopyFinished(canceld)
    End Sub
End Class
