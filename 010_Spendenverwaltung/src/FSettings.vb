''' <summary>
''' Settings dialog. benid and pin are stored encrypted, the way WebSoap and CheckSpende decrypt
''' them; their boxes start empty and an empty box keeps the stored value.
''' </summary>
Public Class FSettings

    Private Sub FSettings_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            tbFastnrFonTn.Text = My.Settings.Fastnr_Fon_Tn
            tbFastnrOrg.Text = My.Settings.Fastnr_Org
            tbBereich.Text = My.Settings.Bereich
            tbBereichsNummer.Text = My.Settings.BereichsNummer
            tbTid.Text = My.Settings.tid
            tbUserId.Text = My.Settings.userId
            tbGvOuId.Text = My.Settings.gvOuId
            tbCn.Text = My.Settings.cn
            tbGvSecClass.Text = My.Settings.gvSecClass
            tbOu.Text = My.Settings.ou
            cbIsTestvbBK.Checked = My.Settings.IsTestvbBK
            cbIsTestFreigabe.Checked = My.Settings.IsTestFreigabe
            tbvbPkWebLink.Text = My.Settings.vbPkWebLink
            tbvbPkWebLinkTest.Text = My.Settings.vbPkWebLinkTest
            tbSpendenLoginWebLink.Text = My.Settings.SpendenLoginWebLink
            tbSpendenWebLink.Text = My.Settings.SpendenWebLink
            tbDataBoxWebLink.Text = My.Settings.DataBoxWebLink
        Catch ex As Exception
            DBLayer.Log("Fehler beim Laden der Einstellungen!", NameOf(FSettings_Load), ex, DBLayer.LogType.Info, True)
        End Try
    End Sub

    Private Sub bOK_Click(sender As Object, e As EventArgs) Handles bOK.Click
        Try
            My.Settings.Fastnr_Fon_Tn = tbFastnrFonTn.Text.Trim
            My.Settings.Fastnr_Org = tbFastnrOrg.Text.Trim
            My.Settings.Bereich = tbBereich.Text.Trim
            My.Settings.BereichsNummer = tbBereichsNummer.Text.Trim
            My.Settings.tid = tbTid.Text.Trim
            If tbBenid.Text <> String.Empty Then
                My.Settings.benid = TORTERIO.Crypto.AESCrypto.EncryptByPassword(tbBenid.Text, "abcdef", "zyxwvu")
            End If
            If tbPin.Text <> String.Empty Then
                My.Settings.pin = TORTERIO.Crypto.AESCrypto.EncryptByPassword(tbPin.Text, "abcdef", "zyxwvu")
            End If
            My.Settings.userId = tbUserId.Text.Trim
            My.Settings.gvOuId = tbGvOuId.Text.Trim
            My.Settings.cn = tbCn.Text.Trim
            My.Settings.gvSecClass = tbGvSecClass.Text.Trim
            My.Settings.ou = tbOu.Text.Trim
            My.Settings.IsTestvbBK = cbIsTestvbBK.Checked
            My.Settings.IsTestFreigabe = cbIsTestFreigabe.Checked
            My.Settings.vbPkWebLink = tbvbPkWebLink.Text.Trim
            My.Settings.vbPkWebLinkTest = tbvbPkWebLinkTest.Text.Trim
            My.Settings.SpendenLoginWebLink = tbSpendenLoginWebLink.Text.Trim
            My.Settings.SpendenWebLink = tbSpendenWebLink.Text.Trim
            My.Settings.DataBoxWebLink = tbDataBoxWebLink.Text.Trim
            My.Settings.Save()

            Me.DialogResult = DialogResult.OK
            Me.Close()
        Catch ex As Exception
            DBLayer.Log("Fehler beim Speichern der Einstellungen!", NameOf(bOK_Click), ex, DBLayer.LogType.Info, True)
        End Try
    End Sub

End Class
