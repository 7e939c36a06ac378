Imports System.IO
Imports System.Windows.Forms
Imports RKV.Config
Imports RKVConfigurator
Imports Xunit

''' <summary>
''' R1/R2: FMain as the program starts it (Show → Load), on an RKV folder made for the run. Dialogs that the code
''' opens (folder dialog, message box) are answered with their default button by a timer; their texts are kept.
''' </summary>
Public Class FMainTests

    Private ReadOnly m_Root As String = Path.Combine(Path.GetTempPath(), "rkvtest_" & Guid.NewGuid.ToString("N"))
    Private ReadOnly m_Dialogs As New List(Of String)
    Private m_Cancel As Boolean                            ' dialogs are closed instead of answered

    ' root/App/MelvaLin/RKV/ConfigDB with two configuration databases and a file of another kind.
    Private Function MakeRKV() As String
        Dim rkv As String = Path.Combine(m_Root, "App/MelvaLin/RKV")
        Directory.CreateDirectory(Path.Combine(rkv, "ConfigDB"))
        For Each f In {"a.mdb", "b.sqldef", "notes.txt"}
            File.WriteAllText(Path.Combine(rkv, "ConfigDB", f), "")
        Next
        Return rkv
    End Function

    Private Shared Sub SetSettings(dbPath As String, lastDB As Integer)
        Dim s As Object = GetType(FMain).Assembly.GetType("RKVConfigurator.My.MySettings").GetProperty("Default").GetValue(Nothing)
        s.DBPath = dbPath
        s.LastDB = lastDB
    End Sub

    Private Shared Function Settings() As Object
        Return GetType(FMain).Assembly.GetType("RKVConfigurator.My.MySettings").GetProperty("Default").GetValue(Nothing)
    End Function

    Private Function Answerer() As Timer
        Dim t As New Timer With {.Interval = 300}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
                                   If TypeOf f Is FMain Then Continue For
                                   ' Mono's message box draws its text (field msgbox_text); the folder dialog shows it in a label.
                                   Dim msg = f.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                                   m_Dialogs.Add(f.Text & ": " & If(msg IsNot Nothing, msg.GetValue(f), String.Join("|", f.Controls.OfType(Of Label).Select(Function(l) l.Text))))
                                   If f.AcceptButton IsNot Nothing AndAlso Not m_Cancel Then f.AcceptButton.PerformClick() Else f.Close()
                               Next
                           End Sub
        t.Start()
        Return t
    End Function

    Private Shared Function C(Of T As Control)(f As Control, name As String) As T
        Return CType(f.Controls.Find(name, True)(0), T)
    End Function

    <Fact>
    Public Sub R1_StartListsConfigDatabasesAndSelectsLast()
        Dim rkv = MakeRKV()
        SetSettings(rkv, 1)
        Dim t = Answerer()
        Using fm As New FMain
            fm.Show()
            Dim cb = C(Of ComboBox)(fm, "cbDBs")
            Assert.Equal({"a.mdb", "b.sqldef"}, cb.Items.Cast(Of String).ToArray)
            Assert.Equal(1, cb.SelectedIndex)
            Assert.Equal(rkv & "\ConfigDB\b.sqldef", Functions.DBPath)
            Assert.Equal(rkv & "\img", Functions.ImgPath)
            Assert.True(C(Of ucConfigMain)(fm, "UcConfigMain1").Visible)
            Assert.Equal(Functions.DBPath, C(Of Label)(fm, "lblDB").Text)
            Assert.Empty(m_Dialogs)
        End Using
        t.Stop()
        Directory.Delete(m_Root, True)
    End Sub

    <Fact>
    Public Sub R2_BrowseRescanChooseReload()
        Dim rkv = MakeRKV()
        Dim app As String = Path.Combine(m_Root, "App")
        SetSettings(app, 1)           ' stored folder without ConfigDB: Load opens the folder dialog there
        Dim t = Answerer()
        Using fm As New FMain
            fm.Show()
            Dim cb = C(Of ComboBox)(fm, "cbDBs")
            Dim tb = C(Of TextBox)(fm, "tbRKVPath")
            Assert.Single(m_Dialogs)
            Assert.Equal(app & "\MelvaLin\RKV", tb.Text)                ' normalised
            Assert.Equal(app & "\MelvaLin\RKV", Settings.DBPath)        ' saved
            Assert.Equal(-1, cb.SelectedIndex)
            Assert.Equal(2, cb.Items.Count)
            Assert.False(C(Of ucConfigMain)(fm, "UcConfigMain1").Visible)

            ' choosing a database shows it
            cb.SelectedIndex = 1
            Assert.True(C(Of ucConfigMain)(fm, "UcConfigMain1").Visible)
            Assert.Equal(app & "\MelvaLin\RKV\ConfigDB\b.sqldef", C(Of Label)(fm, "lblDB").Text)
            cb.SelectedIndex = 0
            Assert.Equal(app & "\MelvaLin\RKV\ConfigDB\a.mdb", C(Of Label)(fm, "lblDB").Text)
            cb.SelectedIndex = 1

            ' the control's Reload re-selects the database
            Functions.DBPath = "other"
            C(Of Button)(fm, "bReload").PerformClick()
            Assert.Equal(1, cb.SelectedIndex)
            Assert.Equal(app & "\MelvaLin\RKV\ConfigDB\b.sqldef", Functions.DBPath)

            ' rescan keeps the selection by name
            File.WriteAllText(Path.Combine(rkv, "ConfigDB", "0.mdb"), "")
            C(Of Button)(fm, "bReloadAll").PerformClick()
            Assert.Equal({"0.mdb", "a.mdb", "b.sqldef"}, cb.Items.Cast(Of String).ToArray)
            Assert.Equal("b.sqldef", cb.SelectedItem)

            ' the selected database gone: rescan leaves nothing selected
            File.Delete(Path.Combine(rkv, "ConfigDB", "b.sqldef"))
            C(Of Button)(fm, "bReloadAll").PerformClick()
            Assert.Equal(-1, cb.SelectedIndex)

            ' a folder without ConfigDB gives the code's message
            Dim empty As String = Path.Combine(m_Root, "Empty")
            Directory.CreateDirectory(empty)
            tb.Text = empty
            C(Of Button)(fm, "bBrowse").PerformClick()
            Assert.Equal(3, m_Dialogs.Count)
            Assert.Contains("Es wurde kein Ordner ""ConfigDB"" gefunden!", m_Dialogs(2))
            Assert.False(C(Of ucConfigMain)(fm, "UcConfigMain1").Visible)
        End Using
        t.Stop()
        Directory.Delete(m_Root, True)
    End Sub

    <Fact>
    Public Sub R1_NoReloadBeforeADatabaseIsChosen()
        Dim rkv = MakeRKV()
        m_Cancel = True
        Dim t = Answerer()
        For Each s In {"", rkv}                ' first start (folder dialog cancelled), then a stored LastDB beyond the list
            SetSettings(s, 5)
            Using fm As New FMain
                fm.Show()
                Assert.False(C(Of Button)(fm, "bReload").Visible)
            End Using
        Next
        t.Stop()
        Directory.Delete(m_Root, True)
    End Sub

    <Fact>
    Public Sub R2_ChosenConfigDBFolderIsTaken()
        Dim rkv = MakeRKV()
        SetSettings(Path.Combine(rkv, "ConfigDB"), -1)   ' the folder dialog opens on ConfigDB itself and takes it
        Dim t = Answerer()
        Using fm As New FMain
            fm.Show()
            Assert.Equal(rkv, C(Of TextBox)(fm, "tbRKVPath").Text)
            Assert.Equal(2, C(Of ComboBox)(fm, "cbDBs").Items.Count)
        End Using
        t.Stop()
        Directory.Delete(m_Root, True)
    End Sub

End Class
