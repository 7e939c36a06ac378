/*
 * Hosts one Windows Workflow Foundation runtime on a dedicated background thread and forwards its
 * lifecycle events to subscribers as a single WorkflowStateChanged event. Initialize builds the
 * runtime from configuration and adds optional services based on app settings. Start creates the
 * worker thread, which attaches handlers, registers a type provider, starts the runtime and then
 * blocks on an AutoResetEvent until Stop releases it. Each runtime event is logged and re-raised
 * with a WorkflowEventType tag. The Loaded handler also reloads event parameters on the workflow's
 * root activity through the static datasource that Initialize stores in WorkflowHelper.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Workflow.ComponentModel;
using System.Workflow.ComponentModel.Compiler;
using System.Workflow.Runtime;
using System.Workflow.Runtime.Hosting;
using System.Workflow.Runtime.Tracking;
using TORTERIO.PM.Runtime.My;
using log4net;
using TORTERIO.PM.BasicActivities;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace TORTERIO.PM.Runtime
{
	public class WFRuntimeHost
	{
		private WorkflowRuntime m_WFRuntime;

		private Thread m_WFRuntimeThread;

		/// <summary>
		/// Keeps the worker thread parked after StartRuntime; Stop sets it so the thread can exit.
		/// </summary>
		private AutoResetEvent m_WaitHandle;

		private bool m_IsInitialized;

		/// <summary>
		/// Guards StartThread so that a second Start on the same host does not subscribe each
		/// runtime event twice.
		/// </summary>
		private bool m_HandlersAttached;

		/// <summary>
		/// Backing delegate for WorkflowStateChanged; it is null while nobody is subscribed, which
		/// is why every raise uses ?.Invoke.
		/// </summary>
		private EventHandler<WFRuntimeHost.WorkflowStateEventArgs> WorkflowStateChangedEvent;

		private EventHandler StartUpErrorEvent;

		internal ILog Log;

		public event EventHandler<WFRuntimeHost.WorkflowStateEventArgs> WorkflowStateChanged
		{
			add
			{
				// Lock-free subscribe: combine against a snapshot and publish only if the field
				// still holds that snapshot. If another thread swapped it meanwhile,
				// CompareExchange returns the newer value and the loop retries with it.
				EventHandler<WFRuntimeHost.WorkflowStateEventArgs> eventHandler = WorkflowStateChangedEvent;
				EventHandler<WFRuntimeHost.WorkflowStateEventArgs> eventHandler2;
				do
				{
					eventHandler2 = eventHandler;
					EventHandler<WFRuntimeHost.WorkflowStateEventArgs> value2 = (EventHandler<WFRuntimeHost.WorkflowStateEventArgs>)Delegate.Combine(eventHandler2, value);
					eventHandler = Interlocked.CompareExchange<EventHandler<WFRuntimeHost.WorkflowStateEventArgs>>(ref WorkflowStateChangedEvent, value2, eventHandler2);
				}
				while ((object)eventHandler != (object)eventHandler2);
			}
			remove
			{
				// Same compare-and-retry loop as add, using Delegate.Remove; removing a handler
				// that was never added leaves the list unchanged.
				EventHandler<WFRuntimeHost.WorkflowStateEventArgs> eventHandler = WorkflowStateChangedEvent;
				EventHandler<WFRuntimeHost.WorkflowStateEventArgs> eventHandler2;
				do
				{
					eventHandler2 = eventHandler;
					EventHandler<WFRuntimeHost.WorkflowStateEventArgs> value2 = (EventHandler<WFRuntimeHost.WorkflowStateEventArgs>)Delegate.Remove(eventHandler2, value);
					eventHandler = Interlocked.CompareExchange(ref WorkflowStateChangedEvent, value2, eventHandler2);
				}
				while ((object)eventHandler != (object)eventHandler2);
			}
		}

		public event EventHandler StartUpError
		{
			add
			{
				EventHandler eventHandler = StartUpErrorEvent;
				EventHandler eventHandler2;
				do
				{
					eventHandler2 = eventHandler;
					EventHandler value2 = (EventHandler)Delegate.Combine(eventHandler2, value);
					eventHandler = Interlocked.CompareExchange(ref StartUpErrorEvent, value2, eventHandler2);
				}
				while ((object)eventHandler != (object)eventHandler2);
			}
			remove
			{
				EventHandler eventHandler = StartUpErrorEvent;
				EventHandler eventHandler2;
				do
				{
					eventHandler2 = eventHandler;
					EventHandler value2 = (EventHandler)Delegate.Remove(eventHandler2, value);
					eventHandler = Interlocked.CompareExchange(ref StartUpErrorEvent, value2, eventHandler2);
				}
				while ((object)eventHandler != (object)eventHandler2);
			}
		}

		public WFRuntimeHost()
		{
			m_IsInitialized = false;
			Log = LogManager.GetLogger(typeof(WFRuntimeHost));
		}

		/// <summary>
		/// Null until Initialize has run.
		/// </summary>
		public WorkflowRuntime WFRuntime => m_WFRuntime;

		public void Initialize()
		{
			try
			{
				// Builds the runtime from the configuration section named "WF".
				// DefaultConfigurationService must be registered there, or initialization fails
				// with ConfigurationErrorsException.
				m_WFRuntime = new WorkflowRuntime("WF");
				DefaultConfigurationService service = WFRuntime.GetService<DefaultConfigurationService>();
				if (service == null)
				{
					throw new ConfigurationErrorsException("Default Configuration Service is not configured.");
				}
				string connectionString = service.GetConnStr("WFS");
				// Stored in a static field so the Loaded handler can use the same datasource for
				// every workflow instance.
				WorkflowHelper.m_ds = service.GetOrCreateDatasource("FM");
				// Each optional service is added only if its key exists and its value converts to
				// true. A missing key skips it; a value that cannot convert makes
				// Conversions.ToBoolean throw, which the catch logs and rethrows.
				if (System.Linq.Enumerable.Contains(ConfigurationManager.AppSettings.AllKeys, "usePersistenceService") && Conversions.ToBoolean(ConfigurationManager.AppSettings["usePersistenceService"]))
				{
					// Persistence unloads idle workflows, uses a 2-hour instance ownership timeout
					// and polls for loadable instances every 10 seconds.
					SqlWorkflowPersistenceService sqlWorkflowPersistenceService = new SqlWorkflowPersistenceService(connectionString, unloadOnIdle: true, new TimeSpan(2, 0, 0), new TimeSpan(0, 0, 10));
					sqlWorkflowPersistenceService.EnableRetries = true;
					m_WFRuntime.AddService(sqlWorkflowPersistenceService);
				}
				if (System.Linq.Enumerable.Contains(ConfigurationManager.AppSettings.AllKeys, "useTrackingService") && Conversions.ToBoolean(ConfigurationManager.AppSettings["useTrackingService"]))
				{
					m_WFRuntime.AddService(new SqlTrackingService(connectionString));
				}
				if (System.Linq.Enumerable.Contains(ConfigurationManager.AppSettings.AllKeys, "useCommitWorkBatchService") && Conversions.ToBoolean(ConfigurationManager.AppSettings["useCommitWorkBatchService"]))
				{
					m_WFRuntime.AddService(new SharedConnectionWorkflowCommitWorkBatchService(connectionString));
				}
				if (System.Linq.Enumerable.Contains(ConfigurationManager.AppSettings.AllKeys, "useManualWorkflowSchedulerService") && Conversions.ToBoolean(ConfigurationManager.AppSettings["useManualWorkflowSchedulerService"]))
				{
					// The manual scheduler: the watcher runs each started workflow on its own thread.
					m_WFRuntime.AddService(new ManualWorkflowSchedulerService());
				}
				// Set only after every step succeeded, so a failed Initialize is repeated on the
				// next Start.
				m_IsInitialized = true;
			}
			catch (Exception ex)
			{
				Log.Error("Error while initializing WFRuntimeHost.", ex);
				// Any failure reaches the caller of Initialize, or of Start when Start triggers
				// it.
				throw ex;
			}
		}

		/// <summary>
		/// Returns before the runtime is running, because StartRuntime happens on the new thread.
		/// Errors there do not reach this caller; they surface through StartUpError.
		/// </summary>
		public void Start()
		{
			if (!m_IsInitialized)
			{
				Initialize();
			}
			// The handle is created before the thread starts, so StartThread never waits on a null
			// handle.
			m_WaitHandle = new AutoResetEvent(initialState: false);
			m_WFRuntimeThread = new Thread(StartThread);
			m_WFRuntimeThread.Start();
		}

		/// <summary>
		/// Requires a prior Start, since the wait handle and thread are created there. The runtime
		/// is stopped first, then the worker is released and given up to 10 seconds to exit.
		/// </summary>
		public void Stop()
		{
			m_WFRuntime.StopRuntime();
			m_WaitHandle.Set();
			m_WFRuntimeThread.Join(10000);
		}

		private void StartThread()
		{
			try
			{
				if (!m_HandlersAttached)
				{
					m_WFRuntime.WorkflowCompleted += new EventHandler<WorkflowCompletedEventArgs>(OnWorkflowCompleted);
					m_WFRuntime.WorkflowTerminated += new EventHandler<WorkflowTerminatedEventArgs>(OnWorkflowTerminated);
					m_WFRuntime.WorkflowIdled += new EventHandler<WorkflowEventArgs>(OnWorkflowIdled);
					m_WFRuntime.WorkflowPersisted += new EventHandler<WorkflowEventArgs>(OnWorkflowPersisted);
					m_WFRuntime.WorkflowLoaded += new EventHandler<WorkflowEventArgs>(OnWorkflowLoaded);
					m_WFRuntime.WorkflowResumed += new EventHandler<WorkflowEventArgs>(OnWorkflowResumed);
					m_WFRuntime.WorkflowStarted += new EventHandler<WorkflowEventArgs>(OnWorkflowStarted);
					m_WFRuntime.WorkflowUnloaded += new EventHandler<WorkflowEventArgs>(OnWorkflowUnloaded);
					m_WFRuntime.WorkflowAborted += new EventHandler<WorkflowEventArgs>(OnWorkflowAborted);
					m_WFRuntime.WorkflowCreated += new EventHandler<WorkflowEventArgs>(OnWorkflowCreated);
					m_WFRuntime.WorkflowSuspended += new EventHandler<WorkflowSuspendedEventArgs>(OnWorkflowSuspended);
					m_WFRuntime.ServicesExceptionNotHandled += new EventHandler<ServicesExceptionNotHandledEventArgs>(OnWorkflowServiceExceptionNotHandled);
					m_HandlersAttached = true;
				}
				// The type provider lets the runtime resolve types from the assembly that defines
				// BaseSequentialWorkflowActivity. Like the handlers, it is registered before
				// StartRuntime.
				TypeProvider typeProvider = new TypeProvider(null);
				typeProvider.AddAssembly(Assembly.GetAssembly(typeof(BaseSequentialWorkflowActivity)));
				m_WFRuntime.AddService(typeProvider);
				m_WFRuntime.StartRuntime();
				// Blocks this thread until Stop sets the handle.
				m_WaitHandle.WaitOne();
			}
			catch (Exception ex)
			{
				Log.Error("PM Runtime StartThread error.", ex);
				// Raised on the worker thread, not on the thread that called Start.
				StartUpErrorEvent?.Invoke(this, EventArgs.Empty);
			}
		}

		private void OnWorkflowCompleted(object sender, WorkflowCompletedEventArgs e)
		{
			// Timestamps use the pattern yyyyMMdd, HHmmss. Each handler logs, then forwards the
			// runtime's sender and original arguments wrapped with a type tag.
			Log.InfoFormat("{0} : Workflow {1}, ID: {2} has been completed.", DateAndTime.Now.ToString("yyyyMMdd, HHmmss"), e.WorkflowDefinition.Name, e.WorkflowInstance.InstanceId);
			WorkflowStateChangedEvent?.Invoke(sender, new WorkflowStateEventArgs(WorkflowEventType.Completed, e));
		}

		private void OnWorkflowTerminated(object sender, WorkflowTerminatedEventArgs e)
		{
			Log.InfoFormat("{0} : Workflow, ID: {1} has been terminated. Exception: {2}", DateAndTime.Now.ToString("yyyyMMdd, HHmmss"), e.WorkflowInstance.InstanceId, e.Exception.ToString());
			WorkflowStateChangedEvent?.Invoke(sender, new WorkflowStateEventArgs(WorkflowEventType.Terminated, e));
		}

		private void OnWorkflowIdled(object sender, WorkflowEventArgs e)
		{
			Log.InfoFormat("{0} : Workflow, ID: {1} idled.", DateAndTime.Now.ToString("yyyyMMdd, HHmmss"), e.WorkflowInstance.InstanceId);
			WorkflowStateChangedEvent?.Invoke(sender, new WorkflowStateEventArgs(WorkflowEventType.Idled, e));
		}

		private void OnWorkflowPersisted(object sender, WorkflowEventArgs e)
		{
			Log.InfoFormat("{0} : Workflow, ID: {1} persisted.", DateAndTime.Now.ToString("yyyyMMdd, HHmmss"), e.WorkflowInstance.InstanceId);
			WorkflowStateChangedEvent?.Invoke(sender, new WorkflowStateEventArgs(WorkflowEventType.Persisted, e));
		}

		private void OnWorkflowLoaded(object sender, WorkflowEventArgs e)
		{
			WorkflowInstance workflowInstance = e.WorkflowInstance;
			// Locks on the instance object, so this handler's work for one instance is serialized
			// with any other code that locks the same instance.
			Monitor.Enter(workflowInstance);
			try
			{
				Log.InfoFormat("{0} : Workflow, ID: {1} loaded.", DateAndTime.Now.ToString("yyyyMMdd, HHmmss"), e.WorkflowInstance.InstanceId);
				// Subscribers are notified before the event parameters are reloaded.
				WorkflowStateChangedEvent?.Invoke(sender, new WorkflowStateEventArgs(WorkflowEventType.Loaded, e));
				try
				{
					// Reaches the instance's root activity through a non-public method and then a
					// non-public property, both found by reflection. The root must be a
					// BaseSequentialWorkflowActivity, or the cast throws.
					object workflowResource = e.WorkflowInstance.GetType().GetMethod("GetWorkflowResourceUNSAFE", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(e.WorkflowInstance, null);
					object rootActivity = workflowResource.GetType().GetProperty("RootActivity", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(workflowResource, null);
					WorkflowHelper.ReloadEventParam(WorkflowHelper.m_ds, (BaseSequentialWorkflowActivity)rootActivity);
				}
				catch (Exception ex)
				{
					// Reload failures are only logged, so the load itself carries on.
					Log.Error(string.Format("{0} : Workflow, ID: {1} failed running.", DateAndTime.Now.ToString("yyyyMMdd, HHmmss"), e.WorkflowInstance.InstanceId), ex);
				}
			}
			finally
			{
				Monitor.Exit(workflowInstance);
			}
		}

		private void OnWorkflowResumed(object sender, WorkflowEventArgs e)
		{
			Log.InfoFormat("{0} : Workflow, ID: {1} resumed.", DateAndTime.Now.ToString("yyyyMMdd, HHmmss"), e.WorkflowInstance.InstanceId);
			WorkflowStateChangedEvent?.Invoke(sender, new WorkflowStateEventArgs(WorkflowEventType.Resumed, e));
		}

		private void OnWorkflowStarted(object sender, WorkflowEventArgs e)
		{
			Log.InfoFormat("{0} : Workflow, ID: {1} started.", DateAndTime.Now.ToString("yyyyMMdd, HHmmss"), e.WorkflowInstance.InstanceId);
			WorkflowStateChangedEvent?.Invoke(sender, new WorkflowStateEventArgs(WorkflowEventType.Started, e));
		}

		private void OnWorkflowUnloaded(object sender, WorkflowEventArgs e)
		{
			Log.InfoFormat("{0} : Workflow, ID: {1} unloaded.", DateAndTime.Now.ToString("yyyyMMdd, HHmmss"), e.WorkflowInstance.InstanceId);
			WorkflowStateChangedEvent?.Invoke(sender, new WorkflowStateEventArgs(WorkflowEventType.Unloaded, e));
		}

		private void OnWorkflowAborted(object sender, WorkflowEventArgs e)
		{
			Log.InfoFormat("{0} : Workflow, ID: {1} aborted.", DateAndTime.Now.ToString("yyyyMMdd, HHmmss"), e.WorkflowInstance.InstanceId);
			WorkflowStateChangedEvent?.Invoke(sender, new WorkflowStateEventArgs(WorkflowEventType.Aborted, e));
		}

		private void OnWorkflowCreated(object sender, WorkflowEventArgs e)
		{
			Log.InfoFormat("{0} : Workflow, ID: {1} created.", DateAndTime.Now.ToString("yyyyMMdd, HHmmss"), e.WorkflowInstance.InstanceId);
			WorkflowStateChangedEvent?.Invoke(sender, new WorkflowStateEventArgs(WorkflowEventType.Created, e));
		}

		private void OnWorkflowSuspended(object sender, WorkflowSuspendedEventArgs e)
		{
			Log.InfoFormat("{0} : Workflow, ID: {1} suspended. Error reason: {2}", DateAndTime.Now.ToString("yyyyMMdd, HHmmss"), e.WorkflowInstance.InstanceId, e.Error);
			WorkflowStateChangedEvent?.Invoke(sender, new WorkflowStateEventArgs(WorkflowEventType.Suspended, e));
		}

		private void OnWorkflowServiceExceptionNotHandled(object sender, ServicesExceptionNotHandledEventArgs e)
		{
			// Only logged; no WorkflowStateChanged event is raised, and WorkflowEventType has no
			// value for this case.
			Log.Error("ServiceExceptionNotHandled. Workflow [" + e.WorkflowInstanceId.ToString() + "]", e.Exception);
		}

		/// <summary>
		/// Carries the runtime's original arguments, typed as the base WorkflowEventArgs.
		/// Subscribers cast them according to EventType: Completed carries
		/// WorkflowCompletedEventArgs, Terminated WorkflowTerminatedEventArgs and Suspended
		/// WorkflowSuspendedEventArgs.
		/// </summary>
		public class WorkflowStateEventArgs : EventArgs
		{
			public WorkflowEventType EventType;

			public WorkflowEventArgs EventArgs;

			public WorkflowStateEventArgs(WorkflowEventType Type, WorkflowEventArgs Args)
			{
				EventType = Type;
				EventArgs = Args;
			}
		}

		/// <summary>
		/// One value for each runtime event that the host forwards.
		/// </summary>
		public enum WorkflowEventType
		{
			Completed,
			Terminated,
			Idled,
			Persisted,
			Loaded,
			Resumed,
			Started,
			Unloaded,
			Aborted,
			Created,
			Suspended
		}
	}
}
