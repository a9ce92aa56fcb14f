using System.ComponentModel;
using Pelvera.SPInsight.Core.Models.DataModels.PolicyReports;

namespace Pelvera.SPInsight.Core.Models.ViewModels.PolicyReports
{
    /// <summary>
    /// One row of quota and lock state for a site collection.
    /// </summary>
    public class ReportSiteCollectionQuotasAndLocksView
    {
        /// <summary>
        /// A null source leaves the strings null and the three sizes at 0. A missing row therefore
        /// cannot be told apart from a site with no quota.
        /// </summary>
        public ReportSiteCollectionQuotasAndLocksView(ReportSiteCollectionQuotasAndLocks quotas)
        {
            if (quotas != null)
            {
                WebApplication = quotas.WebApplication;
                SiteURL = quotas.SiteURL;
                OwnerLoginName = quotas.OwnerLoginName;
                QuotaTemplate = quotas.QuotaTemplate;
                // The sizes are copied as megabytes, with no conversion. Nothing here checks that
                // the warning level is below the maximum.
                StorageMaximumLevelInMB = quotas.StorageMaximumLevelInMB;
                CurrentStorageUsedInMB = quotas.CurrentStorageUsedInMB;
                StorageWarningLevelInMB = quotas.StorageWarningLevelInMB;
                // The read and write lock states are copied as text.
                ReadLocked = quotas.ReadLocked;
                WriteLocked = quotas.WriteLocked;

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
        /// Gets or sets the Site URL
        /// </summary>
        [DisplayName("Site URL")]
        public string SiteURL
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Owner Login Name
        /// </summary>
        [DisplayName("Owner Login Name")]
        public string OwnerLoginName
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Quota Template
        /// </summary>
        [DisplayName("Quota Template")]
        public string QuotaTemplate
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Storage Maximum Level (in MB)
        /// </summary>
        [DisplayName("Storage Maximum Level (in MB)")]
        public double StorageMaximumLevelInMB
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Current Storage Used (in MB)
        /// </summary>
        [DisplayName("Current Storage Used (in MB)")]
        public double CurrentStorageUsedInMB
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Storage Warning Level (in MB)
        /// </summary>
        [DisplayName("Storage Warning Level (in MB)")]
        public double StorageWarningLevelInMB
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Read Locked
        /// </summary>
        [DisplayName("Read Locked")]
        public string ReadLocked
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Write Locked
        /// </summary>
        [DisplayName("Write Locked")]
        public string WriteLocked
        {
            get;
            set;
        }

    }
}
