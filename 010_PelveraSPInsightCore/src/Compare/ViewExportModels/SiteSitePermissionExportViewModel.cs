/*
 * Wraps one compared site permission as an export row holding only its name, under the Site
 * Permission label.
 */
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.Windows.Application.Logging;
using System.ComponentModel;
using System;

namespace Pelvera.SPInsight.Core.Compare.ViewExportModels
{
    internal class SiteSitePermissionExportViewModel
    {
        [DisplayName("Site Permission")]
        public string SitePermissionName { get; set; }

        /// <summary>
        /// Produces an empty row whose name can be assigned later.
        /// </summary>
        public SiteSitePermissionExportViewModel()
        {
        }

        public SiteSitePermissionExportViewModel(CompareSitePermissionViewModel compareSite)
        {
            try
            {
                // Null input is skipped, so the row keeps a null name.
                if (compareSite != null)
                {
                    this.SitePermissionName = compareSite.SitePermissionName;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CompareSiteGroupExportViewModel", "CompareSiteGroupExportViewModel", ex);
            }
        }
    }
}
