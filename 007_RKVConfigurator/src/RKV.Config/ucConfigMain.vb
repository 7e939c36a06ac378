Namespace Global.RKV.Config

    ''' <summary>
    ''' Shows the configuration database that Functions.DBPath names. "Neu laden" raises Reload for it.
    ''' </summary>
    Public Class ucConfigMain
        Inherits UserControl

        Public Event Reload(ByVal gewerkId As String, ByVal configID As Integer)

        Friend WithEvents lblDB As New Label
        Friend WithEvents bReload As New Button

        Public Sub New()
            lblDB.Name = "lblDB"
            lblDB.AutoSize = True
            lblDB.Location = New Point(3, 8)
            bReload.Name = "bReload"
            bReload.Text = "Neu laden"
            bReload.Location = New Point(3, 30)
            bReload.Size = New Size(90, 23)
            Controls.Add(lblDB)
            Controls.Add(bReload)
            AddHandler Functions.DBPathChanged, AddressOf ShowDB
            Visible = False                                ' FMain shows it once a database is chosen
        End Sub

        Private Sub ShowDB()
            If Visible Then
                lblDB.Text = Functions.DBPath
            End If
        End Sub

        Protected Overrides Sub OnVisibleChanged(ByVal e As EventArgs)
            ShowDB()
            MyBase.OnVisibleChanged(e)
        End Sub

        Private Sub bReload_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bReload.Click
            ' The whole configuration database is reloaded: no single Gewerk, no single configuration.
            RaiseEvent Reload(String.Empty, -1)
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then RemoveHandler Functions.DBPathChanged, AddressOf ShowDB
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
