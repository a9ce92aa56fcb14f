/*
 * Carries one compared permission level into export as its name alone, shown under the Permission
 * Level label.
 */
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.Windows.Application.Logging;
using System.ComponentModel;
using System;

namespace Pelvera.SPInsight.Core.Compare.ViewExportModels
{
    internal class SitePermissionLevelExportViewModel
    {
        [DisplayName("Permission Level")]
        public string PermissionLevelName { get; set; }

        public SitePermissionLevelExportViewModel()
        {
        }

        /// <summary>
        /// Copies the name when given a source and does nothing on null. Any exception is logged
        /// rather than rethrown, so the caller still gets an object whose name is null.
        /// </summary>
        public SitePermissionLevelExportViewModel(ComparePermissionLevelViewModel compareSite)
        {
            try
            {
                if (compareSite != null)
                {
                    this.PermissionLevelName = compareSite.PermissionLevelName;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CompareSiteGroupExportViewModel", "CompareSiteGroupExportViewModel", ex);
            }
        }
    }
}
