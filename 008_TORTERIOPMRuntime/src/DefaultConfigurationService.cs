using System.Collections.Generic;
using System.Configuration;
using System.Data.SqlClient;
using TORTERIO.XMLStructure;

namespace TORTERIO.PM.Runtime
{
	/// <summary>
	/// Runtime service named in the "WF" section: hands out the configured connection strings and one
	/// data source per connection string name.
	/// </summary>
	public class DefaultConfigurationService
	{
		private readonly Dictionary<string, TORTERIODataSource> m_DataSources = new Dictionary<string, TORTERIODataSource>();

		public string GetConnStr(string name)
		{
			ConnectionStringSettings settings = ConfigurationManager.ConnectionStrings[name];
			if (settings == null)
			{
				throw new ConfigurationErrorsException("Connection string '" + name + "' is not configured.");
			}
			return settings.ConnectionString;
		}

		public TORTERIODataSource GetOrCreateDatasource(string name)
		{
			lock (m_DataSources)
			{
				TORTERIODataSource ds;
				if (!m_DataSources.TryGetValue(name, out ds))
				{
					SqlConnectionStringBuilder cs = new SqlConnectionStringBuilder(GetConnStr(name));
					ds = cs.IntegratedSecurity ? new TORTERIOSqlServerDS(cs.DataSource, cs.InitialCatalog) : new TORTERIOSqlServerDS(cs.DataSource, cs.InitialCatalog, cs.UserID, cs.Password);
					m_DataSources.Add(name, ds);
				}
				return ds;
			}
		}
	}
}
