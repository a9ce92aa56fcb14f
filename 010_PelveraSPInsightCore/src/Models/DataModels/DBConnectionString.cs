/*
 * Builds the SQL Server connection string for the configured source database. GetConnectionString
 * points ConfigurationSettings at the config folder, loads the settings, chooses Windows
 * authentication or a SQL login from SourceSQL.AuthenticationMode, fetches the login's password
 * through ProfileManagerBase when needed, and passes the pieces to CreateConnectionString. Both
 * methods log any exception with WriteToLog and return null instead of throwing.
 */
using System;
using System.Data.SqlClient;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
	public class DBConnectionString
	{
		public String GetConnectionString()
		{
			try
			{
				// A static assignment made before CreateInstance, so it also changes the path seen
				// by any other user of ConfigurationSettings.
				ConfigurationSettings._filePath = TaskManagerBase.ConfigFolderPath;
				ConfigurationSettings objConfigReport = ConfigurationSettings.CreateInstance(false);
				string ConnectionStringValue = "";
				if (objConfigReport != null)
				{
					// Only the exact, case-sensitive text "Windows Authentication" selects
					// integrated security; any other value, null included, takes the SQL-login
					// branch.
					bool IntegratedSecurity = objConfigReport.SourceSQL.AuthenticationMode == "Windows Authentication";
					if (IntegratedSecurity)
					{

						ConnectionStringValue = CreateConnectionString(objConfigReport.SourceSQL.DatabaseName, objConfigReport.SourceSQL.ServerName, IntegratedSecurity, "", "");
					}
					else
					{
						var pwd = ProfileManagerBase.GetSqlPassword(objConfigReport.SourceSQL.Username);
						ConnectionStringValue = CreateConnectionString(objConfigReport.SourceSQL.DatabaseName, objConfigReport.SourceSQL.ServerName, false, objConfigReport.SourceSQL.Username, pwd);
					}
				}
				// An empty string when CreateInstance returns null; null comes back only after a
				// caught exception.
				return ConnectionStringValue;
			}
			catch (Exception exception)
			{
				Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("GetConnectionString", "configurationsettingdialog", exception.Message);
			}
			return null;
		}
		public String CreateConnectionString(string DataBaseName, string ServerName, bool IntegratedSecurity, String username, String password)
		{
			try
			{
				SqlConnectionStringBuilder connBuilder = new SqlConnectionStringBuilder();

				connBuilder.InitialCatalog = DataBaseName;
				connBuilder.DataSource = ServerName;
				// Both branches set MultipleActiveResultSets to true; only the SQL-login branch
				// adds UserID and Password.
				if (!IntegratedSecurity)
				{
					connBuilder.IntegratedSecurity = IntegratedSecurity;
					connBuilder.UserID = username;
					connBuilder.Password = password;
					connBuilder.MultipleActiveResultSets = true;
					return connBuilder.ConnectionString;
				}
				else
				{
					connBuilder.IntegratedSecurity = IntegratedSecurity;
					connBuilder.MultipleActiveResultSets = true;
					return connBuilder.ConnectionString;
				}
			}
			catch (Exception exception)
			{
				Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("CreateConnectionString", "configurationsettingdialog", exception.Message);
			}
			return null;

		}


	}
}
