Imports System.Configuration
Imports TORTERIO.PM.Runtime
Imports TORTERIO.PM.Runtime.ServerInterface

''' <summary>
''' The service's part of the PM runtime: hosts the workflow runtime (WFRuntimeHost, built from the "WF"
''' section of App.config) and hands it, with an "FM" data source of its own (the runtime's is used on the runtime's
''' threads when a workflow is loaded again), to the SqlWFWatcher that polls the database (appSettings
''' WorkflowDefinitionPath, PollingIntervall in ms).
''' </summary>
Public Class PMService
    Private m_Host As WFRuntimeHost
    Private m_Watcher As SqlWFWatcher

    Public ReadOnly Property Host As WFRuntimeHost
        Get
            Return m_Host
        End Get
    End Property

    Public Sub Start()
        log4net.Config.XmlConfigurator.Configure()
        m_Host = New WFRuntimeHost()
        m_Host.Initialize()
        m_Host.Start()
        Dim ds = New DefaultConfigurationService().GetOrCreateDatasource("FM")
        Dim definitionPath = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigurationManager.AppSettings("WorkflowDefinitionPath"))
        m_Watcher = New SqlWFWatcher(ds, m_Host.WFRuntime, definitionPath, CDbl(ConfigurationManager.AppSettings("PollingIntervall")))
        m_Watcher.Start()
    End Sub

    Public Sub [Stop]()
        m_Watcher.Stop()
        m_Host.Stop()
    End Sub

    Public Shared Sub Main()
        Dim service As New PMService()
        service.Start()
        Console.WriteLine("PM runtime running; Enter stops it.")
        Console.ReadLine()
        service.Stop()
    End Sub
End Class
