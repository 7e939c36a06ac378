using System.Collections.Specialized;
using System.Data;
using System.IO;
using System.Xml;
using Microsoft.VisualBasic.CompilerServices;
using TORTERIO.XMLStructure;

namespace TORTERIO.PM.BasicActivities
{
	public static class WorkflowHelper
	{
		/// <summary>
		/// The "FM" data source of the runtime, set by WFRuntimeHost.Initialize.
		/// </summary>
		public static TORTERIODataSource m_ds;

		/// <summary>
		/// Reads the parameters of the workflow's event row again (PM_Events) and sets them on the root
		/// activity the way the watcher hands them when it creates the workflow.
		/// </summary>
		public static void ReloadEventParam(TORTERIODataSource ds, BaseSequentialWorkflowActivity activity)
		{
			DataTable dt = ds.RunQuery("SELECT ParamType, Params FROM PM_Events WHERE EventId = @id", ds.GetNewParameter("@id", Conversions.ToInteger(activity.EventId)));
			if (dt.Rows.Count == 0)
			{
				return;
			}
			activity.EventParamType = dt.Rows[0]["ParamType"].ToString();
			activity.EventParamNative = dt.Rows[0]["Params"].ToString();
			if (activity.EventParamNative == string.Empty)
			{
				return;
			}
			NameValueCollection para = new NameValueCollection();
			string key = string.Empty;
			using (XmlTextReader xreader = new XmlTextReader(new StringReader(activity.EventParamNative)))
			{
				xreader.XmlResolver = null;
				while (xreader.Read())
				{
					if (xreader.NodeType == XmlNodeType.Element)
					{
						key = xreader.Name;
					}
					else if (xreader.NodeType == XmlNodeType.EndElement)
					{
						key = string.Empty;
					}
					else if (xreader.NodeType == XmlNodeType.Text && key != string.Empty)
					{
						para.Add(key, xreader.Value + "");
					}
				}
			}
			activity.EventParam = para;
		}
	}
}
