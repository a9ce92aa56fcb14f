/*
 * Holds one page's monthly hit figures for a web: the web's URL and title, the page URL, the last
 * access date and the total hits. The constructor copies the five values as they are, inside a try
 * block whose catch discards any exception. The lowercase property names match the record's own
 * member names.
 */
using Pelvera.SPInsight.Core.Models.DataModels.UsageReports;
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.UsageReports
{
    public class ReportPageHitsMonthlyUsageView
    {
        public ReportPageHitsMonthlyUsageView(ReportPageHitsMonthlyUsage pageHitsMon)
        {
            try
            {
                // A null record leaves the strings null, lastAccessedDate at DateTime.MinValue and
                // totalHits at 0.
                if (pageHitsMon != null)
                {
                    this.webURL = pageHitsMon.webURL;
                    this.webTitle =  pageHitsMon.webTitle;
                    this.PageURL =  pageHitsMon.PageURL;
                    this.lastAccessedDate =  pageHitsMon.lastAccessedDate;
                    this.totalHits =  pageHitsMon.totalHits;
                }
            }catch(Exception ex)
            {
            }
        }

        [DisplayName("Web Url")]
        public string webURL { get; set; }

        [DisplayName("Web Title")]
        public string webTitle { get; set; }

        [DisplayName("Page Url")]
        public string PageURL { get; set; }

        [DisplayName("Last Accessed Date")]
        public DateTime lastAccessedDate { get; set; }

        /// <summary>
        /// The total is copied from the record, not summed here.
        /// </summary>
        [DisplayName("Total Hits")]
        public Int32 totalHits { get; set; }
    }
}
