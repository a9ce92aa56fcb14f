/*
 * Bindable notification models share one PropertyChanged helper: a per-report progress pane, a
 * theme choice, a task counter with visibility, and a finished-report entry. Setters store the
 * value and then raise PropertyChanged under a hard-coded name, even when the value is unchanged.
 * Plain auto-properties such as ReportUrl, Category and exportPath raise nothing. A binding
 * therefore sees them only as they were when it first read them. Both report classes derive
 * Description from their ReportType when it is read. Neither class notifies Description when
 * ReportType changes.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using Pelvera.SPInsight.Core.Models;

namespace Pelvera.SPInsight
{
    /// <summary>
    /// Base for the notification models: it raises PropertyChanged for the given name, or for the
    /// calling member's name when none is given.
    /// </summary>
    public class Notification: INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        public void OnPropertyChanged([CallerMemberName] string property = null)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(property));
            }
        }
    }

    /// <summary>
    /// Progress and status for one running report: marquee mode, a numeric value, percentage text,
    /// status and job id.
    /// </summary>
    public class NotificationStatusPane : Notification
    {
        public string ReportUrl { get; set; }
        public string ReportUserName { get; set; }
        public string ReportAgentName { get; set; }

        /// <summary>
        /// Starts false, so progress shows as a plain value until a caller turns marquee on.
        /// </summary>
        private bool isMarquee = false;
        public bool IsMarquee
        {
            get { return isMarquee; }
            set { isMarquee = value; OnPropertyChanged("IsMarquee"); }
        }

        private int progressValue=0;
        public int ProgressValue
        {
            get { return progressValue; }
            set { progressValue = value; OnPropertyChanged("ProgressValue"); }
        }

        private string percentageText = "";
        /// <summary>
        /// The string passed below must match this lowercase name exactly, or bindings to it never
        /// refresh.
        /// </summary>
        public string percentageInString
        {
            get { return percentageText; }
            set { percentageText = value; OnPropertyChanged("percentageInString"); }
        }
        private string reportName = "";
        public string ReportName
        {
            get { return reportName; }
            set { reportName = value; OnPropertyChanged("ReportName"); }
        }
        private string reportStatus = "";
        public string ReportStatus
        {
            get { return reportStatus; }
            set { reportStatus = value; OnPropertyChanged("ReportStatus"); }
        }

        /// <summary>
        /// Holds the enum's default value until assigned; Description reads this field directly.
        /// </summary>
        ReportType reportType;
        public ReportType ReportType
        {
            get { return reportType; }
            set { reportType = value; OnPropertyChanged("ReportType"); }
        }


        private int jobId = 0;
        public int JobId
        {
            get { return jobId; }
            set { jobId = value; OnPropertyChanged("JobId"); }
        }

        public string Category { get; set; }

        public string TaskName { get; set; }

        private string description = "";
        public string Description
        {
            get
            {
                // For the six listed types the getter overwrites the stored text on every read.
                // For example, with ReportType.Permissions, a prior set of "X" is replaced and
                // "Security Reports" is returned.
                if (reportType == ReportType.ActiveDirectory)
                {
                    description = "Audit and Compliance";
                }
                else if (reportType == ReportType.Permissions)
                {
                    description = "Security Reports";
                }
                else if (reportType == ReportType.Policy)
                {
                    description = "Policy Reports";
                }
                else if (reportType == ReportType.SPInventory)
                {
                    description = "Usage Reports";
                }

                else if (reportType == ReportType.Configuration)
                {
                    description = "Configuration Reports";
                }
                else if (reportType == ReportType.Inventory)
                {
                    description = "Inventory Reports";
                }
                // Any type not listed above, such as LiveCompare in this class, returns whatever
                // was last set, initially an empty string.
                return description;
            }
            // A value set here survives reads only while ReportType is not one of the mapped
            // types.
            set { description = value; OnPropertyChanged("Description"); }
        }
    }

    /// <summary>
    /// Bindable theme name and colour, both starting as empty strings.
    /// </summary>
    public class ThemeNotification : Notification
    {
        private string themeName = "";
        public string ThemeName
        {
            get { return themeName; }
            set { themeName = value; OnPropertyChanged("ThemeName"); }
        }
        private string themeColor = "";
        public string ThemeColor
        {
            get { return themeColor; }
            set { themeColor = value; OnPropertyChanged("ThemeColor"); }
        }
    }

    /// <summary>
    /// Task count together with a visibility flag for its indicator.
    /// </summary>
    public class NotificationStatus : Notification
    {
        /// <summary>
        /// Left at the enum default, Visibility.Visible, unlike the other visibility fields here,
        /// which start collapsed.
        /// </summary>
        private Visibility visible;
        public Visibility Visible
        {
            get { return visible; }
            set { visible = value; OnPropertyChanged("Visible"); }
        }

        private int taskCount;
        public int TaskCount
        {
            get { return taskCount; }
            set { taskCount = value; OnPropertyChanged("TaskCount"); }
        }
    }

    /// <summary>
    /// One completed or pending report entry: its name, status, publish path, result visibility and
    /// completion text.
    /// </summary>
    public class NotificationCenter : Notification
    {
        private string reportName = "";
        public string ReportName
        {
            get { return reportName; }
            set { reportName = value; OnPropertyChanged("ReportName"); }
        }
        public string ReportUrl { get; set; }
        public string ReportUserName { get; set; }
        // Publish
        public string PublishPath { get; set; }
        /// <summary>
        /// Starts collapsed, so the publish path stays hidden until a caller sets this.
        /// </summary>
        private Visibility publishPathVisibility=Visibility.Collapsed;
        public Visibility PublishPathVisibility
        {
            get { return publishPathVisibility; }
            set { publishPathVisibility = value; OnPropertyChanged("PublishPathVisibility"); }
        }
        // Publish

        public string ReportAgentName { get; set; }
        /// <summary>
        /// Null until assigned. Adding or removing ids raises no notification.
        /// </summary>
        public List<int> LiveCompareJobId { get; set; }
        public NotificationType NotificationType { get; set; }
        public string exportPath { get; set; }
        /// <summary>
        /// Backing field read by Description; it is declared before use because the getter below
        /// refers to it.
        /// </summary>
        private ReportType reportType;
        private string reportStatus = "";
        public string ReportStatus
        {
            get { return reportStatus; }
            set { reportStatus = value; OnPropertyChanged("ReportStatus"); }

        }
        private string description = "";
        public string Description
        {
            get
            {
                // Same mapping as the status pane, plus LiveCompare, which yields "Live Compare".
                // Other types fall through to the stored text.
                if (reportType == ReportType.ActiveDirectory)
                {
                    description = "Audit and Compliance";
                }
                else if (reportType == ReportType.Permissions)
                {
                    description = "Security Reports";
                }
                else if (reportType == ReportType.Policy)
                {
                    description = "Policy Reports";
                }
                else if (reportType == ReportType.SPInventory)
                {
                    description = "Usage Reports";
                }

                else if (reportType == ReportType.Configuration)
                {
                    description = "Configuration Reports";
                }
                else if (reportType == ReportType.Inventory)
                {
                    description = "Inventory Reports";
                }
                else if (reportType == ReportType.LiveCompare)
                {
                    description = "Live Compare";
                }
                return description;
            }
            set { description = value; OnPropertyChanged("Description"); }
        }

        public ReportType ReportType
        {
            get { return reportType; }
            // Only "ReportType" is raised here. A binding on Description re-reads it only when
            // Description itself is notified.
            set { reportType = value; OnPropertyChanged("ReportType"); }
        }

        /// <summary>
        /// Starts collapsed, so the view-result control stays hidden until set.
        /// </summary>
        private Visibility viewResultVisibility = Visibility.Collapsed;
        public Visibility ViewResultVisibility
        {
            get
            {
                return viewResultVisibility;
            }
            set
            {
                viewResultVisibility = value;
                this.OnPropertyChanged("ViewResultVisibility");
            }
        }
        /// <summary>
        /// Kept as preformatted text; nothing here parses or formats a date.
        /// </summary>
        private string completedOn = "";
        public string CompletedOn
        {
            get
            {
                return completedOn;
            }
            set
            {
                completedOn = value;
                this.OnPropertyChanged("CompletedOn");
            }
        }
    }
}
