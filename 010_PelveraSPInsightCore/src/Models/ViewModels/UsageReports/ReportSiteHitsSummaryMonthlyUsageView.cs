using Pelvera.SPInsight.Core.Models.DataModels.UsageReports;
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.UsageReports
{
    /// <summary>
    /// One row of the monthly site hits report. It maps the source's camel-case webURL, webTitle
    /// and totalHits onto underscored names.
    /// </summary>
    public class ReportSiteHitsSummaryMonthlyUsageView
    {
        /// <summary>
        /// A null record yields null strings and Total_Hits 0. Copy failures are swallowed.
        /// </summary>
        public ReportSiteHitsSummaryMonthlyUsageView(ReportSiteHitsSummaryMonthlyUsage siteMonth)
        {
            try
            {
                if (siteMonth != null)
                {
                    this.Web_URL = siteMonth.webURL;
                    this.Web_Title =  siteMonth.webTitle;
                    this.Total_Hits = siteMonth.totalHits;
                }
            }catch(Exception ex)
            {
            }
        }

        [DisplayName("Web Url")]
        public string Web_URL { get; set; }

        [DisplayName("Web Title")]
        public string Web_Title { get; set; }

        [DisplayName("Total Hits")]
        public int Total_Hits { get; set; }
    }
}
