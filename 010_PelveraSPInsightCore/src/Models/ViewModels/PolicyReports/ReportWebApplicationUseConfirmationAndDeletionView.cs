using System.ComponentModel;
using Pelvera.SPInsight.Core.Models.DataModels.PolicyReports;

namespace Pelvera.SPInsight.Core.Models.ViewModels.PolicyReports
{
    /// <summary>
    /// One row of unused-site notification and deletion settings per web application.
    /// </summary>
    public class ReportWebApplicationUseConfirmationAndDeletionView
    {
        /// <summary>
        /// A null source leaves the text values null and both counts at 0.
        /// </summary>
        public ReportWebApplicationUseConfirmationAndDeletionView(ReportWebApplicationUseConfirmationAndDeletion deletion)
        {
            if (deletion != null)
            {
                WebApplication = deletion.WebApplication;
                SendUnusedSiteCollectionEmailNotification = deletion.SendUnusedSiteCollectionEmailNotification;
                // The number of days and the notification count are copied unchanged. The count is
                // held as a double, so a value such as 28 is shown in whatever format the grid
                // uses for doubles.
                SendNotificationsAfterInDays = deletion.SendNotificationsAfterInDays;
                UnconfirmedSiteCollectionDeletionEnabled = deletion.UnconfirmedSiteCollectionDeletionEnabled;
                NumberOfNotificationsBeforeDeletion = deletion.NumberOfNotificationsBeforeDeletion;
               
            }
        }
        /// <summary>
        /// Gets or sets the Web Application
        /// </summary>
        [DisplayName("Web Application")]
        public string WebApplication
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Send Unused SiteCollection Email Notification
        /// </summary>        
        [DisplayName("Send Unused SiteCollection Email Notification")]
        public string SendUnusedSiteCollectionEmailNotification
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Send Notifications After (in Days)
        /// </summary>
        [DisplayName("Send Notifications After (in Days)")]
        public int SendNotificationsAfterInDays
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the UnconfirmedSite Collection DeletionEnabled
        /// </summary>
        [DisplayName("Unconfirmed Site Collection Deletion Enabled")]
        public string UnconfirmedSiteCollectionDeletionEnabled
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Number of Notifications Before Deletion
        /// </summary>
        [DisplayName("Number of Notifications Before Deletion")]
        public double NumberOfNotificationsBeforeDeletion
        {
            get;
            set;
        }
    }
}
