/*
 * Mutable holder for one scheduled task's status update: report and task names, task type, status
 * text, URL, job id, export and publish paths, and two schedule enums. Each property maps to a
 * single private field without validation.
 */
using System.Runtime.CompilerServices;

namespace Pelvera.SPInsight.Core.Models
{
    public class ScheduleStatusUpdateViewModel 
    {
        private string strReportName;
        private string strTaskName;
        private string strTaskType;
        private string strStatus;
        private string strURL;
        /// <summary>
        /// The two path fields start as empty strings while the other string fields start null, so
        /// an unset path reads as an empty string and an unset name reads as null.
        /// </summary>
        private string strExportPath="";
        private string strPublishPath="";
        private int intJobId;
        /// <summary>
        /// Named with a str prefix but typed as the ScheduleExportType enum; it backs ScheduleType.
        /// </summary>
        private ScheduleExportType strScheduleType;
        private ScheduleReportType scheduleReportType;

        public string ReportName
        {
            get
            {
                return strReportName;
            }
            set
            {
                strReportName = value;
            }
        }

        public string TaskName
        {
            get
            {
                return strTaskName;
            }
            set
            {
                strTaskName = value;
            }
        }

        public string TaskType
        {
            get
            {
                return strTaskType;
            }
            set
            {
                strTaskType = value;
            }
        }

        public string Status
        {
            get
            {
                return strStatus;
            }
            set
            {
                strStatus = value;
            }
        }

        public string URL
        {
            get
            {
                return strURL;
            }
            set
            {
                strURL = value;
            }
        }

        public int JobId
        {
            get
            {
                return intJobId;
            }
            set
            {
                intJobId = value;
            }
        }

        public string ExportPath
        {
            get
            {
                return strExportPath;
            }
            set
            {
                strExportPath = value;
            }
        }

        public string PublishPath
        {
            get
            {
                return strPublishPath;
            }
            set
            {
                strPublishPath = value;
            }
        }

        /// <summary>
        /// An unset value is the enum's zero value, since the backing field is never initialized.
        /// </summary>
        public ScheduleExportType ScheduleType
        {
            get
            {
                return strScheduleType;
            }
            set
            {
                strScheduleType = value;
            }
        }

        /// <summary>
        /// The property has the same name as its enum type, which C# allows; its backing field is
        /// the lowercase scheduleReportType.
        /// </summary>
        public ScheduleReportType ScheduleReportType
        {
            get { return scheduleReportType; }
            set { scheduleReportType = value; }
        }
    }
}
