' Start of 002 Begehung.Core as its host would load it: the data source from the settings (App.config,
' this machine's SQL Server stand-in), the plug-in layer's PlugInManager with the LROOE security provider,
' then the round list (ucRGList) in a window, or with --wpf <round id> the WPF program window (ModernMain).
' Usage: BegehungStart.exe [--setup] [--wpf <rg_id>]
'   --setup  makes the database first: the shipped scripts of 013, 014 and 002 and 002's example data.
Imports System.Configuration
Imports Microsoft.Practices.Unity
Imports Begehung.Core
Imports TORTERIO.PlugInLib
Imports TORTERIO.XMLStructure

Public Module Program
    <STAThread>
    Function Main(args As String()) As Integer
        Dim cfg = ConfigurationManager.AppSettings
        If args.Contains("--setup") Then Setup()
        Dim ds As New TORTERIOSqlServerDS("127.0.0.1", "begehung")
        LoadSettings(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Begehung"))
        Dim sec As New TORTERIOPlugIn.LROOESecurityProvider(ds, If(cfg("Begehung.Login"), Environment.UserName))
        sec.Initialize()
        Dim manager As New PlugInManager(sec)
        PlugInManager.ReportsPath = IO.Path.GetFullPath(If(cfg("Begehung.ReportsPath"), "Reports"))
        XMLProject.ActiveProject = New XMLProject With {.DefaultDataSource = ds}
        DBLayer.DataSource = ds
        LoadAppSpaces(ds)
        Dim wpf = Array.IndexOf(args, "--wpf")
        If wpf >= 0 Then Return RunWpf(ds, New Guid(args(wpf + 1)))
        Application.EnableVisualStyles()
        Dim f As New Form With {.Text = "Begehungen", .Width = 1280, .Height = 800}
        f.Controls.Add(New ucRGList With {.Dock = DockStyle.Fill})
        Application.Run(f)
        Return 0
    End Function

    ''' <summary>The module's settings (RKVView.xml in dir).</summary>
    Public Sub LoadSettings(dir As String)
        IO.Directory.CreateDirectory(dir)
        TORTERIO.PropertyService.InitializeService(dir, dir, "RKVView")
        TORTERIO.PropertyService.Load()
    End Sub

    ''' <summary>The DOX application spaces with their object types, each with the container its views resolve from.</summary>
    Private Sub LoadAppSpaces(ds As TORTERIODataSource)
        For Each r As DataRow In ds.RunQuery("SELECT UID, NAME FROM TORTERIO_DOX.APPSPACES").Rows
            Dim space As New DOX.Framework.Core.ApplicationSpace With {.Id = r("UID"), .Name = r("NAME").ToString(), .UnityContainer = New Microsoft.Practices.Unity.UnityContainer}
            For Each t As DataRow In ds.RunQuery("SELECT TYPE_UID, TABLE_NAME FROM TORTERIO_DOX.TYPES WHERE APPSPACE_UID = @s", ds.GetNewParameter("@s", space.Id)).Rows
                space.ObjectTypes(t("TYPE_UID")) = New DOX.Framework.Core.ObjectType With {.TypeId = t("TYPE_UID"), .TableName = t("TABLE_NAME").ToString()}
            Next
            space.UnityContainer.RegisterInstance(Of TORTERIODataSource)(ds)
            space.UnityContainer.RegisterInstance(space)
            space.UnityContainer.RegisterInstance(New TORTERIO.Wpf.Controls.VTreeView.TreeData)
            space.UnityContainer.RegisterInstance(Of Microsoft.Practices.Prism.Events.IEventAggregator)(New Microsoft.Practices.Prism.Events.EventAggregator)
            DOX.Framework.Core.Infrastructure.AppSpaces(space.Id) = space
        Next
    End Sub

    ''' <summary>The WPF window in a method of its own: Mono, which has no WPF, compiles Main without it.</summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Function RunWpf(ds As TORTERIODataSource, rgId As Guid) As Integer
        Return New System.Windows.Application().Run(New ModernMain(ds, rgId))
    End Function

    ''' <summary>Creates the database "begehung" from the shipped scripts.</summary>
    Private Sub Setup()
        Dim ds As New TORTERIOSqlServerDS("127.0.0.1", "begehung")
        Dim cs As New SqlClient.SqlConnectionStringBuilder(ds.Connection.ConnectionString) With {.InitialCatalog = "master"}
        Using c As New SqlClient.SqlConnection(cs.ConnectionString), cmd As New SqlClient.SqlCommand("DROP DATABASE IF EXISTS begehung; CREATE DATABASE begehung", c)
            c.Open()
            cmd.ExecuteNonQuery()
        End Using
        For Each f In {"Database/TORTERIOPlugIn.sql", "PMRuntimeSchema.sql", "Database/BegehungCore.sql", "Database/BegehungExample.sql", "Database/BegehungExampleView.sql", "Database/spSplitString.sql"}
            ds.ExcecuteNonQuery(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, f)))
        Next
        ds.CloseConnection()
    End Sub
End Module
