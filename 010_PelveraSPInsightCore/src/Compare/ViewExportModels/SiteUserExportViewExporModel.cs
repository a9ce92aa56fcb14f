/*
 * Maps one compared user to an export row, copying the source's UserName into SiteUserName, which
 * is labelled Site User.
 */
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.Windows.Application.Logging;
using System.ComponentModel;
using System;

namespace Pelvera.SPInsight.Core.Compare.ViewExportModels
{
    internal class SiteUserExportViewExporModel
    {
        [DisplayName("Site User")]
        public string SiteUserName { get; set; }

        public SiteUserExportViewExporModel()
        {

        }
        /// <summary>
        /// With null input, or if reading UserName throws, SiteUserName stays null and construction
        /// still completes. The exception is only logged.
        /// </summary>
        public SiteUserExportViewExporModel(CompareUserViewModel compareSite)
        {
            try
            {
                if (compareSite != null)
                {
                    this.SiteUserName = compareSite.UserName;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CompareSiteGroupExportViewModel", "CompareSiteGroupExportViewModel", ex);
            }
        }
    }
}
