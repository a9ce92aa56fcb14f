/*
 * Holds one compared site feature as a single named value for export, filled from the source in
 * the constructor. If reading it fails, the error is logged and the instance keeps a null name.
 */
using System.ComponentModel;
using System;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Core.Compare.ViewExportModels
{
    class SiteFeatureExportViewModel
    {
        [DisplayName("Site Feature")]
        public string SiteFeatureName { get; set; }

        /// <summary>
        /// Leaves SiteFeatureName null until it is set through the property.
        /// </summary>
        public SiteFeatureExportViewModel()
        {
        }

        public SiteFeatureExportViewModel(CompareSiteFeatureViewModel compareSite)
        {
            try
            {
                if (compareSite != null)
                {
                    this.SiteFeatureName = compareSite.SiteFeatureName;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListViewModel", "ListViewModel", ex);
            }
        }
    }
}
