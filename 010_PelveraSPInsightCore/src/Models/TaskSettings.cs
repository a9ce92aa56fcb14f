using System;
using System.Xml.Serialization;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Core.Models
{
    /// <summary>
    /// A scheduled task's settings, saved as XML. Password fields are excluded from the XML.
    /// </summary>
    [Serializable]
    [XmlType("TaskSettings", Namespace = "http://schemas.pelvera.com/GenC2/tasksettings/")]
    public class TaskSettings : TaskBase, IDisposable
    {
        public string _taskSettingsPath;
        public bool isQualifiedForLastExport;
        public string jobType = string.Empty;
        public string nodeText = string.Empty;

        /// <summary>
        /// Pagination is runtime-only, so it is not written to or read back from the XML.
        /// </summary>
        private bool _paginate = false;

        public TaskSettings(string taskSettingsPath)
            :
            base(string.Empty, string.Empty)
        {
            _taskSettingsPath = taskSettingsPath;
            TaskSettingsPath = taskSettingsPath;
        }

        public TaskSettings()
            :
            base(string.Empty, string.Empty)
        { }

        internal TaskSettings(string name, string type)
            : base(name, type)
        { }

        internal TaskSettings(string name, string type, string taskSettingsPath)
            :
            base(name, type)
        {
            TaskSettingsPath = taskSettingsPath;
        }

        [XmlIgnore]
        public bool Paginate
        {
            get { return _paginate; }
            set { _paginate = value; }
        }

        [XmlElement]
        public AgentDetails SourceAgent = new AgentDetails();

        [XmlElement]
        public SiteDetails SourceSite = new SiteDetails();

        [XmlElement]
        public DeliverySettings DeliveryOption = new DeliverySettings();

        [XmlElement]
        public InventoryDetails InventoryCustomization = new InventoryDetails();

        [XmlElement]
        public ReportInformation ReportInfo = new ReportInformation();

        [XmlElement]
        public ScheduleDetails ScheduleInfo = new ScheduleDetails();

        [XmlAttribute]
        public string Category = string.Empty;

        [XmlAttribute]
        public string Description = string.Empty;

        /// <summary>
        /// An empty name gives a new, unsaved task. Otherwise the saved file is loaded and Read is
        /// called on it. Any exception is logged and null is returned.
        /// </summary>
        public static TaskSettings CreateInstance(string taskName, string taskType)
        {
            try
            {
                if (taskName != "")
                {
                    TaskSettings TS = XmlSerializationManager<TaskSettings>.Deserialize(TaskBase.GetTaskSettingsFile(taskName));
                    if (TS != null)
                    { TS.Read(); }
                    return TS;
                }
                else
                {
                    return new TaskSettings(taskName, taskType);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskBase", "GetTaskSettingsFile", ex.Message);
            }
            return null;
        }

        /// <summary>
        /// Loads the task from an explicit settings folder. Unlike the other overload, exceptions
        /// are passed to the caller.
        /// </summary>
        public static TaskSettings CreateInstance(string taskName, string taskType, string taskSettingsPath)
        {
            if (taskName != "")
            {
                TaskSettings TS = XmlSerializationManager<TaskSettings>.Deserialize(
                    TaskBase.GetTaskSettingsFile(taskName, taskSettingsPath));
                if (TS != null)
                {
                    // The path is set before Read so that Read works against the given folder.
                    TS.TaskSettingsPath = taskSettingsPath;
                    TS.Read();
                }
                return TS;
            }
            else
            {
                return new TaskSettings(taskName, taskType, taskSettingsPath);
            }
        }

        /// <summary>
        /// Nothing is written when the base Save fails.
        /// </summary>
        public override bool Save()
        {
            if (!base.Save()) return false;
            XmlSerializationManager<TaskSettings>.Serialize(this, TaskSettingsFile);
            return true;
        }

        public void Dispose()
        {
        }
    }
}
