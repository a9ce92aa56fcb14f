using System;
using System.Text;
using System.Xml;
using System.Xml.Serialization;
using Pelvera.Windows.Application.Schedule;
using System.Data;
using System.IO;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core.Models;

namespace Pelvera.SPInsight.Core
{
    [Serializable]
    [XmlType("TaskBase")]
    public class TaskBase
    {
        #region Public and Private Class Members

        #region Public Members

        [XmlAttribute]
        public string TaskType { get { return m_TaskType; } set { m_TaskType = value; } }

        [XmlAttribute]
        public string TaskName { get { return m_TaskName; } set { m_TaskName = value; } }

        [XmlAttribute]
        public string SourceTaskName { get { return m_SourceTaskName; } set { m_SourceTaskName = value; } }

        /// <summary>
        /// Setting this rebuilds the in-memory history table immediately and discards any rows not
        /// yet saved.
        /// </summary>
        [XmlIgnore]
        public string HistoryPath { get { return taskHistoryPath; } set { taskHistoryPath = value;  _setTaskHistoryInformation(); } }

        /// <summary>
        /// Returns "Nil" when the creation time cannot be read; the error is logged.
        /// </summary>
        [XmlIgnore]
        public string CreatedOn
        {
            get
            {
                try
                {
                    // Directory.GetCreationTime is used on the Details.XML file path. It reads the
                    // time of whatever file system entry is at that path.
                    return Directory.GetCreationTime(GetTaskSettingsFile(m_TaskName)).ToString();
                }
                catch (Exception ex)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskBase", "CreatedOn", ex.Message);
                }
                return "Nil";
            }
        }
        [XmlIgnore]
        public string LastModified
        {
            get
            {
                try
                {
                    return Directory.GetLastWriteTime(GetTaskSettingsFile(m_TaskName)).ToString();
                }
                catch (Exception ex)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskBase", "LastModified", ex.Message);
                }
                    return "Nil";
            }
        }
        /// <summary>
        /// Built on first access and rebuilt only when the set or the table is null. The table
        /// starts empty and is not filled from disk here.
        /// </summary>
        [XmlIgnore]
        public DataSet TaskHistorySet
        {
            get
            {
                if (taskHistoryDataSet == null || taskHistoryDataTable == null)
                {
                    _setTaskHistoryInformation();
                }
                return taskHistoryDataSet;
            }
        }

        [XmlIgnore]
        public DataTable TaskHistoryTable
        {
            get
            {
                if (taskHistoryDataSet == null || taskHistoryDataTable == null)
                {
                    _setTaskHistoryInformation();
                }
                return taskHistoryDataTable;
            }
        }
        #endregion

        #region Private Members

        [XmlIgnore] 
        private string m_TaskType;
        [XmlIgnore]
        private string m_TaskName; 


        [XmlIgnore] 
        private string m_SourceTaskName;

        [XmlIgnore]
        public ScheduleTaskSettings ScheduleSettings;

        [XmlIgnore] 
        private string taskHistoryPath;

        [XmlIgnore] 
        private DataSet taskHistoryDataSet;

        [XmlIgnore] 
        private DataTable taskHistoryDataTable;

        [XmlIgnore] 
        private string taskHistoryPathApplied;
        [XmlIgnore]
        private string m_taskSettingsPath = null;
        #endregion

        #endregion

        #region Constructors

        /// <summary>
        /// Used for new tasks: the source task is recorded as "New", and the scheduler handle comes
        /// from TaskManagerBase.
        /// </summary>
        public TaskBase(string taskName, string taskType)
        {
            m_TaskName = taskName;
            m_TaskType = taskType;
            m_SourceTaskName = "New";
            ScheduleSettings = new ScheduleTaskSettings(taskName);
            ScheduleSettings.ScheduleTaskDescription = "Dockit SharePoint Manager Task Wizard";
            // Both scheduler values are static on ScheduleTaskSettings, so setting them here
            // affects every schedule in the process.
            ScheduleTaskSettings.AssociateProductScheduleHandle(TaskManagerBase.JobSchedulerProgID, TaskManagerBase.JobSchedulerHandle);
            ScheduleTaskSettings.ScheduleTaskRunnerAbsolutePath = System.Windows.Forms.Application.StartupPath + "\\DockitSPMgrJob.exe";
        }

        /// <summary>
        /// Unlike the two-argument constructor, this one does not associate the scheduler handle.
        /// That association is done later in Read.
        /// </summary>
        public TaskBase(string taskName, string taskType,string sourceTaskName)
        {
            m_TaskName = taskName;
            m_TaskType = taskType;
            m_SourceTaskName = sourceTaskName;
            ScheduleSettings = new ScheduleTaskSettings(taskName);
            ScheduleSettings.ScheduleTaskDescription = "Dockit SharePoint Manager Task Wizard";
            ScheduleTaskSettings.ScheduleTaskRunnerAbsolutePath = System.Windows.Forms.Application.StartupPath + "\\DockitSPMgrJob.exe";
        }

        #endregion

        #region Properties

        /// <summary>
        /// Get the folder in which the task sub folders reside.
        /// </summary>
        [XmlIgnore]
        public string TaskSettingsPath
        {
            // A null path means the task lives in the shared tasks folder. Any other value is a
            // folder that belongs to this task alone.
            get
            {
                //this is to handle the case where taskSettingsPath not set so use TasksFolderPath.
                if (m_taskSettingsPath != null)
                {
                    return m_taskSettingsPath;
                }
                else
                {
                    return TaskManagerBase.TasksFolderPath;
                }
            }
            set { m_taskSettingsPath = value; }
        }
        /// <summary>
        /// Gets the folder in which task settings are stored
        /// </summary>
        [XmlIgnore]
        public string TaskSettingsFolderPath
        {
            get
            {
                // A custom path is already the task's own folder, so the task name is appended
                // only under the shared tasks folder. For example, with tasks folder T and task
                // "A", the result is T\A.
                if (TaskManagerBase.TasksFolderPath != TaskSettingsPath)
                {
                    return TaskSettingsPath;
                }
                else
                {
                    return TaskSettingsPath + "\\" + m_TaskName;
                }
            }
        }
        /// <summary>
        /// Gets the file in which the settings are stored
        /// </summary>
        [XmlIgnore]
        public string TaskSettingsFile
        {
            get
            {
                return (TaskSettingsFolderPath + "\\" + "Details.XML");
            }
        }

        [XmlIgnore]
        public string ADSettingsFile { get { return ( TaskManagerBase.ConfigFolderPath + "\\" + "ADCredential.XML"); } }

        /// <summary>
        /// Gets the file in which the Schedule Task settings are stored
        /// </summary>
        [XmlIgnore]
        public string ScheduleTaskSettingsFile
        {
            get
            {
                return (TaskSettingsFolderPath + "\\" + "ScheduleDetails.XML");
            }
        }

        #endregion Properties

        #region Public Methods

        /// <summary>
        /// Reads the task settings from an xml file.
        /// </summary>
        /// <returns>Returns a flag indicating whether the settings were read successfully.</returns>
        public virtual bool Read()
        {
            try
            {
                ScheduleSettings.ScheduleTaskName = m_TaskName;
                // These fixed scheduler identifiers replace the ones set by the constructor before
                // the schedule is loaded.
                ScheduleTaskSettings.AssociateProductScheduleHandle("DockitSPMgrScheduleMgr.JobScheduler","DockitSPMgrScheduleMgrLIB_1286");
                ScheduleTaskSettings.ScheduleTaskRunnerAbsolutePath = System.Windows.Forms.Application.StartupPath + "\\DockitSPMgrJob.exe";
                // Returns false when loading fails; the error is logged.
                ScheduleSettings.LoadScheduleSettings();
                return true;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskBase", "Read", "ScheduleSettings",ex.Message);
            }
            return false;
        }

        /// <summary>
        /// Saves the task settings to an xml file.
        /// </summary>
        /// <returns>Returns a flag indicating whether the settings were saved successfully.</returns>
        public virtual bool Save()
        {
            bool status = false;
            try
            {
                // Create a directory to store the task settings.
                if (Directory.Exists(TaskSettingsFolderPath) == false)
                {
                    Directory.CreateDirectory(TaskSettingsFolderPath);
                }
                //Save Schedule Settings
                ScheduleSettings.ScheduleTaskName = m_TaskName;
                // SaveScheduleSettings runs before ScheduleDetails.XML is written or removed, so
                // the scheduler's own state is updated even when the file is later deleted.
                ScheduleSettings.SaveScheduleSettings();
                //Delete if the schedule is disabled
                if (ScheduleSettings.EnableSchedule == false)
                {
                    try
                    {
                        if (System.IO.File.Exists(ScheduleTaskSettingsFile))
                        {
                            System.IO.File.Delete(ScheduleTaskSettingsFile);
                        }
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskBase", "Save", "Deleting schedule details", ex.Message);
                    }
                }
                else
                {
                    XmlSerializationManager<ScheduleTaskSettings>.Serialize(ScheduleSettings, ScheduleTaskSettingsFile);
                }
                status = true;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskBase", "Save", ex.Message);
            }
            return status;
        }

        /// <summary>
        /// Returns task settings file path for the given task name.
        /// </summary>
        /// <param name="taskName">Name of the task.</param>
        /// <returns>Task settings file path</returns>
        public static string GetTaskSettingsFile(string taskName)
        {
            try
            {
                // Always resolves under the shared tasks folder, as
                // TasksFolderPath\taskName\Details.XML. On an exception it returns null after
                // logging.
                return (Path.Combine(TaskManagerBase.TasksFolderPath, taskName) + "\\" + "Details.XML");
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskBase", "GetTaskSettingsFile", ex.Message);
            }
            return null;
        }
        public static string GetIISLogFileInfo()
        {
            // Path.Combine with one argument returns that argument unchanged, so this is the
            // settings folder followed by the file name.
            return Path.Combine(TaskManagerBase.SettingsFolderPath) + "\\" + "IISLogPathSettings.xml";
        }
        public static string GetDirectoryInfo()
        {
            return Path.Combine(TaskManagerBase.SettingsFolderPath) + "\\" + "DirectoryServerSettings.xml";
        }
        public static string GetContextFileInfo()
        {
            return Path.Combine(TaskManagerBase.SettingsFolderPath) + "\\" + "ContextSettings.xml";
        }
        public static string GetAgentSettingsInfo()
        {
            return Path.Combine(TaskManagerBase.SettingsFolderPath) + "\\" + "AgentSettings.xml";
        }

        public static string GetThemeInfo()
        {
            return Path.Combine(TaskManagerBase.SettingsFolderPath) + "\\" + "ThemeSettings.xml";
        }

        public static string GetProductVersionInfo()
        {
            return Path.Combine(TaskManagerBase.SettingsFolderPath) + "\\" + "ProductVersion.xml";
        }

        public static string GetQuickLaunchFileInfo()
        {
            return Path.Combine(TaskManagerBase.SettingsFolderPath) + "\\" + "QuickLaunch.xml";
        }

        public static string GetCurrentlyRunningTaskInfo()
        {
            return Path.Combine(TaskManagerBase.SettingsFolderPath) + "\\" + "CurrentRunningTaskDetails.xml";
        }

        public static string GetExportSettingsFile()
        {
            return Path.Combine(TaskManagerBase.SettingsFolderPath) + "\\" + "ExportSettings.xml";
        }

        public static string GetAuditSettingsFile()
        {
            return Path.Combine(TaskManagerBase.SettingsFolderPath) + "\\" + "AuditSettings.xml";
        }

        /// <summary>
        /// Returns task settings file path for the given task name.
        /// </summary>
        /// <param name="taskName">Name of the task.</param>
        /// <param name="taskSettingsPath">Folder in which the tasksettingsfile resides.</param>
        /// <returns>Task settings file path</returns>
        public static string GetTaskSettingsFile(string taskName, string taskSettingsPath)
        {
            // A task stored outside the shared tasks folder keeps Details.XML directly in its own
            // folder, and no task-name subfolder is used.
            if (TaskManagerBase.TasksFolderPath != taskSettingsPath)
            {
                return Path.Combine(taskSettingsPath, "Details.XML");
            }
            else
            {
                return GetTaskSettingsFile(taskName);
            }
        }

        public static string GetTaskHistoryFile(string taskName)
        {
            // The file name is appended without a separator, so task "A" gives the path
            // …\ATaskHistory.XML.
            return Path.Combine(TaskManagerBase.TaskHistoryFolderPath, taskName) + "TaskHistory.XML";
        }

        /// <summary>
        /// Rebuilds the history schema and chooses the file to save to. It never loads existing
        /// history rows.
        /// </summary>
        private void _setTaskHistoryInformation()
        {
            taskHistoryDataSet = new DataSet("TaskHistory");

            taskHistoryDataTable = new DataTable("TaskHistory");

            taskHistoryDataTable.Columns.Add(new DataColumn("TaskName", typeof(System.String), "", MappingType.Attribute));

            taskHistoryDataTable.Columns.Add(new DataColumn("TaskType", typeof(System.String), "", MappingType.Attribute));

            // The start and end columns are typed DateTime so the XML keeps dates instead of text.
            taskHistoryDataTable.Columns.Add(new DataColumn("StartTime", typeof(System.DateTime), "", MappingType.Attribute));

            taskHistoryDataTable.Columns.Add(new DataColumn("EndTime", typeof(System.DateTime), "", MappingType.Attribute));

            taskHistoryDataTable.Columns.Add(new DataColumn("Remarks", typeof(System.String), "", MappingType.Attribute));
            taskHistoryDataTable.Columns.Add(new DataColumn("SourceDomainUserName", typeof(System.String), "", MappingType.Attribute));

            taskHistoryDataTable.Columns.Add(new DataColumn("Unlock", typeof(System.Boolean), "", MappingType.Attribute));
            taskHistoryDataTable.Columns.Add(new DataColumn("Unread", typeof(System.Boolean), "", MappingType.Attribute));
            taskHistoryDataTable.Columns.Add(new DataColumn("JobId", typeof(System.String), "", MappingType.Attribute));
            taskHistoryDataTable.Columns.Add(new DataColumn("ActivityLogPath", typeof(System.String), "", MappingType.Attribute));

            // TaskName plus StartTime is the key, so adding a second row with the same task and
            // start time throws.
            taskHistoryDataTable.PrimaryKey = new DataColumn[] { taskHistoryDataTable.Columns["TaskName"], taskHistoryDataTable.Columns["StartTime"] };

            taskHistoryDataSet.Tables.Add(taskHistoryDataTable);

            // With no HistoryPath set, the file is TaskHistory.xml at the root of the history
            // folder. Otherwise it is placed in the given folder.
            taskHistoryPathApplied = string.IsNullOrEmpty(taskHistoryPath) ? (Path.Combine(TaskManagerBase.TaskHistoryFolderPath, "TaskHistory.xml")) : (Path.Combine(taskHistoryPath, "TaskHistory.xml")); ;
        }

        /// <summary>
        /// Writes the current history set as Unicode XML and creates the schema first if needed.
        /// Write errors are logged, and the writer is always closed.
        /// </summary>
        public void SaveHistory()
        {
            if (taskHistoryDataSet == null)
            {
                _setTaskHistoryInformation();
            }
            // AcceptChanges clears the row states so the XML is written as plain data, without
            // diffgram-style change markers.
            taskHistoryDataSet.AcceptChanges();
            // Creates a per-task folder under the history root. The file itself goes to
            // taskHistoryPathApplied, which may be a different folder.
            if(!Directory.Exists(Path.Combine(TaskManagerBase.TaskHistoryFolderPath, m_TaskName)))
            {
                Directory.CreateDirectory(Path.Combine(TaskManagerBase.TaskHistoryFolderPath, m_TaskName));
            }
            XmlTextWriter myTextWriter = null;
            try
            {
                // Create an XmlTextWriter to save the dataset as XML document.
                myTextWriter = new XmlTextWriter(taskHistoryPathApplied, System.Text.Encoding.Unicode);
                taskHistoryDataSet.WriteXml(myTextWriter);

            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskBase", "SaveHistory", ex.Message);
            }
            finally
            {
                if (myTextWriter != null)
                {
                    // Flush and close the stream.
                    myTextWriter.Flush();
                    myTextWriter.Close();
                    myTextWriter = null;

                }

            }
        }

        #endregion
    }
}
