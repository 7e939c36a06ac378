// Stands in for System.Workflow.Runtime (WF3): the workflow runtime with its services, events and
// instances. An instance runs the leaf activities of its root activity in order on the scheduler's thread;
// a DelayActivity idles it on a timer. Start, Abort, Suspend, Resume and Terminate act between activities.
// With a SqlWorkflowPersistenceService that unloads on idle, an instance idling in a delay is saved and dropped
// from memory (Persisted, Unloaded); GetWorkflow builds it again from the saved state (Loaded), as the service
// does when the delay is due.
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Configuration;
using System.IO;
using System.Reflection;
using System.Runtime.Serialization.Formatters.Binary;
using System.Threading;
using System.Workflow.ComponentModel;
using System.Workflow.Runtime.Configuration;
using System.Workflow.Runtime.Hosting;
using System.Xml;
using System.Xml.Linq;

namespace System.Workflow.Runtime
{
    public class WorkflowRuntime : IServiceProvider
    {
        private readonly List<object> m_Services = new List<object>();
        private readonly Dictionary<Guid, WorkflowInstance> m_Instances = new Dictionary<Guid, WorkflowInstance>();
        private bool m_IsStarted;

        // Builds the runtime from a WorkflowRuntimeSection: each service element names a type, its other
        // attributes are handed to the service's constructor as parameters.
        public WorkflowRuntime(string configSectionName)
        {
            WorkflowRuntimeSection section = ConfigurationManager.GetSection(configSectionName) as WorkflowRuntimeSection;
            if (section == null) throw new ArgumentException("No workflow runtime section '" + configSectionName + "' in the configuration.", "configSectionName");
            foreach (WorkflowRuntimeServiceElement element in section.Services)
                AddService(CreateService(Type.GetType(element.Type, true), element.Parameters));
        }

        private object CreateService(Type type, NameValueCollection parameters)
        {
            ConstructorInfo c = type.GetConstructor(new Type[] { typeof(WorkflowRuntime), typeof(NameValueCollection) });
            if (c != null) return c.Invoke(new object[] { this, parameters });
            c = type.GetConstructor(new Type[] { typeof(NameValueCollection) });
            if (c != null) return c.Invoke(new object[] { parameters });
            c = type.GetConstructor(new Type[] { typeof(WorkflowRuntime) });
            if (c != null) return c.Invoke(new object[] { this });
            return Activator.CreateInstance(type);
        }

        public void AddService(object service)
        {
            if (service == null) throw new ArgumentNullException("service");
            lock (m_Services)
            {
                if (m_IsStarted) throw new InvalidOperationException("Services cannot be added while the workflow runtime is started.");
                if (m_Services.Contains(service)) throw new InvalidOperationException("The service is already added.");
                m_Services.Add(service);
            }
        }

        public object GetService(Type serviceType)
        {
            lock (m_Services)
            {
                foreach (object s in m_Services) if (serviceType.IsInstanceOfType(s)) return s;
            }
            return null;
        }

        public T GetService<T>() { return (T)GetService(typeof(T)); }

        public void StartRuntime()
        {
            lock (m_Services)
            {
                if (m_IsStarted) return;
                if (GetService(typeof(WorkflowSchedulerService)) == null) m_Services.Add(new DefaultWorkflowSchedulerService());
                m_IsStarted = true;
            }
        }

        // Stops scheduling; instances still in memory are dropped.
        public void StopRuntime()
        {
            List<WorkflowInstance> left;
            lock (m_Services) { m_IsStarted = false; }
            lock (m_Instances) { left = new List<WorkflowInstance>(m_Instances.Values); m_Instances.Clear(); }
            foreach (WorkflowInstance i in left) i.Halt();
        }

        public WorkflowInstance CreateWorkflow(Type workflowType, Dictionary<string, object> namedArgumentValues)
        {
            if (workflowType == null) throw new ArgumentNullException("workflowType");
            if (!typeof(Activity).IsAssignableFrom(workflowType)) throw new ArgumentException(workflowType.FullName + " is not an activity type.", "workflowType");
            return Create((Activity)Activator.CreateInstance(workflowType), null, namedArgumentValues);
        }

