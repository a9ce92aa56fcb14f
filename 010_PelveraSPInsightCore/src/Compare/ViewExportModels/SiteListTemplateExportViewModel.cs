/*
 * Turns one compared list template into an export row with a single List Template column, copying
 * only the template name.
 */
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.Windows.Application.Logging;
using System.ComponentModel;
using System;

namespace Pelvera.SPInsight.Core.Compare.ViewExportModels
{
    internal class SiteListTemplateExportViewModel
    {
        [DisplayName("List Template")]
        public string ListTemplateName { get; set; }

        public SiteListTemplateExportViewModel()
        {
        }

        /// <summary>
        /// A null argument and an exception while reading the name both leave ListTemplateName
        /// null. The exception goes to the error log and is not rethrown.
        /// </summary>
        public SiteListTemplateExportViewModel(CompareListTemplateViewModel compareSite)
        {
            try
            {
                if (compareSite != null)
                {
                    this.ListTemplateName = compareSite.ListTemplateName;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CompareSiteGroupExportViewModel", "CompareSiteGroupExportViewModel", ex);
            }
        }
    }
}
