/*
 * Holds the bindable fields of one row in the compare-task history: task name, times, object,
 * status, type, image, job id, the source and target URLs, the activity path and report details.
 * Every field is a string that starts empty. Each setter stores the value and then calls
 * OnPropertyChanged with the property's name, so a bound grid updates on every assignment, even
 * when the value is unchanged. Times and elapsed time are kept as ready-made strings, so no
 * formatting or arithmetic happens here.
 */
using System.Windows;

namespace Pelvera.SPInsight.Core
{
    /// <summary>
    /// Matches HistoryCollectionModel field for field, except that a SourceUrl and TargetUrl pair
    /// replaces its single URL and there is no PathImage geometry.
    /// </summary>
    public class CompareHistoryCollectionModel : ViewModelBase
    {        
        #region Properties
        private string taskName = "";
        public string TaskName
        {
            get { return taskName; }
            set
            {
                taskName = value;
                // The name passed must equal the property name exactly, or bound controls miss the
                // update.
                OnPropertyChanged("TaskName");
            }
        }
        /// <summary>
        /// Start, end and elapsed times are plain strings. Nothing parses them or checks that the
        /// elapsed time agrees with the other two.
        /// </summary>
        private string startTime = "";
        public string StartTime
        {
            get { return startTime; }
            set
            {
                startTime = value;
                OnPropertyChanged("StartTime");
            }
        }
        private string endTime = "";
        public string EndTime
        {
            get { return endTime; }
            set
            {
                endTime = value;
                OnPropertyChanged("EndTime");
            }
        }
        private string elapsedTime = "";
        public string ElapsedTime
        {
            get { return elapsedTime; }
            set
            {
                elapsedTime = value;
                OnPropertyChanged("ElapsedTime");
            }
        }
        private string sharePointObject = "";
        public string SharePointObject
        {
            get { return sharePointObject; }
            set
            {
                sharePointObject = value;
                OnPropertyChanged("SharePointObject");
            }
        }
        private string status = "";
        public string Status
        {
            get { return status; }
            set
            {
                status = value;
                OnPropertyChanged("Status");
            }
        }
        /// <summary>
        /// Tag is a string here, unlike the int Tag on AgentViewModel.
        /// </summary>
        private string tag = "";
        public string Tag
        {
            get { return tag; }
            set
            {
                tag = value;
                OnPropertyChanged("Tag");
            }
        }
        private string taskType = "";
        public string TaskType
        {
            get { return taskType; }
            set
            {
                taskType = value;
                OnPropertyChanged("TaskType");
            }
        }

        private string image = "";
        public string Image
        {
            get { return image; }
            set
            {
                image = value;
                OnPropertyChanged("Image");
            }
        }
        private string jobId = "";
        public string JobId
        {
            get { return jobId; }
            set
            {
                jobId = value;
                OnPropertyChanged("JobId");
            }
        }
        /// <summary>
        /// Source and target are independent; setting one neither checks nor changes the other.
        /// </summary>
        private string sourceUrl = "";
        public string SourceUrl
        {
            get { return sourceUrl; }
            set
            {
                sourceUrl = value;
                OnPropertyChanged("SourceUrl");
            }
        }
        private string targetUrl = "";
        public string TargetUrl
        {
            get { return targetUrl; }
            set
            {
                targetUrl = value;
                OnPropertyChanged("TargetUrl");
            }
        }

        private string activityPath = "";
        public string ActivityPath
        {
            get { return activityPath; }
            set
            {
                activityPath = value;
                OnPropertyChanged("ActivityPath");
            }
        }
        /// <summary>
        /// ViewReport and ReportName are separate strings, and no link is enforced between them.
        /// </summary>
        private string viewReport = "";
        public string ViewReport
        {
            get { return viewReport; }
            set
            {
                viewReport = value;
                OnPropertyChanged("ViewReport");
            }
        }
        private string reportName = "";
        public string ReportName
        {
            get { return reportName; }
            set
            {
                reportName = value;
                OnPropertyChanged("ReportName");
            }
        }
        #endregion
    }
}
