Imports System.Data.SqlClient
Imports NorviVo
Imports Xunit

''' <summary>
''' The command NorviVo on the AutoCAD stand-in, through the example host, over a test database on the SQL Server
''' stand-in made from 003's schema script: rooms, doors and windows on two levels.
''' </summary>
Public Class NorviVoTests
    Implements IClassFixture(Of NorviVoTests.Db)

    Private Shared ReadOnly Server As String = If(Environment.GetEnvironmentVariable("STANDIN_SQLSERVER"), "127.0.0.1")

    Public Class Db
        Public Sub New()
            ' The connection setting points at the test database (the host's .config would do it for AutoCAD).
            Dim settings = GetType(AttSync).Assembly.GetType("NorviVo.My.MySettings").GetProperty("Default").GetValue(Nothing)
            CType(settings, Configuration.SettingsBase)("DBName") = "norvivo_test"
            CType(settings, Configuration.SettingsBase)("DBServer") = Server
            Using c As New SqlConnection($"Data Source={Server};Initial Catalog=master;User ID=sa;Password=x")
                c.Open()
                Exec(c, "DROP DATABASE IF EXISTS norvivo_test")
                Exec(c, "CREATE DATABASE norvivo_test")
            End Using
            Using c As New SqlConnection($"Data Source={Server};Initial Catalog=norvivo_test;User ID=sa;Password=x")
                c.Open()
                For Each batch In Text.RegularExpressions.Regex.Split(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Database", "NorviVo.sql")), "^GO\s*$", Text.RegularExpressions.RegexOptions.Multiline)
                    If batch.Trim() <> "" Then Exec(c, batch)
                Next
                Item(c, "EG", 49, {0, 0, 4, 0, 4, 3, 0, 3}, 2, 1.5, "Nummer:E.01\nName:Büro\nFlaeche:12")
                Item(c, "EG", 47, {4, 1, 4, 2, 4.2, 2, 4.2, 1}, 4.1, 1.5, "Nummer:T.01")
                Item(c, "EG", 46, {0, 1, 0, 2, -0.2, 2, -0.2, 1}, -0.1, 1.5, "Nummer:F.01\nBreite:1:20")
                Item(c, "EG", 12, {5, 5, 6, 5, 6, 6}, 5.5, 5.5, "")
                Item(c, "OG", 49, {0, 0, 9, 0, 9, 9, 0, 9}, 4, 4, "Nummer:O.01")
                Exec(c, "INSERT INTO [RKV].[T_RevitToAcadAttributes] (GEWERK, SOURCE_NAME, DEST_NAME) VALUES " &
                        "(49, 'Nummer', 'RAUMNR'), (49, 'Name', 'RAUMNAME'), (49, 'Nummer', 'RAUMNAME'), (49, '', 'FLAECHE'), (47, 'Nummer', 'TUERNR'), (46, 'Nummer', 'FENSTERNR'), (46, 'Breite', 'BREITE')")
            End Using
        End Sub
    End Class

    Private Shared Sub Exec(c As SqlConnection, sql As String, ParamArray ps As SqlParameter())
        Using cmd As New SqlCommand(sql, c)
            cmd.Parameters.AddRange(ps)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' One row; the geometries go in as SQL Server's geometry serialization (an outline ring, a point).
    ''' </summary>
    Private Shared Sub Item(c As SqlConnection, level As String, gewerk As Integer, ring As Double(), x As Double, y As Double, atts As String)
        Dim poly As New IO.MemoryStream, w As New IO.BinaryWriter(poly)
        w.Write(0) : w.Write(CByte(1)) : w.Write(CByte(4)) : w.Write(ring.Length \ 2 + 1)
        For Each d In ring.Concat({ring(0), ring(1)}) : w.Write(d) : Next
        w.Write(1) : w.Write(CByte(2)) : w.Write(0) : w.Write(1) : w.Write(-1) : w.Write(0) : w.Write(CByte(3))
        Dim pt As New IO.MemoryStream, wp As New IO.BinaryWriter(pt)
        wp.Write(0) : wp.Write(CByte(1)) : wp.Write(CByte(12)) : wp.Write(x) : wp.Write(y)
        Exec(c, "INSERT INTO [RKV].[T_ITEMS_GEOM] (DWG_NAME, EBENE, GEWERK, GEOM, GEOMANN, ATTRIBUTES) VALUES ('Plan.dwg', @e, @g, @geom, @ann, @a)",
             New SqlParameter("@e", level), New SqlParameter("@g", gewerk), New SqlParameter("@geom", poly.ToArray()),
             New SqlParameter("@ann", pt.ToArray()), New SqlParameter("@a", atts))
    End Sub

    ''' <summary>N1: choosing level EG draws that level's outlines on the trade layers and inserts each block with
    ''' its attributes filled as the mapping says.</summary>
    <Fact>
    Public Sub N1_Command_DrawsChosenLevel()
        Dim doc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
        Dim shown As New List(Of String)
        Using t As New Timer With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                       Dim ls = TryCast(f, LevelSelect)
                                       If ls IsNot Nothing Then
                                           Dim cmb = ls.Controls.OfType(Of ComboBox).Single()
                                           shown.Add(String.Join(",", CType(cmb.DataSource, DataTable).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString())))
                                           cmb.SelectedValue = "EG"
                                           ls.DialogResult = DialogResult.OK
                                       ElseIf f.GetType().Name.Contains("MessageBox") Then
                                           shown.Add(f.Text)
                                           f.Close()
                                       End If
                                   Next
                               End Sub
            t.Start()
            doc = NorviVoHost.Host.Run(IO.Path.Combine(IO.Path.GetTempPath(), "NorviVo_" & Guid.NewGuid().ToString("N")))
        End Using
        Assert.Equal("EG,OG", shown(0))
        Dim lines = NorviVoHost.Host.ListModelSpace(doc)
        Assert.Contains("Block AR_RA_RAUMBLOCK ARRAEINF-B-------4-- at 2 1.5 [RAUMNR=E.01; RAUMNAME=Büro; FLAECHE=-]", lines)
        Assert.Contains("Block AR_OT_TEXT-OBEN AROTEINF-B-------4-- at 4.1 1.5 [TUERNR=T.01; BREITE=-]", lines)
        Assert.Contains("Block AR_OF_TEXT-LINKS AROFEINF-B-------4-- at -0.1 1.5 [FENSTERNR=F.01; BREITE=1:20]", lines)
        Assert.Contains("Polyline ARRARAID-G-------0-- closed=True (0 0, 0 3, 4 3, 4 0, 0 0)", lines)
        Assert.Contains("Polyline AROTOEFF-G-------0-- closed=True (4 1, 4.2 1, 4.2 2, 4 2, 4 1)", lines)
        Assert.Contains("Polyline 0 closed=True (5 5, 6 6, 6 5, 5 5)", lines)
        Assert.Equal(7, lines.Count)
    End Sub

    ''' <summary>N2: the data helpers return the rows by level and trade and the attribute mapping.</summary>
    <Fact>
    Public Sub N2_DataHelpers()
        Assert.Equal(5, AttSync.GetData().Rows.Count)
        Assert.Equal(1, AttSync.GetData(level:="EG", gewerk:=47).Rows.Count)
        Assert.Equal(4, AttSync.GetAttUebersetzung(49).Rows.Count)
        Dim dic = AttSync.GetAttUebersetzungDic()
        Assert.Equal("RAUMNR", dic(49)("Nummer"))
        Assert.False(dic(49).ContainsKey(""))
        Assert.Equal("BREITE", dic(46)("Breite"))
    End Sub

End Class