        // The rules definition is accepted and not used: the stand-in has no rule conditions.
        public WorkflowInstance CreateWorkflow(XmlReader workflowDefinitionReader, XmlReader rulesReader, Dictionary<string, object> namedArgumentValues)
        {
            if (workflowDefinitionReader == null) throw new ArgumentNullException("workflowDefinitionReader");
            XElement xoml = XElement.Load(workflowDefinitionReader);
            return Create(XomlLoader.Load(xoml, GetService<ComponentModel.Compiler.TypeProvider>()), xoml.ToString(), namedArgumentValues);
        }

        private WorkflowInstance Create(Activity root, string xoml, Dictionary<string, object> args)
        {
            if (!m_IsStarted) throw new InvalidOperationException("The workflow runtime is not started.");
            if (args != null)
            {
                foreach (KeyValuePair<string, object> a in args)
                {
                    PropertyInfo p = root.GetType().GetProperty(a.Key, BindingFlags.Public | BindingFlags.Instance);
                    if (p == null || !p.CanWrite) throw new ArgumentException("The workflow " + root.GetType().Name + " has no public property " + a.Key + ".");
                    p.SetValue(root, a.Value, null);
                }
            }
            WorkflowInstance instance = new WorkflowInstance(this, root, xoml, Guid.NewGuid());
            lock (m_Instances) { m_Instances.Add(instance.InstanceId, instance); }
            Raise(WorkflowCreated, new WorkflowEventArgs(instance));
            return instance;
        }

        // An instance not in memory is loaded from the persistence service's store; nothing when it is in neither.
        // Loaded is raised under the instance's lock, before the instance goes on.
        public WorkflowInstance GetWorkflow(Guid instanceId)
        {
            WorkflowInstance instance;
            byte[] state;
            lock (m_Instances)
            {
                SqlWorkflowPersistenceService store = GetService<SqlWorkflowPersistenceService>();
                if (m_Instances.TryGetValue(instanceId, out instance) || store == null || (state = store.Take(instanceId)) == null) return instance;
                instance = WorkflowInstance.Load(this, instanceId, state);
                m_Instances.Add(instanceId, instance);
                Monitor.Enter(instance);
            }
            try
            {
                instance.WaitForDelay();
                Raise(WorkflowLoaded, new WorkflowEventArgs(instance));
            }
            finally { Monitor.Exit(instance); }
            return instance;
        }

        internal void Remove(WorkflowInstance instance)
        {
            lock (m_Instances) { m_Instances.Remove(instance.InstanceId); }
        }

        internal void Schedule(WorkflowInstance instance)
        {
            if (!m_IsStarted) return;
            GetService<WorkflowSchedulerService>().Schedule(instance);
        }

        internal void Raise<T>(EventHandler<T> handler, T e) where T : EventArgs
        {
            if (handler == null) return;
            try { handler(this, e); }
            catch (Exception ex)
            {
                EventHandler<ServicesExceptionNotHandledEventArgs> h = ServicesExceptionNotHandled;
                if (h != null) h(this, new ServicesExceptionNotHandledEventArgs(ex, e is WorkflowEventArgs ? ((WorkflowEventArgs)(object)e).WorkflowInstance.InstanceId : Guid.Empty));
            }
        }

        public event EventHandler<WorkflowCompletedEventArgs> WorkflowCompleted;
        public event EventHandler<WorkflowTerminatedEventArgs> WorkflowTerminated;
        public event EventHandler<WorkflowEventArgs> WorkflowIdled;
        public event EventHandler<WorkflowEventArgs> WorkflowPersisted;
        public event EventHandler<WorkflowEventArgs> WorkflowLoaded;
        public event EventHandler<WorkflowEventArgs> WorkflowResumed;
        public event EventHandler<WorkflowEventArgs> WorkflowStarted;
        public event EventHandler<WorkflowEventArgs> WorkflowUnloaded;
        public event EventHandler<WorkflowEventArgs> WorkflowAborted;
        public event EventHandler<WorkflowEventArgs> WorkflowCreated;
        public event EventHandler<WorkflowSuspendedEventArgs> WorkflowSuspended;
        public event EventHandler<ServicesExceptionNotHandledEventArgs> ServicesExceptionNotHandled;

