// Stands in for System.Workflow.Activities (WF3): the sequential workflow root and the two leaf activities
// workflow definitions here use (code and delay).
using System.Workflow.ComponentModel;

namespace System.Workflow.Activities
{
    public class SequentialWorkflowActivity : CompositeActivity { }

    public class CodeActivity : Activity
    {
        public CodeActivity() { }
        public CodeActivity(string name) : base(name) { }

        public event EventHandler ExecuteCode;

        internal override void Run()
        {
            EventHandler h = ExecuteCode;
            if (h != null) h(this, EventArgs.Empty);
        }
    }

    // The instance idles for TimeoutDuration, then goes on (the runtime holds the timer).
    public class DelayActivity : Activity
    {
        public DelayActivity() { }
        public DelayActivity(string name) : base(name) { }
        public TimeSpan TimeoutDuration { get; set; }
    }
}
