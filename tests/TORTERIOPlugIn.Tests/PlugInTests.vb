Imports TORTERIO
Imports TORTERIO.PlugInLib
Imports Secure.Interface
Imports Xunit

Public Class PlugInTests

    Private Shared Function Wait(cond As Func(Of Boolean)) As Boolean
        For i = 1 To 100
            If cond() Then Return True
            Threading.Thread.Sleep(100)
        Next
        Return False
    End Function

    Private Shared Function Values(ParamArray nv As String()) As Dictionary(Of String, PropertyValue)
        Dim d As New Dictionary(Of String, PropertyValue)
        For i = 0 To nv.Length - 1 Step 2
            d.Add(nv(i), New PropertyValue(nv(i), nv(i + 1), nv(i), "Allgemein", "", "System.String"))
        Next
        Return d
    End Function

    ''' <summary>P1: a save writes one row per element; a later save replaces the user's rows of that plan;
    ''' reading by RKV ids returns only those elements.</summary>
    <Fact>
    Public Sub P1_PropertyValues_SavedReplacedAndSelectedByRkvIds()
        Dim ds = TestDatabase.Create("plugin_p1")
        Dim a As New PropertyValueAdapter("hans", ds) With {.Plan = "EG.dwg"}
        ' The save runs on the timer's thread, so this test reads through a connection of its own.
        Dim r As New PropertyValueAdapter("hans", TestDatabase.Open("plugin_p1")) With {.Plan = "EG.dwg"}
        a.Save(New Dictionary(Of String, Dictionary(Of String, PropertyValue)) From {{"R1", Values("Breite", "3")}, {"R2", Values("Breite", "4")}})
        Assert.True(Wait(Function() r.GetPropertyValuesTable().Rows.Count = 2))
        a.Save(New Dictionary(Of String, Dictionary(Of String, PropertyValue)) From {{"R1", Values("Breite", "5", "Hoehe", "2")}, {"R3", Values("Breite", "6")}})
        Assert.True(Wait(Function() r.GetPropertyValues().ContainsKey("R3")))

        Dim got = r.GetPropertyValues(New List(Of String) From {"R1", "R2"})
        Assert.Equal({"R1"}, got.Keys.ToArray())
        Assert.Equal("5", got("R1")("Allgemein - Breite").Value)
        Assert.Equal("2", got("R1")("Allgemein - Hoehe").Value)
        Assert.Empty(New PropertyValueAdapter("hans", ds) With {.Plan = "OG.dwg"}.GetPropertyValues())

        ' An element first saved without values shares its row with a later entry naming it by rkvid.
        a.Save(New Dictionary(Of String, Dictionary(Of String, PropertyValue)) From {{"R4", Values()}, {"x", Values("rkvid", "R4", "Breite", "7")}})
        Assert.True(Wait(Function() r.GetPropertyValues().ContainsKey("R4")))
        Assert.Equal("7", r.GetPropertyValues()("R4")("Allgemein - Breite").Value)
    End Sub

    ''' <summary>Stored colour, hatch, enabled and visible attributes are read back; missing ones take the defaults.</summary>
    <Fact>
    Public Sub P1_StoredDisplayAttributesAreRead()
        Dim ds = TestDatabase.Create("plugin_p1b")
        TestDatabase.Exec(ds, "INSERT INTO T_FM_PROPERTYDATA (PlanPath, Benutzer, ElementKey, Value, TimeStamp) VALUES ('P', 'u', 'K', " &
                          "'<Items><Item Name=""A"" Value=""1"" Category=""C"" Color_Int=""255"" HatchStyle=""3"" Enabled=""True"" Visible=""True""/><Item Name=""B"" Value=""2"" Category=""C""/></Items>', '20240101000000')")
        Dim got = New PropertyValueAdapter("u", ds) With {.Plan = "P"}.GetPropertyValues()("K")
        Assert.Equal(255, got("C - A").Color_Int)
        Assert.Equal(3, got("C - A").HatchStyle)
        Assert.True(got("C - A").Enabled And got("C - A").Visible)
        Assert.False(got("C - B").Visible)
        Assert.Equal(0, got("C - B").Color_Int)
    End Sub

    ''' <summary>P2: the command events a viewer posted for Revit, newest last, filtered by time and command.</summary>
    <Fact>
    Public Sub P2_CommandEvents_BySourceSinceAndCommand()
        Dim ds = TestDatabase.Create("plugin_p2")
        TestDatabase.Exec(ds, "INSERT INTO T_COMMANDEVENTS (SOURCE, COMMAND, ELEMENTKEY, TIMESTAMP) VALUES " &
                          "(5, 1, 'old', '2024-01-01 10:00:00'), (5, 1, 'A', '2024-01-02 10:00:00'), (5, 2, 'B', '2024-01-02 11:00:00'), (1, 1, 'other', '2024-01-03 10:00:00')")
        Dim adapter As New CommandAdapter(ds)
        Dim events = adapter.GetCommandEvents(Sources.RevitView, New Date(2024, 1, 2), Commands.None)
        Assert.Equal({"A", "B"}, events.Select(Function(e) e.ElementKey).ToArray())
        Assert.Equal(Commands.DeSelect, events.Last().Command)
        Assert.Equal({"old", "A"}, adapter.GetCommandEvents(Sources.RevitView, Nothing, Commands.Select).Select(Function(e) e.ElementKey).ToArray())
    End Sub

    Private Shared Function SecurityDb(name As String) As XMLStructure.TORTERIODataSource
        Dim ds = TestDatabase.Create(name)
        TestDatabase.Exec(ds, "INSERT INTO T_SEC_USER (ID, LOGIN, NAME, PNR, EMAIL) VALUES (7, 'hans', 'Hans Muster', 'P007', 'h@x'), (8, 'chef', 'Chef', 'P008', '');" &
            "INSERT INTO T_SEC_GROUP (GID, NAME, REMARK) VALUES (1, 'KG1A1', ''), (2, 'CG1A1', ''), (3, 'OG00', '');" &
            "INSERT INTO T_SEC_USERGROUP (USER_ID, GID) VALUES (7, 1), (7, 2), (8, 3);" &
            "INSERT INTO T_SEC_POLICY (ID, PROVIDEDNAME, ALLOWREAD, ALLOWWRITE, GROUPLEVEL, DESCRIPTION, GID) VALUES " &
            "(10, 'RKV', '1', '0', 4, '', 1), (11, 'RKV', '0', '1', 2, '', 1), (12, 'RBZ', '1', '1', 3, '', 2), (13, 'RBZ', '1', '0', 5, '', 1);" &
            "INSERT INTO T_SEC_USERPROJECT (USER_ID, RKVID, GID) VALUES (7, 'P1', 2), (7, 'P2', 1)")
        Return ds
    End Function

    ''' <summary>P3 (and 005's SI1): the provider of the signed-in user gives the merged and the project policies.</summary>
    <Fact>
    Public Sub P3_SecurityProviderFromDatabase_MergesPolicies()
        Dim mgr As New PlugInManager(New DRARALIOSecurityProvider(SecurityDb("plugin_p3"), "hans"))
        mgr.SecurityProvider.Initialize()
        Dim sp As ISecurityProvider = PlugInManager.Instance.SecurityProvider
        Assert.Equal("P007", DRARALIOSecurityProvider.CurrentUser.PNR)
        Assert.Equal(7, LROOESecurityProvider.CurrentUser.ID)
        Assert.Equal("Hans Muster", sp.CurrentUser.Name)

        Dim rkv = sp.GetInheritedSecPolicy("RKV")
        Assert.True(rkv.AllowRead And rkv.AllowWrite)
        Assert.Equal(2, rkv.GroupLevel)
        ' P1 comes through the combined group: its RBZ policy as it is; P2 merges the same-named policies.
        Assert.Equal(12, sp.GetInheritedSecPolicyProjectDependend("RBZ", "P1").Id)
        Assert.Same(Secure.Interface.SecurityPolicy.Empty, sp.GetInheritedSecPolicyProjectDependend("RKV", "P1"))
        Assert.Equal(2, sp.GetInheritedSecPolicyProjectDependend("RKV", "P2").GroupLevel)
        Assert.Same(Secure.Interface.SecurityPolicy.Empty, sp.GetInheritedSecPolicyProjectDependend("RBZ", {"P1", "P9"}))
    End Sub

    ''' <summary>A member of an Obergruppe gets the admin policy; an unknown login is refused.</summary>
    <Fact>
    Public Sub P3_AdminAndUnknownUser()
        Dim ds = SecurityDb("plugin_p3b")
        Dim chef As New LROOESecurityProvider(ds, "chef")
        chef.Initialize()
        Dim pol = chef.GetInheritedSecPolicy("RKV")
        Assert.True(pol.AllowRead And pol.AllowWrite)
        Assert.Equal(0, pol.GroupLevel)
        Assert.Throws(Of UnauthorizedAccessException)(Sub() Call New DRARALIOSecurityProvider(ds, "niemand").Initialize())
    End Sub

End Class
