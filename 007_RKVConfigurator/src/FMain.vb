' Lets the user find the RKV folder, lists the .mdb and .sqldef files in its ConfigDB subfolder,
' and passes the chosen file to Functions while showing UcConfigMain1. GetDBs finds the folder,
' either quietly from tbRKVPath or through a folder dialog. It then fills cbDBs and restores the
' index last saved in My.Settings. Picking an entry sets Functions.DBPath from Functions.DBFolder,
' so GetDBs must set the folder before any entry is selected.
Imports RKV.Config
Imports System.IO

Public Class FMain

#Region "Constants"
    ''' <summary>
    ''' Both constants are appended straight to the RKV path, so they carry their own leading
    ''' backslash.
    ''' </summary>
    Const m_ConfigDB As String = "\ConfigDB"
    Const m_IMG As String = "\img"
#End Region

    Private Sub FMain_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ttInfo.SetToolTip(bBrowse, "RKV- Ordner auswählen")
        ttInfo.SetToolTip(bExplorer, "RKV- Ordner öffnen")
        ttInfo.SetToolTip(bReloadAll, "Aktualisieren")
        AddHandler UcConfigMain1.Reload, AddressOf Reload
        GetDBs(True)
    End Sub

    ''' <summary>
    ''' Sets the selection to 0 and then back, so SelectedIndexChanged runs again and the current
    ''' database is loaded afresh after UcConfigMain1 asks for a reload.
    ''' </summary>
    Private Sub Reload(gewerkId As String, configID As Integer)
        Dim IDx As Integer = cbDBs.SelectedIndex
        cbDBs.SelectedIndex = 0
        cbDBs.SelectedIndex = IDx
    End Sub

#Region "Databases"

    Private Sub GetDBs(FirstTime As Boolean)
        Dim folderBrowserDialog1 As New FolderBrowserDialog
        Dim myPath As String = tbRKVPath.Text
        folderBrowserDialog1.Description = "Geben Sie Ihren ""RKV"" Ordner an."

        ' Do not allow the user to create new files via the FolderBrowserDialog.
        folderBrowserDialog1.ShowNewFolderButton = False
        ' The dialog opens at the folder already in tbRKVPath when that folder exists.
        If Directory.Exists(myPath) Then folderBrowserDialog1.SelectedPath = myPath

        ' The dialog is skipped only on a first-time call whose path already holds ConfigDB. A
        ' browse, or a start from a path without ConfigDB, shows it.
        If Directory.Exists(myPath & m_ConfigDB) AndAlso FirstTime Then
            Functions.DBFolder = myPath & m_ConfigDB
        Else
            ' Show the FolderBrowserDialog.
            If folderBrowserDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                cbDBs.Items.Clear()
                tbRKVPath.Text = folderBrowserDialog1.SelectedPath
                If Directory.Exists(tbRKVPath.Text & "\MelvaLin") Then
                    tbRKVPath.Text &= "\MelvaLin"
                End If

                ' The path is normalised by its last segment. For example, "D:\App" containing
                ' MelvaLin becomes "D:\App\MelvaLin\RKV", and "…\RKV\ConfigDB" is cut back to
                ' "…\RKV".
                If tbRKVPath.Text.Substring(tbRKVPath.Text.LastIndexOfAny({"\"c, "/"c}) + 1) = "MelvaLin" Then
                    tbRKVPath.Text &= "\RKV"
                End If

                If tbRKVPath.Text.Substring(tbRKVPath.Text.LastIndexOfAny({"\"c, "/"c}) + 1) = "ConfigDB" Then
                    tbRKVPath.Text = tbRKVPath.Text.Remove(tbRKVPath.Text.LastIndexOfAny({"\"c, "/"c}))
                End If


                If Directory.Exists(tbRKVPath.Text & m_ConfigDB) Then
                    Functions.DBFolder = tbRKVPath.Text & m_ConfigDB
                    My.Settings.DBPath = tbRKVPath.Text
                    ' Saved indexes belonged to the old folder's file list. -1 passes the check
                    ' further down and leaves nothing selected.
                    My.Settings.LastDB = -1
                    UcConfigMain1.Visible = False
                Else
                    MsgBox("Es wurde kein Ordner ""ConfigDB"" gefunden!", MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Fehler...")
                    UcConfigMain1.Visible = False
                    ' The list was already cleared and Functions.DBFolder keeps its previous
                    ' value, so nothing can be selected until a valid folder is chosen.
                    Return
                End If
            Else : Return
            End If

        End If

        Functions.ImgPath = tbRKVPath.Text & m_IMG

        Dim DirInfo As New DirectoryInfo(Functions.DBFolder)
        Dim FilesInfo() As FileInfo = DirInfo.GetFiles("*.*")

        For Each FileInfo As FileInfo In FilesInfo
            ' Extensions are lowercased first, so "DATA.MDB" is listed too.
            If FileInfo.Extension.ToLower = ".mdb" Or FileInfo.Extension.ToLower = ".sqldef" Then
                cbDBs.Items.Add(FileInfo.Name)
            End If
        Next

        ' This restores the saved selection only if it still fits the list. For example, LastDB 3
        ' with two files gives 3 <= 1, so nothing is selected.
        If My.Settings.LastDB <= cbDBs.Items.Count - 1 Then
            cbDBs.SelectedIndex = My.Settings.LastDB
        End If

    End Sub

    Private Sub cbDBs_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cbDBs.SelectedIndexChanged
        Functions.DBPath = Functions.DBFolder & "\" & cbDBs.Items(cbDBs.SelectedIndex)
        ' Storing the index lets the next start reselect the same file.
        My.Settings.LastDB = cbDBs.SelectedIndex
        If cbDBs.SelectedIndex > -1 Then UcConfigMain1.Visible = True
    End Sub

#End Region

#Region "Button Events"

    Private Sub bBrowse_Click(sender As System.Object, e As System.EventArgs) Handles bBrowse.Click
        GetDBs(False)
    End Sub

    Private Sub bExplorer_Click(sender As System.Object, e As System.EventArgs) Handles bExplorer.Click
        Try
            ' Quotes keep a path with spaces as one argument to explorer.exe.
            Dim stCommandLine As String = """" & tbRKVPath.Text & """"
            Process.Start("explorer.exe", stCommandLine)
        Catch ex As Exception
            MsgBox("Fehler beim öffnen des Ordners """ & tbRKVPath.Text & """." & vbNewLine & ex.ToString)
        End Try
    End Sub

    Private Sub bReloadAll_Click(sender As System.Object, e As System.EventArgs) Handles bReloadAll.Click
        ' The name is kept rather than the index, because the rescanned folder may list the files
        ' in a different order.
        Dim dbname As String = cbDBs.SelectedItem

        cbDBs.Items.Clear()
        GetDBs(True)

        cbDBs.SelectedItem = dbname
    End Sub

#End Region

    Private Sub FMain_SizeChanged(sender As Object, e As System.EventArgs) Handles Me.SizeChanged
        ' Repaints the whole form after every resize.
        Refresh()
    End Sub
End Class
