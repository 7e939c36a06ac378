Imports System.Collections.Concurrent
Imports System.Configuration
Imports System.Data.Common
Imports System.Data.SqlClient
Imports PMRuntimeService
Imports TORTERIO.PM.Runtime
Imports TORTERIO.XMLStructure

''' <summary>
''' Creates the PM tables from the shipped schema script on the SQL Server stand-in (connection "FM" of the
''' example's App.config) and runs the example service; records the host's workflow state events.
''' </summary>
Public Class PMServiceFixture
    Implements IDisposable

    Public ReadOnly Service As New PMService()
    Public ReadOnly Ds As TORTERIODataSource
    Public ReadOnly StateEvents As New ConcurrentQueue(Of WFRuntimeHost.WorkflowStateEventArgs)

    Public Sub New()
        Dim cs As New SqlConnectionStringBuilder(ConfigurationManager.ConnectionStrings("FM").ConnectionString)
        Dim master As New TORTERIOSqlServerDS(cs.DataSource, "master", cs.UserID, cs.Password)
        Try
            master.ExcecuteNonQuery("CREATE DATABASE " & cs.InitialCatalog)
        Catch ex As DbException
            ' there already
        End Try
        master.CloseConnection()
        Ds = New DefaultConfigurationService().GetOrCreateDatasource("FM")
        Ds.ExcecuteNonQuery("DROP TABLE IF EXISTS PM_EventDefinitions, PM_Events, PM_Schedules")
        Ds.ExcecuteNonQuery(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PMRuntimeSchema.sql")))
        Service.Start()
        AddHandler Service.Host.WorkflowStateChanged, Sub(s, e) StateEvents.Enqueue(e)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Service.Stop()
        Ds.CloseConnection()
    End Sub
End Class
