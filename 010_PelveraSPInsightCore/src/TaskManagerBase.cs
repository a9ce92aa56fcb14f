namespace Pelvera.SPInsight.Core
{
    using System;
    using System.Data;
    using System.IO;
    using System.Net.Security;
    using System.Security.Cryptography.X509Certificates;
    using Pelvera.Windows.Application.Logging;

    /// <summary>
    /// The application's folders and the task helpers that the program, the task runner and the
    /// task cleaner share. Every data folder lies under CommonUserDataPath, which the user can move
    /// (SPInsightConfiguration.xml in CommonAppDataPath keeps the chosen place).
    /// </summary>
    public partial class TaskManagerBase
    {
        #region Constants

        private const string ProductFolderName = "Dockit SharePoint Manager";

        /// <summary>COM class of the product's job scheduler, handed to ScheduleTaskSettings.</summary>
        public const string JobSchedulerProgID = "DockitSPMgrScheduleMgr.JobScheduler";

        /// <summary>Handle under which the product's scheduled tasks are kept apart from others.</summary>
        public const string JobSchedulerHandle = "DockitSPMgrScheduleMgrLIB_1286";

        #endregion

        #region Run-time values

        public static bool RunTaskNow;
        public static string NETBIOSDOMAIN = Environment.MachineName;
        public static string SQLADMIN;
        public static string SQLADMINKEY;
        public static string ParentMachineID;
        public static string CloudIp;

        private static string dataRetrieveError = string.Empty;

        #endregion

        #region Folders

        /// <summary>Folder of the installed program files.</summary>
        public static string ProgramFilesPath
        {
            get { return AppDomain.CurrentDomain.BaseDirectory; }
        }

        /// <summary>Machine-wide application data of the product (holds SPInsightConfiguration.xml).</summary>
        public static string CommonAppDataPath
        {
            get { return EnsureFolder(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), ProductFolderName)); }
        }

        public static string CommonAppPath
        {
            get { return CommonAppDataPath; }
        }

        /// <summary>Application data of the current user.</summary>
        public static string UserAppDataPath
        {
            get { return EnsureFolder(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ProductFolderName)); }
        }

        /// <summary>
        /// The product's data folder: the one saved in the configuration, else the public
        /// documents folder. Read again on every access, so a moved folder shows at once.
        /// </summary>
        public static string CommonUserDataPath
        {
            get
            {
                string path;
                try
                {
                    dataRetrieveError = string.Empty;
                    ConfigurationManager.Deserialize();
                    string configured = ConfigurationManager.ProductConfig == null ? null : ConfigurationManager.ProductConfig.CommonUserDataPath;
                    if (!string.IsNullOrEmpty(configured))
                    {
                        path = configured.TrimEnd('\\', '/').EndsWith(ProductFolderName, StringComparison.InvariantCultureIgnoreCase) ? configured : Path.Combine(configured, ProductFolderName);
                    }
                    else
                    {
                        string documents = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments);
                        if (string.IsNullOrEmpty(documents))
                        {
                            documents = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
                        }
                        path = Path.Combine(documents, ProductFolderName);
                    }
                    return EnsureFolder(path);
                }
                catch (Exception ex)
                {
                    dataRetrieveError = ex.Message;
                    return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), ProductFolderName);
                }
            }
        }

        /// <summary>Empty when the data folders can be reached, else the reason they cannot.</summary>
        public static string DataRetrieveError
        {
            get
            {
                string dummy = CommonUserDataPath;
                return dataRetrieveError;
            }
        }

        public static string ConfigFolderPath { get { return SubFolder("Config"); } }
        public static string MachineConfigFolderPath { get { return EnsureFolder(Path.Combine(ConfigFolderPath, "Machines")); } }
        public static string SettingsFolderPath { get { return SubFolder("Settings"); } }
        public static string TasksFolderPath { get { return SubFolder("Tasks"); } }
        public static string TaskHistoryFolderPath { get { return SubFolder("TaskHistory"); } }
        public static string TaskAuditsPath { get { return SubFolder("TaskAudits"); } }
        public static string ActivityLogFolderPath { get { return SubFolder("ActivityLog"); } }
        public static string LogFolderPath { get { return SubFolder("Log"); } }
        public static string ExportFolderPath { get { return SubFolder("Export"); } }
        public static string BackupFolderPath { get { return SubFolder("Backup"); } }
        public static string TempFolderPath { get { return SubFolder("Temp"); } }

        private static string SubFolder(string name)
        {
            return EnsureFolder(Path.Combine(CommonUserDataPath, name));
        }

        private static string EnsureFolder(string path)
        {
            try
            {
                if (!Directory.Exists(path))
                {
                    Directory.CreateDirectory(path);
                }
            }
            catch (Exception ex)
            {
                dataRetrieveError = ex.Message;
            }
            return path;
        }

        #endregion

        #region Task helpers

        /// <summary>Splits "DOMAIN\user" or "user@domain" into its user and domain parts; false when
        /// the name holds no domain.</summary>
        public static bool GetUserAndDomainName(string fullUserName, out string userName, out string domainName)
        {
            userName = fullUserName ?? string.Empty;
            domainName = string.Empty;
            int index = userName.IndexOf('\\');
            if (index >= 0)
            {
                domainName = userName.Substring(0, index);
                userName = userName.Substring(index + 1);
                return true;
            }
            index = userName.IndexOf('@');
            if (index >= 0)
            {
                domainName = userName.Substring(index + 1);
                userName = userName.Substring(0, index);
                return true;
            }
            return false;
        }

        /// <summary>A task exists when its settings file is saved under the tasks folder.</summary>
        public static bool IsTaskExists(string taskName)
        {
            return !string.IsNullOrEmpty(taskName) && File.Exists(TaskBase.GetTaskSettingsFile(taskName));
        }

        /// <summary>Deletes a task run's history folder; true when it is gone afterwards.</summary>
        public static bool DeleteTaskHistoryFolder(string historyFolderPath, bool recursive)
        {
            try
            {
                if (Directory.Exists(historyFolderPath))
                {
                    Directory.Delete(historyFolderPath, recursive);
                }
                return !Directory.Exists(historyFolderPath);
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskManagerBase", "DeleteTaskHistoryFolder", historyFolderPath, ex.Message);
                return false;
            }
        }

        /// <summary>Removes one run (task name and start time) from the history table and saves the table.</summary>
        public static void DeleteTaskHistory(string taskName, DateTime startTime, DataTable historyTable)
        {
            try
            {
                DataRow row = historyTable.Rows.Find(new object[] { taskName, startTime });
                if (row != null)
                {
                    row.Delete();
                    historyTable.AcceptChanges();
                    DataSet historySet = historyTable.DataSet;
                    if (historySet != null)
                    {
                        historySet.WriteXml(Path.Combine(TaskHistoryFolderPath, "TaskHistory.xml"));
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskManagerBase", "DeleteTaskHistory", taskName, ex.Message);
            }
        }

        /// <summary>Forgets the agent browser details kept for the agent just registered.</summary>
        public static void UnRegisterBrowser()
        {
            CloudIp = null;
            ParentMachineID = null;
        }

        /// <summary>Certificate check for the SharePoint servers reached over HTTPS: their (often self-signed) certificates are accepted.</summary>
        public static bool SSLValidationResultCallback(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors)
        {
            return true;
        }

        #endregion
    }

    /// <summary>Connection string of the product database, as saved in the configuration settings.</summary>
    public static partial class ConnectionManager
    {
        public static string GetConnectionString()
        {
            return new Pelvera.SPInsight.Core.Models.DataModels.DBConnectionString().GetConnectionString();
        }
    }
}