        internal void OnCompleted(WorkflowInstance i, Activity root) { Raise(WorkflowCompleted, new WorkflowCompletedEventArgs(i, root)); }
        internal void OnTerminated(WorkflowInstance i, Exception ex) { Raise(WorkflowTerminated, new WorkflowTerminatedEventArgs(i, ex)); }
        internal void OnIdled(WorkflowInstance i)
        {
            Raise(WorkflowIdled, new WorkflowEventArgs(i));
            SqlWorkflowPersistenceService store = GetService<SqlWorkflowPersistenceService>();
            if (store == null || !store.UnloadOnIdle) return;
            byte[] state;
            DateTime due;
            try { state = i.Unload(out due); }
            catch (Exception ex)
            {
                Raise(ServicesExceptionNotHandled, new ServicesExceptionNotHandledEventArgs(ex, i.InstanceId));
                return;
            }
            if (state == null) return;
            lock (m_Instances)
            {
                m_Instances.Remove(i.InstanceId);
                store.Save(this, i.InstanceId, state, due);
            }
            Raise(WorkflowPersisted, new WorkflowEventArgs(i));
            Raise(WorkflowUnloaded, new WorkflowEventArgs(i));
        }
        internal void OnResumed(WorkflowInstance i) { Raise(WorkflowResumed, new WorkflowEventArgs(i)); }
        internal void OnStarted(WorkflowInstance i) { Raise(WorkflowStarted, new WorkflowEventArgs(i)); }
        internal void OnAborted(WorkflowInstance i) { Raise(WorkflowAborted, new WorkflowEventArgs(i)); }
        internal void OnSuspended(WorkflowInstance i, string error) { Raise(WorkflowSuspended, new WorkflowSuspendedEventArgs(i, error)); }
    }

    public sealed class WorkflowInstance
    {
        private enum State { Created, Running, Suspended, Completed, Terminated, Aborted, Unloaded }

        private readonly WorkflowRuntime m_Runtime;
        private readonly Activity m_Root;
        private readonly string m_Xoml;
        private readonly List<Activity> m_Steps = new List<Activity>();
        private readonly Guid m_InstanceId;
        private State m_State = State.Created;
        private int m_Next;
        private bool m_Busy, m_Idle, m_DelayElapsed;
        private DateTime m_Due;
        private Timer m_Timer;

        // xoml: the markup the root was built from, or null when it was built from its type.
        internal WorkflowInstance(WorkflowRuntime runtime, Activity root, string xoml, Guid instanceId)
        {
            m_Runtime = runtime;
            m_Root = root;
            m_Xoml = xoml;
            m_InstanceId = instanceId;
            Flatten(root);
        }

        // What an unloaded instance keeps: its definition, the root's public properties, the next activity and
        // when the delay it idles in is due.
        [Serializable]
        private sealed class SavedState
        {
            public string TypeName, Xoml;
            public Dictionary<string, object> Properties = new Dictionary<string, object>();
            public int Next;
            public DateTime Due;
        }

        // Saves an instance that idles in a delay and closes this copy of it; null when it no longer idles.
        internal byte[] Unload(out DateTime due)
        {
            lock (this)
            {
                due = m_Due;
                if (m_State != State.Running || !m_Idle) return null;
                SavedState s = new SavedState { TypeName = m_Root.GetType().AssemblyQualifiedName, Xoml = m_Xoml, Next = m_Next, Due = m_Due };
                foreach (PropertyInfo p in m_Root.GetType().GetProperties(BindingFlags.Public | BindingFlags.Instance))
                    if (p.CanRead && p.CanWrite && p.GetIndexParameters().Length == 0) s.Properties[p.Name] = p.GetValue(m_Root, null);
                MemoryStream stream = new MemoryStream();
                new BinaryFormatter().Serialize(stream, s);
                StopTimer();
                m_State = State.Unloaded;
                return stream.ToArray();
            }
        }

