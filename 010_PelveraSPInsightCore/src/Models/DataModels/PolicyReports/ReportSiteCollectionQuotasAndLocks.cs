/*
 * Policy report row for one site collection's quota and lock state within a web application. It
 * records the owner login, quota template, maximum, current and warning storage in MB, and read
 * and write lock flags as text.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.PolicyReports
{
    public class ReportSiteCollectionQuotasAndLocks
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
        public string SiteURL
        {
            get;
            set;
        }
        public string OwnerLoginName
        {
            get;
            set;
        }
        public string QuotaTemplate
        {
            get;
            set;
        }
        /// <summary>
        /// Storage values are non-nullable doubles in MB, so an unread value appears as 0.
        /// </summary>
        public double StorageMaximumLevelInMB
        {
            get;
            set;
        }
        public double CurrentStorageUsedInMB
        {
            get;
            set;
        }
        public double StorageWarningLevelInMB
        {
            get;
            set;
        }
        public string ReadLocked
        {
            get;
            set;
        }
        public string WriteLocked
        {
            get;
            set;
        }
        public int jobID { get; set; }
    }
}
