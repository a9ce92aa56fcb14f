/*
 * Copies one ReportSiteVisitors row into a labelled display object of six properties. A null row,
 * or an exception during the copy, leaves unassigned properties at their defaults.
 */
using System;
using Pelvera.SPInsight.Core.Models.DataModels.UsageReports;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.UsageReports
{
   public class ReportSiteVisitorsView
    {
        public ReportSiteVisitorsView(ReportSiteVisitors siteVisit)
        {
           try
           {
               if (siteVisit != null)
               {
                   this.Web_URL = siteVisit.Web_URL;

                   this.Web_Title = siteVisit.Web_Title;

                   
                   this.User = siteVisit.User;
                   this.Total_Hits = siteVisit.Total_Hits;
                   // Recent_Day is nullable here, so a row with no recent activity can carry null
                   // instead of a placeholder date. Recent_Day_Hits stays a plain int, defaulting
                   // to zero.
                   this.Recent_Day = siteVisit.Recent_Day;
                    this.Recent_Day_Hits = siteVisit.Recent_Day_Hits;
               }
           }
           catch (Exception ex)
           {
           }

        }

        [DisplayName("Web Url")]
        public string Web_URL { get; set; }

        [DisplayName("Web Title")]
        public string Web_Title { get; set; }

        [DisplayName("User")]
        public string User { get; set; }

        [DisplayName("Total Hits")]
        public int Total_Hits { get; set; }

        [DisplayName("Recent Day")]
        public DateTime? Recent_Day { get; set; }

        [DisplayName("Recent Day Hits")]
        public int Recent_Day_Hits { get; set; }

    }
}
