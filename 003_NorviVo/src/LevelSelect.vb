Imports TORTERIO.XMLStructure

''' <summary>
''' Asks for the level (EBENE) whose outlines the NorviVo command draws.
''' </summary>
Public Class LevelSelect
    Inherits Form

    Friend WithEvents cmbLevel As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(12, 32), .Size = New Size(200, 21)}
    Friend WithEvents btnOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(56, 64), .Size = New Size(75, 23)}
    Friend WithEvents btnCancel As New Button With {.Text = "Abbrechen", .DialogResult = DialogResult.Cancel, .Location = New Point(137, 64), .Size = New Size(75, 23)}

    Public Sub New()
        Text = "Ebene wählen"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(224, 99)
        Controls.AddRange({New Label With {.Text = "Ebene:", .Location = New Point(12, 12), .AutoSize = True}, cmbLevel, btnOK, btnCancel})
        AcceptButton = btnOK
        CancelButton = btnCancel
    End Sub

    ''' <summary>
    ''' Fills the list with the levels that T_ITEMS_GEOM holds.
    ''' </summary>
    Public Sub LoadLevels()
        Dim ds As TORTERIODataSource = New TORTERIOSqlServerDS(My.Settings.DBServer, My.Settings.DBName, My.Settings.DBUser, My.Settings.DBPassword)
        cmbLevel.DisplayMember = "EBENE"
        cmbLevel.ValueMember = "EBENE"
        cmbLevel.DataSource = ds.RunQuery("select distinct EBENE from [RKV].[T_ITEMS_GEOM] order by EBENE")
    End Sub

End Class
