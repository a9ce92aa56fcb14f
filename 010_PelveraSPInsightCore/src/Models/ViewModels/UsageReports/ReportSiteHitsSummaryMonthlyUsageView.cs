using Pelvera.SPInsight.Core.Models.DataModels.UsageReports;
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.UsageReports
{
    /// <summary>
    /// One row of the monthly site hits report, named as the columns of the job's table.
    /// </summary>
    public class ReportSiteHitsSummaryMonthlyUsageView
    {
        /// <summary>
        /// A null record yields null strings and totalHits 0. Copy failures are swallowed.
        /// </summary>
        public ReportSiteHitsSummaryMonthlyUsageView(ReportSiteHitsSummaryMonthlyUsage siteMonth)
        {
            try
            {
                if (siteMonth != null)
                {
                    this.webURL = siteMonth.webURL;
                    this.webTitle =  siteMonth.webTitle;
                    this.totalHits = siteMonth.totalHits;
                }
            }catch(Exception ex)
            {
            }
        }

        [DisplayName("Web Url")]
        public string webURL { get; set; }

        [DisplayName("Web Title")]
        public string webTitle { get; set; }

        [DisplayName("Total Hits")]
        public int totalHits { get; set; }
    }
}
