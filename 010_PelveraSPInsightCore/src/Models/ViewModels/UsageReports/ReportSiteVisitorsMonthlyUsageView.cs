/*
 * Copies one ReportSiteVisitorsMonthlyUsage row into a display object with DisplayName labels on
 * five properties. There is no computation, and a null row leaves all properties at their
 * defaults.
 */
using System;
using Pelvera.SPInsight.Core.Models.DataModels.UsageReports;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.UsageReports
{
   public class ReportSiteVisitorsMonthlyUsageView
    {
        public ReportSiteVisitorsMonthlyUsageView(ReportSiteVisitorsMonthlyUsage sitevisitMon)
        {
           try
           {
               if (sitevisitMon != null)
               {
                   this.webURL = sitevisitMon.webURL;

                   this.webTitle = sitevisitMon.webTitle;

                   // The source member is named user, but the view exposes it as UserName. Both
                   // still display as "User".
                   this.UserName = sitevisitMon.user;
                   this.lastAccessedDate = sitevisitMon.lastAccessedDate;
                   this.totalHits = sitevisitMon.totalHits;


               }
           }
           catch (Exception ex)
           {
           }

        }

        [DisplayName("Web Url")]
        public string webURL { get; set; }

        [DisplayName("Web Title")]
        public string webTitle { get; set; }

        [DisplayName("User")]
        public string UserName { get; set; }

        [DisplayName("Last Accessed Date")]
        public DateTime lastAccessedDate { get; set; }

        [DisplayName("Total Hits")]
        public int totalHits { get; set; }

    }
}
