using System.Collections.Specialized;
using System.Workflow.Activities;

namespace TORTERIO.PM.BasicActivities
{
	/// <summary>
	/// Root activity of the PM workflows: carries the data of the event that started the workflow, set by
	/// name from the watcher's argument values.
	/// </summary>
	public class BaseSequentialWorkflowActivity : SequentialWorkflowActivity
	{
		public string Bereich { get; set; }

		public string SubBereich { get; set; }

		public string EventSenderId { get; set; }

		public string EventSenderId2 { get; set; }

		public string EventId { get; set; }

		public string EventParamType { get; set; }

		public string EventParamNative { get; set; }

		public int CreateUserId { get; set; }

		public NameValueCollection EventParam { get; set; }
	}
}
