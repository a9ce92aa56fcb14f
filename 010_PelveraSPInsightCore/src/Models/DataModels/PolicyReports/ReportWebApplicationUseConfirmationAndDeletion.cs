/*
 * Policy report row holding a web application's unused-site notification and deletion settings. It
 * records whether notices are sent, after how many days, whether unconfirmed deletion is enabled,
 * and how many notices come before deletion.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.PolicyReports
{
    public class ReportWebApplicationUseConfirmationAndDeletion
    {
        [Key]
        public int ID
        {
            get;
            set;
        }
        public string WebApplication
        {
            get;
            set;
        }
        public string SendUnusedSiteCollectionEmailNotification
        {
            get;
            set;
        }
        public int SendNotificationsAfterInDays
        {
            get;
            set;
        }
        public string UnconfirmedSiteCollectionDeletionEnabled
        {
            get;
            set;
        }
        /// <summary>
        /// Held as double, while the day interval above is int.
        /// </summary>
        public double NumberOfNotificationsBeforeDeletion
        {
            get;
            set;
        }
        public int jobID { get; set; }
    }
}
