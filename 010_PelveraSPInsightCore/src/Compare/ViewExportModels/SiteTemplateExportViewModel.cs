/*
 * Reduces one compared site template to its name for export, copying it once in the constructor
 * and logging, not throwing, any error raised along the way.
 */
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.Windows.Application.Logging;
using System.ComponentModel;
using System;

namespace Pelvera.SPInsight.Core.Compare.ViewExportModels
{
    internal class SiteTemplateExportViewModel
    {
        [DisplayName("Site Template")]
        public string SiteTemplateName { get; set; }

        public SiteTemplateExportViewModel()
        {
        }

        public SiteTemplateExportViewModel(CompareSiteTemplateViewModel compareSite)
        {
            try
            {
                if (compareSite != null)
                {
                    // On a null source this assignment is skipped and SiteTemplateName stays null.
                    this.SiteTemplateName = compareSite.SiteTemplateName;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CompareSiteGroupExportViewModel", "CompareSiteGroupExportViewModel", ex);
            }
        }
    }
}