        // Builds the instance again from its saved state, idling in its delay (WaitForDelay sets the timer).
        internal static WorkflowInstance Load(WorkflowRuntime runtime, Guid instanceId, byte[] state)
        {
            SavedState s = (SavedState)new BinaryFormatter().Deserialize(new MemoryStream(state));
            Activity root = s.Xoml != null ? XomlLoader.Load(XElement.Parse(s.Xoml), runtime.GetService<ComponentModel.Compiler.TypeProvider>()) : (Activity)Activator.CreateInstance(Type.GetType(s.TypeName, true));
            foreach (KeyValuePair<string, object> p in s.Properties) root.GetType().GetProperty(p.Key).SetValue(root, p.Value, null);
            WorkflowInstance instance = new WorkflowInstance(runtime, root, s.Xoml, instanceId);
            instance.m_State = State.Running;
            instance.m_Next = s.Next;
            instance.m_Due = s.Due;
            instance.m_Idle = true;
            return instance;
        }

        internal void WaitForDelay()
        {
            lock (this) { m_Timer = new Timer(OnDelayElapsed, null, m_Due > DateTime.UtcNow ? m_Due - DateTime.UtcNow : TimeSpan.Zero, TimeSpan.FromMilliseconds(-1)); }
        }

        // The instance is its own workflow resource here; WFRuntimeHost reads its root activity by reflection.
        internal WorkflowInstance GetWorkflowResourceUNSAFE() { return this; }

        private Activity RootActivity { get { return m_Root; } }

        private void Flatten(Activity a)
        {
            CompositeActivity c = a as CompositeActivity;
            if (c == null) { m_Steps.Add(a); return; }
            foreach (Activity child in c.Activities) Flatten(child);
        }

        public Guid InstanceId { get { return m_InstanceId; } }

        public void Start()
        {
            lock (this)
            {
                if (m_State != State.Created) throw new InvalidOperationException("The workflow instance is already started.");
                m_State = State.Running;
            }
            m_Runtime.OnStarted(this);
            m_Runtime.Schedule(this);
        }

        // Halts the instance at the next activity; it stays known to the runtime until terminated.
        public void Abort()
        {
            lock (this)
            {
                if (IsClosed) throw new InvalidOperationException("The workflow instance is closed.");
                m_State = State.Aborted;
                StopTimer();
            }
            m_Runtime.OnAborted(this);
        }

        public void Terminate(string error)
        {
            lock (this)
            {
                if (m_State == State.Completed || m_State == State.Terminated) throw new InvalidOperationException("The workflow instance is closed.");
                m_State = State.Terminated;
                StopTimer();
            }
            m_Runtime.Remove(this);
            m_Runtime.OnTerminated(this, new WorkflowTerminatedException(error));
        }

        public void Suspend(string error)
        {
            lock (this)
            {
                if (IsClosed) throw new InvalidOperationException("The workflow instance is closed.");
                if (m_State == State.Suspended) return;
                m_State = State.Suspended;
            }
            m_Runtime.OnSuspended(this, error);
        }

        public void Resume()
        {
            lock (this)
            {
                if (m_State != State.Suspended) return;
                m_State = State.Running;
            }
            m_Runtime.OnResumed(this);
            m_Runtime.Schedule(this);
        }

        private bool IsClosed { get { return m_State == State.Completed || m_State == State.Terminated || m_State == State.Aborted || m_State == State.Unloaded; } }

        private void StopTimer()
        {
            if (m_Timer != null) { m_Timer.Dispose(); m_Timer = null; }
        }

        internal void Halt()
        {
            lock (this) { if (!IsClosed) m_State = State.Aborted; StopTimer(); }
        }

        // Runs activities until the instance completes, idles, fails or is no longer running.
        internal void Run()
        {
            lock (this)
            {
                if (m_Busy) return;
                m_Busy = true;
            }
            while (RunStep()) { }
        }

