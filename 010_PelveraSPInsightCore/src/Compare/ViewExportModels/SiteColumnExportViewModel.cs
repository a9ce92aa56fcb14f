/*
 * Flattens one compared site content type into a row holding only its name, labelled by the
 * DisplayName attribute. The copying constructor reads just that name and logs any failure instead
 * of throwing it.
 */
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.Windows.Application.Logging;
using System.ComponentModel;
using System;

namespace Pelvera.SPInsight.Core.Compare.ViewExportModels
{
    internal class SiteColumnExportViewModel
    {
        [DisplayName("Site Column")]
        public string SiteContentTypeName { get; set; }

        public SiteColumnExportViewModel()
        {

        }
        public SiteColumnExportViewModel(CompareSiteContentTypeViewModel compareSite)
        {
            try
            {
                if (compareSite != null)
                {
                    this.SiteContentTypeName = compareSite.SiteContentTypeName;

                }
            }
            catch (Exception ex)
            {
                // Because the exception is swallowed here, construction still succeeds and
                // SiteContentTypeName is left null.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CompareSiteGroupExportViewModel", "CompareSiteGroupExportViewModel", ex);
            }
        }
    }
}
