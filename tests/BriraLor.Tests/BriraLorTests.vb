Imports System.Data.SqlClient
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports BriraLorHost
Imports Xunit

''' <summary>
''' The five commands on the Revit stand-in, run by the example host from the add-in's manifest on its sample model
''' (two fire extinguishers; room R1, door T1, window F1), over a test database on the SQL Server stand-in made
''' from 009's and 013's schema scripts.
''' </summary>
Public Class BriraLorTests
    Implements IClassFixture(Of BriraLorTests.Revit)

    Public Class Revit
        Public ReadOnly Host As RevitHost

        Public Sub New()
            Using c As New SqlConnection("Data Source=127.0.0.1;Initial Catalog=master;User ID=sa;Password=x")
                c.Open()
                Exec(c, "DROP DATABASE IF EXISTS briralor_test")
                Exec(c, "CREATE DATABASE briralor_test")
            End Using
            Using c = Open()
                For Each f In {"BriraLor.sql", "TORTERIOPlugIn.sql"}
                    For Each batch In Text.RegularExpressions.Regex.Split(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Database", f)), "^GO\s*$", Text.RegularExpressions.RegexOptions.Multiline)
                        If batch.Trim() <> "" Then Exec(c, batch)
                    Next
                Next
            End Using
            Host = New RevitHost(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BriraLor.addin"),
                                 RevitHost.SampleModel(IO.Path.Combine(IO.Path.GetTempPath(), "BriraLorTests", "Plan.rvt")))
            ' An error message box of a command is closed, so that the test fails instead of waiting.
            Host.Invoke(Sub()
                            Dim t As New Timer With {.Interval = 200}
                            AddHandler t.Tick, Sub()
                                                   For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.GetType().Name.Contains("MessageBox")).ToList()
                                                       f.Close()
                                                   Next
                                               End Sub
                            t.Start()
                        End Sub)
        End Sub
    End Class

    Private ReadOnly m_Host As RevitHost
    Private ReadOnly m_Doc As Document

    Public Sub New(r As Revit)
        m_Host = r.Host
        m_Doc = r.Host.UiApp.ActiveUIDocument.Document
    End Sub

    Private Shared Function Open() As SqlConnection
        Dim c As New SqlConnection("Data Source=127.0.0.1;Initial Catalog=briralor_test;User ID=sa;Password=x")
        c.Open()
        Return c
    End Function

    Private Shared Sub Exec(c As SqlConnection, sql As String, ParamArray ps As SqlParameter())
        Using cmd As New SqlCommand(sql, c)
            cmd.Parameters.AddRange(ps)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Sub Exec(sql As String, ParamArray ps As SqlParameter())
        Using c = Open()
            Exec(c, sql, ps)
        End Using
    End Sub

    Private Function Elements(Of T As Element)() As List(Of T)
        Return New FilteredElementCollector(m_Doc).OfClass(GetType(T)).WhereElementIsNotElementType().Cast(Of T)().ToList()
    End Function

    Private Function Param(e As Element, name As String) As String
        Return e.GetParameters(name)(0).AsString()
    End Function

    ''' <summary>The element whose RKVID is the id.</summary>
    Private Function ByRkvId(id As String) As Element
        Return New FilteredElementCollector(m_Doc).WhereElementIsNotElementType().First(Function(e) e.GetParameters("RKVID").Count > 0 AndAlso Param(e, "RKVID") = id)
    End Function

    Private Function Selected() As Integer()
        Return m_Host.UiApp.ActiveUIDocument.Selection.GetElementIds().Select(Function(i) i.IntegerValue).ToArray()
    End Function

    ''' <summary>A viewer command for Revit (source RevitView), stamped now.</summary>
    Private Shared Sub ViewerCommand(command As TORTERIOPlugIn.Commands, key As String)
        Threading.Thread.Sleep(20)
        Exec("INSERT INTO T_COMMANDEVENTS (SOURCE, COMMAND, ELEMENTKEY, TIMESTAMP) VALUES (@s, @c, @k, @t)", New SqlParameter("@s", CInt(TORTERIOPlugIn.Sources.RevitView)),
             New SqlParameter("@c", CInt(command)), New SqlParameter("@k", key), New SqlParameter("@t", Now))
        Threading.Thread.Sleep(20)
    End Sub

    Private Shared Function Wait(cond As Func(Of Boolean), Optional seconds As Integer = 10) As Boolean
        For i = 1 To seconds * 10
            If cond() Then Return True
            Threading.Thread.Sleep(100)
        Next
        Return cond()
    End Function

    ''' <summary>BR1: the export updates the position of the extinguisher that has one and adds one for the other (copying
    ''' the drawing of an item under the same HID parent), clears the ELDATIA items; the import then places both back at
    ''' their height with the item's data (with every other positioned extinguisher of the database, of any type named
    ''' "…feuerlöscher" in any case) and its latest due inspection (state 10 and above).</summary>
    <Fact>
    Public Sub BR1_Export_WritesPositions_Import_PlacesThemBackWithParameters()
        Exec("INSERT INTO TORTERIO_dox.types (TYPE_UID, NAME) VALUES ('T', 'Handfeuerlöscher'), ('K', 'CO2-Feuerlöscher'), ('X', 'Hydrant');" &
             "INSERT INTO TORTERIO_dox.PIDX (UID, HID, TYPE_UID) VALUES ('A', 'G1.EG.FL01', 'T'), ('B', 'G1.EG.FL02', 'T'), ('C', 'G1.OG.FL01', 'T'), ('D', 'G1.OG.FL02', 'K');" &
             "INSERT INTO TORTERIO_dox.OT_WI_COMMON (UID, NAME, DESCRIPTION, SERIALNR) VALUES ('A', 'FL 01', 'Pulver 6 kg', 'S-1'), ('B', 'FL 02', 'Schaum 9 l', 'S-2');" &
             "INSERT INTO TORTERIO_dox.PIDX_POSITION (POS_UID, PIDX_UID, DWG_NAME, DWF_NAME, X, Y, Z, Z_REL) VALUES ('P1', 'A', 'EG.dwg', 'EG_900950.dwf', 0, 0, 0, 0), ('P3', 'C', 'OG.dwg', 'OG_900950.dwf', 0, 0, 0, 0), ('P4', 'D', 'OG.dwg', 'OG_900950.dwf', 0, 0, 0, 0);" &
             "INSERT INTO TORTERIO_dox.MT_INSLIST_ALLSTATES (PIDX_UID, INS_STATE, INS_DATEMT, INS_DATELAST) VALUES ('A', 10, '20250301', '20240301'), ('A', 10, '20240301', '20230301'), ('A', 5, '20260301', '20250301'), ('C', 10, '20250601', NULL);" &
             "INSERT INTO ELDATIA.T_ITEMS_POINT (DWG_NAME) VALUES ('REVIT'), ('EG.dwg')")

        Assert.Equal(Result.Succeeded, m_Host.Execute("BriraLor.BriraLorExport"))

        Using c = Open(), cmd As New SqlCommand("SELECT p.HID, pos.DWG_NAME, pos.DWF_NAME, pos.X, pos.Y, pos.Z, pos.Z_REL, pos.COORD_SYSTEM FROM TORTERIO_dox.PIDX_POSITION pos JOIN TORTERIO_dox.PIDX p ON p.UID = pos.PIDX_UID ORDER BY p.HID", c)
            Dim t As New DataTable
            t.Load(cmd.ExecuteReader())
            Assert.Equal({"G1.EG.FL01 EG.dwg EG_900950.dwf 10 5 0 1 ", "G1.EG.FL02 EG.dwg EG_900950.dwf 2 3 0 0 GG", "G1.OG.FL01 OG.dwg OG_900950.dwf 0 0 0 0 ", "G1.OG.FL02 OG.dwg OG_900950.dwf 0 0 0 0 "},
                         t.Rows.Cast(Of DataRow).Select(Function(r) String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1} {2} {3:0.##} {4:0.##} {5:0.##} {6:0.##} {7}", r.ItemArray)).ToArray())
            cmd.CommandText = "SELECT DWG_NAME FROM ELDATIA.T_ITEMS_POINT"
            Assert.Equal("EG.dwg", cmd.ExecuteScalar())
        End Using

        Dim placed = Elements(Of FamilyInstance)().Where(Function(e) e.Name Like "Feuerl*").OrderBy(Function(e) Param(e, "ELDATIA_ID")).ToList()
        Assert.Equal({"G1.EG.FL01", "G1.EG.FL02", "G1.OG.FL01", "G1.OG.FL02"}, placed.Select(Function(e) Param(e, "ELDATIA_ID")))
        Dim p = CType(placed(0).Location, LocationPoint).Point
        Assert.Equal({33.3, 16.65, 3.33}, {p.X, p.Y, p.Z}.Select(Function(v) Math.Round(v, 2)))
        Assert.Equal({"G1.EG.FL01", "P1", "FL 01", "Pulver 6 kg", "S-1", "2024.03.01", "2025.03.01"},
                     {"ELDATIA_ID", "ELDATIA_POSUID", "ELDATIA_NAME", "ELDATIA_DESCRIPTION", "ELDATIA_SERIAL", "Letzte_Pruefung", "Naechste_Pruefung"}.Select(Function(n) Param(placed(0), n)))
        Assert.Equal({"G1.EG.FL02", "FL 02", ""}, {"ELDATIA_ID", "ELDATIA_NAME", "Letzte_Pruefung"}.Select(Function(n) If(Param(placed(1), n), "")))
        Assert.NotEqual("", Param(placed(1), "ELDATIA_POSUID"))
        ' An item never inspected yet has no last date; its next one is still written.
        Assert.Equal({"", "2025.06.01"}, {"Letzte_Pruefung", "Naechste_Pruefung"}.Select(Function(n) Param(placed(2), n)))

        ' Run from a view without level (as a 3D view is), the import places them on the model's level.
        Dim view = m_Doc.ActiveView, eg = view.LevelId
        view.LevelId = New ElementId(-1)
        Try
            Assert.Equal(Result.Succeeded, m_Host.Execute("BriraLor.BriraLorImport"))
        Finally
            view.LevelId = eg
        End Try
        Assert.All(Elements(Of FamilyInstance)().Where(Function(e) e.Name Like "Feuerl*"), Sub(e) Assert.Equal(eg, e.LevelId))

        ' Both run on a new model not yet saved, which has no path.
        Dim saved = m_Host.UiApp.ActiveUIDocument
        m_Host.UiApp.ActiveUIDocument = New UIDocument(RevitHost.SampleModel(""))
        Try
            Assert.Equal({Result.Succeeded, Result.Succeeded}, {m_Host.Execute("BriraLor.BriraLorExport"), m_Host.Execute("BriraLor.BriraLorImport")})
        Finally
            m_Host.UiApp.ActiveUIDocument = saved
        End Try
    End Sub

    ''' <summary>BR2: the viewer's property values of the model's RKV ids become parameters (group Data) of rooms,
    ''' doors and windows; each element gets its own values.</summary>
    <Fact>
    Public Sub BR2_Properties_WritesPropertyValuesIntoParameters()
        Exec("INSERT INTO T_FM_PROPERTYDATA (PlanPath, Benutzer, ElementKey, Value, TimeStamp) VALUES " &
             "('', @u, 'R1', '<Items><Item Name=""Nutzung"" Value=""Büro"" Category=""Raum""/></Items>', '20240101000000'), " &
             "('', @u, 'T1', '<Items><Item Name=""Breite"" Value=""0.9"" Category=""Tür""/><Item Name=""Nutzung"" Value=""Flur"" Category=""Raum""/></Items>', '20240101000000'), " &
             "('', @u, 'X9', '<Items><Item Name=""Breite"" Value=""7"" Category=""Fenster""/></Items>', '20240101000000')", New SqlParameter("@u", Environment.UserName))

        Assert.Equal(Result.Succeeded, m_Host.Execute("BriraLor.RKVViewProperties"))

        Assert.Equal("Büro", Param(ByRkvId("R1"), "Raum - Nutzung"))
        Assert.Equal({"0.9", "Flur"}, {"Tür - Breite", "Raum - Nutzung"}.Select(Function(n) Param(ByRkvId("T1"), n)))
        Dim window = ByRkvId("F1")
        Assert.Equal(BuiltInParameterGroup.PG_DATA, window.GetParameters("Tür - Breite")(0).Definition.ParameterGroup)
        Assert.Null(Param(window, "Tür - Breite"))
        Assert.Empty(window.GetParameters("Fenster - Breite"))
    End Sub

    ''' <summary>BR2: a room whose RKV id is still empty is left alone; the others still get their values.</summary>
    <Fact>
    Public Sub BR2_Properties_LeavesElementsWithoutRkvIdAlone()
        Exec("INSERT INTO T_FM_PROPERTYDATA (PlanPath, Benutzer, ElementKey, Value, TimeStamp) VALUES " &
             "('', @u, 'R1', '<Items><Item Name=""Geschoss"" Value=""EG"" Category=""Raum""/></Items>', '20240101000000')", New SqlParameter("@u", Environment.UserName))
        Dim room As Element
        Using t As New Transaction(m_Doc, "Raum")
            t.Start()
            room = New Architecture.Room(m_Doc, Elements(Of Level)().First(), "Lager", "RKVID")
            t.Commit()
        End Using
        Try
            Assert.Equal(Result.Succeeded, m_Host.Execute("BriraLor.RKVViewProperties"))
            Assert.Equal("EG", Param(ByRkvId("R1"), "Raum - Geschoss"))
        Finally
            Using t As New Transaction(m_Doc, "Raum")
                t.Start()
                m_Doc.Delete(room.Id)
                t.Commit()
            End Using
        End Try
    End Sub

    ''' <summary>BR2: the latest viewer command of a batch applies: Select selects the element with that RKV id (room,
    ''' door or window), DeSelect clears the selection; without a new command nothing changes.</summary>
    <Fact>
    Public Sub BR2_Select_FollowsTheLatestViewerCommand()
        ViewerCommand(TORTERIOPlugIn.Commands.Select, "R1")
        ViewerCommand(TORTERIOPlugIn.Commands.Select, "F1")
        Assert.Equal(Result.Succeeded, m_Host.Execute("BriraLor.RKVViewSelect"))
        Assert.Equal({ByRkvId("F1").Id.IntegerValue}, Selected())

        Assert.Equal(Result.Succeeded, m_Host.Execute("BriraLor.RKVViewSelect"))
        Assert.Equal({ByRkvId("F1").Id.IntegerValue}, Selected())

        ViewerCommand(TORTERIOPlugIn.Commands.DeSelect, "F1")
        m_Host.Execute("BriraLor.RKVViewSelect")
        Assert.Empty(Selected())
    End Sub

    ''' <summary>Answers the watch dialog: watching on or off, interval in seconds, OK.</summary>
    Private Sub AnswerDialog(watch As Boolean, seconds As Integer)
        m_Host.Invoke(Sub()
                          Dim t As New Timer With {.Interval = 100}
                          AddHandler t.Tick, Sub()
                                                 Dim d = Application.OpenForms.OfType(Of BriraLor.fDialog)().FirstOrDefault()
                                                 If d Is Nothing Then Return
                                                 t.Dispose()
                                                 d.Controls.OfType(Of CheckBox)().Single().Checked = watch
                                                 d.Controls.OfType(Of NumericUpDown)().Single().Value = seconds
                                                 d.AcceptButton.PerformClick()
                                             End Sub
                          t.Start()
                      End Sub)
    End Sub

    ''' <summary>BR2: with watching on, the viewer's commands are applied by themselves (the timer posts RKVViewSelect);
    ''' switched off, nothing is posted any more, and switched on again it works with a new timer.</summary>
    <Fact>
    Public Sub BR2_Commands_SwitchWatchingOnAndOff()
        Dim selects = Function() m_Host.Ran.Where(Function(c) c = "BriraLor.RKVViewSelect").Count()
        AnswerDialog(True, 1)
        Assert.Equal(Result.Succeeded, m_Host.Execute("BriraLor.RKVViewCommands"))
        Dim settings = GetType(BriraLor.fDialog).Assembly.GetType("BriraLor.My.MySettings").GetProperty("Default").GetValue(Nothing)
        Assert.Equal(1000, CType(settings, Configuration.SettingsBase)("WatchTimerInterval"))
        ViewerCommand(TORTERIOPlugIn.Commands.Select, "T1")
        Assert.True(Wait(Function() Selected().SequenceEqual({ByRkvId("T1").Id.IntegerValue})))

        AnswerDialog(False, 1)
        m_Host.Execute("BriraLor.RKVViewCommands")
        Threading.Thread.Sleep(1500)
        Dim n = selects()
        ViewerCommand(TORTERIOPlugIn.Commands.DeSelect, "T1")
        Threading.Thread.Sleep(2500)
        Assert.Equal(n, selects())
        Assert.NotEmpty(Selected())

        AnswerDialog(True, 1)
        m_Host.Execute("BriraLor.RKVViewCommands")
        Assert.True(Wait(Function() Selected().Length = 0))
        AnswerDialog(False, 1)
        m_Host.Execute("BriraLor.RKVViewCommands")
    End Sub
End Class