        private bool RunStep()
        {
            Activity step = null;
            bool idled = false;
            lock (this)
            {
                if (m_State != State.Running || m_Idle) { m_Busy = false; return false; }
                if (m_Next >= m_Steps.Count)
                {
                    m_State = State.Completed;
                    m_Busy = false;
                }
                else
                {
                    step = m_Steps[m_Next];
                    Activities.DelayActivity delay = step as Activities.DelayActivity;
                    if (delay != null)
                    {
                        if (m_DelayElapsed)
                        {
                            m_DelayElapsed = false;
                            m_Next++;
                            return true;
                        }
                        m_Idle = idled = true;
                        m_Busy = false;
                        m_Due = DateTime.UtcNow + delay.TimeoutDuration;
                        WaitForDelay();
                    }
                }
            }
            if (step == null)
            {
                m_Runtime.Remove(this);
                m_Runtime.OnCompleted(this, m_Root);
                return false;
            }
            if (idled)
            {
                m_Runtime.OnIdled(this);
                return false;
            }
            try
            {
                step.Run();
            }
            catch (Exception ex)
            {
                lock (this)
                {
                    m_Busy = false;
                    if (IsClosed) return false;
                    m_State = State.Terminated;
                }
                m_Runtime.Remove(this);
                m_Runtime.OnTerminated(this, ex);
                return false;
            }
            lock (this) { m_Next++; }
            return true;
        }

        private void OnDelayElapsed(object state)
        {
            lock (this)
            {
                if (m_Timer == null) return;
                StopTimer();
                m_Idle = false;
                m_DelayElapsed = true;
            }
            m_Runtime.Schedule(this);
        }
    }

    public class WorkflowEventArgs : EventArgs
    {
        private readonly WorkflowInstance m_Instance;
        internal WorkflowEventArgs(WorkflowInstance instance) { m_Instance = instance; }
        public WorkflowInstance WorkflowInstance { get { return m_Instance; } }
    }

    public class WorkflowCompletedEventArgs : WorkflowEventArgs
    {
        private readonly Activity m_Definition;
        internal WorkflowCompletedEventArgs(WorkflowInstance instance, Activity definition) : base(instance) { m_Definition = definition; }
        public Activity WorkflowDefinition { get { return m_Definition; } }
    }

    public class WorkflowTerminatedEventArgs : WorkflowEventArgs
    {
        private readonly Exception m_Exception;
        internal WorkflowTerminatedEventArgs(WorkflowInstance instance, Exception exception) : base(instance) { m_Exception = exception; }
        public Exception Exception { get { return m_Exception; } }
    }

    public class WorkflowSuspendedEventArgs : WorkflowEventArgs
    {
        private readonly string m_Error;
        internal WorkflowSuspendedEventArgs(WorkflowInstance instance, string error) : base(instance) { m_Error = error; }
        public string Error { get { return m_Error; } }
    }

    public class ServicesExceptionNotHandledEventArgs : EventArgs
    {
        internal ServicesExceptionNotHandledEventArgs(Exception exception, Guid instanceId) { Exception = exception; WorkflowInstanceId = instanceId; }
        public Exception Exception { get; private set; }
        public Guid WorkflowInstanceId { get; private set; }
    }

    public class WorkflowTerminatedException : Exception
    {
        public WorkflowTerminatedException(string message) : base(message) { }
    }
}

namespace System.Workflow.Runtime.Configuration
{
    public class WorkflowRuntimeSection : ConfigurationSection
    {
        [ConfigurationProperty("Name", DefaultValue = "")]
        public string Name { get { return (string)base["Name"]; } }

        [ConfigurationProperty("Services")]
        public WorkflowRuntimeServiceElementCollection Services { get { return (WorkflowRuntimeServiceElementCollection)base["Services"]; } }
    }

    public class WorkflowRuntimeServiceElementCollection : ConfigurationElementCollection
    {
        protected override ConfigurationElement CreateNewElement() { return new WorkflowRuntimeServiceElement(); }
        protected override object GetElementKey(ConfigurationElement element) { return ((WorkflowRuntimeServiceElement)element).Type; }
    }

    public class WorkflowRuntimeServiceElement : ConfigurationElement
    {
        private readonly NameValueCollection m_Parameters = new NameValueCollection();

        [ConfigurationProperty("type", IsKey = true, IsRequired = true)]
        public string Type { get { return (string)base["type"]; } }

        public NameValueCollection Parameters { get { return m_Parameters; } }

