/*
 * Holds a web's total hits and the hit count for its most recent day, alongside its URL and title.
 * The constructor copies the five values unchanged from the data record, inside a try block whose
 * catch discards any exception.
 */
using Pelvera.SPInsight.Core.Models.DataModels.UsageReports;
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.UsageReports
{
    public class ReportSiteHitsSummaryView
    {
        public ReportSiteHitsSummaryView(ReportSiteHitsSummary siteHit)
        {
            try
            {
                // If the record is null, Recent_Day stays null, both hit counts stay 0 and the
                // strings stay null.
                if (siteHit != null)
                {
                    this.Web_URL = siteHit.Web_URL;
                    this.Web_Title = siteHit.Web_Title;
                    this.Total_Hits = siteHit.Total_Hits;
                    this.Recent_Day = siteHit.Recent_Day;
                    this.Recent_Day_Hits = siteHit.Recent_Day_Hits;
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

        /// <summary>
        /// Nullable, so a missing most-recent day can be shown as empty while its hit count, an
        /// int, still reads a number.
        /// </summary>
        [DisplayName("Recent Day")]
        public DateTime? Recent_Day { get; set; }

        [DisplayName("Recent Day Hits")]
        public int Recent_Day_Hits { get; set; }
    }
}
