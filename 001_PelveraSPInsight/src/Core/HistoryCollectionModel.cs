/*
 * Holds the bindable fields of one row in the task history list: task name, times, SharePoint
 * object, status, type, a URL, job id, activity path and report details, plus an image path and a
 * vector geometry. Each setter stores its value and then raises OnPropertyChanged with the
 * property's name, so bound cells refresh after any assignment. String fields start empty; only
 * PathImage starts null.
 */
using System.Windows;
using System.Windows.Media;

namespace Pelvera.SPInsight.Core
{
    /// <summary>
    /// Shares the shape of CompareHistoryCollectionModel but keeps one URL instead of a source and
    /// target pair, and adds PathImage.
    /// </summary>
    public class HistoryCollectionModel : ViewModelBase
    {
        #region Properties
        private string taskName = "";
        public string TaskName
        {
            get { return taskName; }
            set
            {
                taskName = value;
                // No equality check comes before the notification, so reassigning the same name
                // still triggers a refresh.
                OnPropertyChanged("TaskName");
            }
        }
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
        /// <summary>
        /// Elapsed time is stored as text. Nothing here derives it from StartTime and EndTime.
        /// </summary>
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

        /// <summary>
        /// Image holds a string, whereas PathImage below holds a Geometry; each can be set
        /// independently.
        /// </summary>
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

        /// <summary>
        /// The field has no initialiser, so it is null until a Geometry is assigned.
        /// </summary>
        private Geometry pathImage;
        public Geometry PathImage
        {
            get { return pathImage; }
            set
            {
                pathImage = value;
                OnPropertyChanged("PathImage");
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
        /// The property is named URL in capitals, so bindings must use that spelling to find it.
        /// </summary>
        private string url = "";
        public string URL
        {
            get { return url; }
            set
            {
                url = value;
                OnPropertyChanged("URL");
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