        protected override bool OnDeserializeUnrecognizedAttribute(string name, string value)
        {
            m_Parameters.Add(name, value);
            return true;
        }
    }
}

namespace System.Workflow.Runtime.Hosting
{
    public abstract class WorkflowSchedulerService
    {
        internal abstract void Schedule(WorkflowInstance instance);
    }

    // Runs instances on pool threads, at most MaxSimultaneousWorkflows at a time.
    public class DefaultWorkflowSchedulerService : WorkflowSchedulerService
    {
        private readonly SemaphoreSlim m_Slots;

        public DefaultWorkflowSchedulerService() : this(Environment.ProcessorCount * 4) { }

        public DefaultWorkflowSchedulerService(int maxSimultaneousWorkflows)
        {
            if (maxSimultaneousWorkflows < 1) throw new ArgumentOutOfRangeException("maxSimultaneousWorkflows");
            MaxSimultaneousWorkflows = maxSimultaneousWorkflows;
            m_Slots = new SemaphoreSlim(maxSimultaneousWorkflows);
        }

        public int MaxSimultaneousWorkflows { get; private set; }

        internal override void Schedule(WorkflowInstance instance)
        {
            ThreadPool.QueueUserWorkItem(delegate
            {
                m_Slots.Wait();
                try { instance.Run(); }
                finally { m_Slots.Release(); }
            });
        }
    }

    // Queues instances; the host runs one on its own thread with RunWorkflow (until it idles or ends).
    public class ManualWorkflowSchedulerService : WorkflowSchedulerService
    {
        private readonly Dictionary<Guid, WorkflowInstance> m_Queued = new Dictionary<Guid, WorkflowInstance>();

        internal override void Schedule(WorkflowInstance instance)
        {
            lock (m_Queued) { m_Queued[instance.InstanceId] = instance; }
        }

        public bool RunWorkflow(Guid workflowInstanceId)
        {
            WorkflowInstance instance;
            lock (m_Queued)
            {
                if (!m_Queued.TryGetValue(workflowInstanceId, out instance)) return false;
                m_Queued.Remove(workflowInstanceId);
            }
            instance.Run();
            return true;
        }
    }

    // Keeps the saved state of unloaded instances in memory (WF3's SQL schema is not here, so the connection
    // string, ownership duration and loading interval go unused) and loads an instance through the runtime
    // when the delay it idles in is due.
    public class SqlWorkflowPersistenceService
    {
        private readonly Dictionary<Guid, KeyValuePair<byte[], Timer>> m_Store = new Dictionary<Guid, KeyValuePair<byte[], Timer>>();

        public SqlWorkflowPersistenceService(string connectionString, bool unloadOnIdle, TimeSpan instanceOwnershipDuration, TimeSpan loadingInterval) { UnloadOnIdle = unloadOnIdle; }
        public bool EnableRetries { get; set; }
        internal bool UnloadOnIdle { get; private set; }

        internal void Save(WorkflowRuntime runtime, Guid instanceId, byte[] state, DateTime due)
        {
            lock (m_Store)
            {
                Timer timer = new Timer(delegate { runtime.GetWorkflow(instanceId); }, null, due > DateTime.UtcNow ? due - DateTime.UtcNow : TimeSpan.Zero, TimeSpan.FromMilliseconds(-1));
                m_Store[instanceId] = new KeyValuePair<byte[], Timer>(state, timer);
            }
        }

        // Removes and hands out the saved state; null when the store has none for this instance.
        internal byte[] Take(Guid instanceId)
        {
            KeyValuePair<byte[], Timer> saved;
            lock (m_Store)
            {
                if (!m_Store.TryGetValue(instanceId, out saved)) return null;
                m_Store.Remove(instanceId);
            }
            saved.Value.Dispose();
            return saved.Key;
        }
    }

    public class SharedConnectionWorkflowCommitWorkBatchService
    {
        public SharedConnectionWorkflowCommitWorkBatchService(string connectionString) { }
    }
}

namespace System.Workflow.Runtime.Tracking
{
    public class SqlTrackingService
    {
        public SqlTrackingService(string connectionString) { }
    }
}
