Imports Xunit
Imports System.Data.SqlClient
Imports Begehung.Core
Imports TORTERIO.PlugInLib
Imports TORTERIO.XMLStructure

''' <summary>
''' A fresh database on the SQL Server stand-in (127.0.0.1, or STANDIN_SQLSERVER) from the shipped scripts
''' (002's BGH/DOX/FM tables and example data, 013's security, 014's PM events), joined up as the start joins it: data
''' source, plug-in manager with the LROOE security provider of user 1. Two properties, three rounds.
''' </summary>
Public Class BghDatabase
    Implements IDisposable
    Public Shared ReadOnly Server As String = If(Environment.GetEnvironmentVariable("STANDIN_SQLSERVER"), "127.0.0.1")
    Public ReadOnly Ds As TORTERIODataSource
    Public ReadOnly Rg(2) As Guid

    Public Sub New()
        Using c As New SqlConnection($"Data Source={Server};Initial Catalog=master;User ID=sa;Password=x")
            c.Open()
            Exec(c, "DROP DATABASE IF EXISTS bgh_test")
            Exec(c, "CREATE DATABASE bgh_test")
        End Using
        Ds = New TORTERIOSqlServerDS(Server, "bgh_test", "sa", "x")
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        For Each f In {"Database/TORTERIOPlugIn.sql", "PMRuntimeSchema.sql", "Database/BegehungCore.sql", "Database/BegehungExample.sql", "Database/BegehungExampleView.sql", "Database/spSplitString.sql"}
            Ds.ExcecuteNonQuery(IO.File.ReadAllText(IO.Path.Combine(dir, f)))
        Next
        DBLayer.DataSource = Ds
        TORTERIO.LogHandler.DisableMessageBoxes = True
        Dim cfg = IO.Path.Combine(IO.Path.GetTempPath(), "bgh_test_config")
        IO.Directory.CreateDirectory(cfg)
        TORTERIO.PropertyService.InitializeService(cfg, cfg, "RKVView")
        Dim sec As New TORTERIOPlugIn.LROOESecurityProvider(Ds, "begeher")
        sec.Initialize()
        Dim mgr As New PlugInManager(sec)
        XMLProject.ActiveProject = New XMLProject With {.DefaultDataSource = Ds}
        For i = 0 To 2
            Rg(i) = New Guid("a0000000-0000-0000-0000-00000000000" & (i + 1))
        Next
    End Sub

    Private Shared Sub Exec(c As SqlConnection, sql As String)
        Using cmd As New SqlCommand(sql, c)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function Scalar(sql As String, ParamArray p As Object()) As Object
        Return Ds.GetValue(sql, p.Select(Function(v, i) Ds.GetNewParameter("@p" & i, v)).ToArray())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Ds.CloseConnection()
    End Sub
End Class

<CollectionDefinition("bgh")>
Public Class BghCollection
    Implements ICollectionFixture(Of BghDatabase)
End Class
