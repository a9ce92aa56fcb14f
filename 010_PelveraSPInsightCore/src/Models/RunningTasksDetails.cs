/*
 * Keeps the currently running tasks in CurrentRunningTaskDetails.xml under the settings folder, as
 * one XML element per task. CreateInstance gives either a fresh empty list or the saved one. Save
 * rewrites the whole file from the current list, so changes to the list reach disk only when Save
 * is called.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;
using Pelvera.Windows.Application.Logging;
namespace Pelvera.SPInsight.Core.Models
{
    [Serializable]
    [XmlType("CurrentRunningTaskDetails",
    Namespace = "http://schemas.pelvera.com/SPInsight/CurrentRunningTaskDetails/")]
    public class RunningTasksDetails
    {
        /// <summary>
        /// Set once, when the type is first used, to the full file path; Path.Combine with one
        /// argument returns that argument unchanged. Because the field is static, the constructor
        /// overwrites it for every instance. Save later replaces it with the bare folder, so
        /// "&lt;settings&gt;\CurrentRunningTaskDetails.xml" becomes "&lt;settings&gt;".
        /// </summary>
        public static string _filePath = Path.Combine(TaskManagerBase.SettingsFolderPath) + "\\CurrentRunningTaskDetails.xml";
        public RunningTasksDetails(string filePath)
        {
            _filePath = filePath;
        }

        public RunningTasksDetails()
        { }

        [XmlElement]
        public List<RunningTasksDetailsClass> TasksDetailsList = new List<RunningTasksDetailsClass>();

        public static RunningTasksDetails CreateInstance(bool IsFirst)
        {
            if (IsFirst)
            {
                return new RunningTasksDetails();
            }
            else
            {
                RunningTasksDetails _RunningTasks = XmlSerializationManager<RunningTasksDetails>.Deserialize(TaskBase.GetCurrentlyRunningTaskInfo());
                return _RunningTasks;
            }
        }

        /// <summary>
        /// Ensures the folder exists and deletes the old file, with a failed delete only logged,
        /// then serializes the current list and returns true. Errors from serialization are not
        /// caught here.
        /// </summary>
        public bool Save()
        {
            _filePath = TaskManagerBase.SettingsFolderPath;
            if (!Directory.Exists(_filePath))
            {
                Directory.CreateDirectory(_filePath);
            }
            try
            {
                if (File.Exists(_filePath + "\\CurrentRunningTaskDetails.xml"))
                {
                    File.Delete(_filePath + "\\CurrentRunningTaskDetails.xml");
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("RunningTasksDetails", "Save", ex.Message);
            }

            XmlSerializationManager<RunningTasksDetails>.Serialize(this, _filePath + "\\CurrentRunningTaskDetails.xml");

            return true;
        }

        /// <summary>
        /// Each entry records one task: its job id, user id, original and current task names, task
        /// type, report type, URL and the fields noted below.
        /// </summary>
        [XmlType("CurrentRunningTaskValue",
      Namespace = "http://schemas.pelvera.com/GenC2/CurrentRunningTaskDetails/")]
        public class RunningTasksDetailsClass
        {
            [XmlAttribute]
            public int jobId;
            [XmlAttribute]
            public long userId;
            [XmlAttribute]
            public string originalTaskName = "";
            [XmlAttribute]
            public string taskName = "";
            [XmlAttribute]
            public string taskType = "";
            [XmlAttribute]
            public string category = ""; // Report category
            [XmlAttribute]
            public int reportType;
            [XmlAttribute]
            public string url = "";
            [XmlAttribute]
            public string agentName = ""; // Agent name
            [XmlAttribute]
            public string userName = ""; // User name
        }
    }
}
