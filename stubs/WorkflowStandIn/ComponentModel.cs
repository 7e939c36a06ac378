// Stands in for System.Workflow.ComponentModel (WF3): activities, composites and the type provider a
// .xoml definition resolves its activity types with. An activity only has a name; the stand-in runtime runs
// the leaf activities of a workflow in order.
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Reflection;

namespace System.Workflow.ComponentModel
{
    public class Activity
    {
        public Activity() { }
        public Activity(string name) { Name = name; }

        public string Name { get; set; }

        // Work of a leaf activity, run by the stand-in runtime on the instance's thread.
        internal virtual void Run() { }
    }

    public class CompositeActivity : Activity
    {
        private readonly ActivityCollection m_Activities = new ActivityCollection();
        public ActivityCollection Activities { get { return m_Activities; } }
    }

    public sealed class ActivityCollection : Collection<Activity> { }
}

namespace System.Workflow.ComponentModel.Compiler
{
    public sealed class TypeProvider
    {
        private readonly List<Assembly> m_Assemblies = new List<Assembly>();
        public TypeProvider(IServiceProvider serviceProvider) { }

        public void AddAssembly(Assembly assembly)
        {
            if (assembly == null) throw new ArgumentNullException("assembly");
            lock (m_Assemblies) { if (!m_Assemblies.Contains(assembly)) m_Assemblies.Add(assembly); }
        }

        public Type GetType(string name)
        {
            lock (m_Assemblies)
            {
                foreach (Assembly a in m_Assemblies)
                {
                    Type t = a.GetType(name, false);
                    if (t != null) return t;
                }
            }
            return null;
        }
    }

    public class ValidationError
    {
        public ValidationError(string errorText) { ErrorText = errorText; }
        public string ErrorText { get; private set; }
        public override string ToString() { return ErrorText; }
    }

    public sealed class ValidationErrorCollection : Collection<ValidationError> { }

    public class WorkflowValidationFailedException : Exception
    {
        private readonly ValidationErrorCollection m_Errors;
        public WorkflowValidationFailedException(string message, ValidationErrorCollection errors) : base(message) { m_Errors = errors; }
        public ValidationErrorCollection Errors { get { return m_Errors; } }
    }
}
