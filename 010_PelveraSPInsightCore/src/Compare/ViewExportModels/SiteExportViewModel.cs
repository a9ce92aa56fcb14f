/*
 * Reduces one compared site to its Url for export, copying it in the constructor and logging any
 * error instead of passing it on.
 */
using Pelvera.SPInsight.Core.Compare.ViewModels;
using System.ComponentModel;
using System;
using Microsoft.SharePoint.Client;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Core.Compare.ViewExportModels
{
    class SiteExportViewModel
    {
        [DisplayName("Url")]
        public string Url { get; set; }

        public SiteExportViewModel(CompareSiteViewModel compareSite)
        {
            try
            {
                // A null source gives a row whose Url stays null, with no exception.
                if (compareSite != null)
                {
                    this.Url = compareSite.Url;  

                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListViewModel", "ListViewModel", ex);
            }
        }
    }
}
