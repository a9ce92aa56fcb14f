/*
 * Wraps one ReportSiteUsageSummary row in a flat object whose properties carry DisplayName labels,
 * which TypeDescriptor-based consumers use as display names. The constructor copies twelve fields
 * across unchanged, so the view holds exactly the values the data model had when it was built.
 */
using System;
using System.Collections.Generic;
using Pelvera.SPInsight.Core.Models.DataModels.UsageReports;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.UsageReports
{
   public class ReportSiteUsageSummaryView
    {
        public ReportSiteUsageSummaryView(ReportSiteUsageSummary siteUsage)
        {
           // If any assignment throws, the exception is caught and discarded. Properties after
           // that point keep their defaults and the caller is not told.
           try
           {
               // A null row leaves every property at its default: null strings, zero counts, zero
               // storage and default DateTime values.
               if (siteUsage != null)
               {
                   this.Web_URL = siteUsage.Web_URL;

                   this.Web_Title = siteUsage.Web_Title;

                   this.Created_Date = siteUsage.Created_Date;
                   this.Modified_Date = siteUsage.Modified_Date;
                   this.Number_Of_Sub_Webs = siteUsage.Number_Of_Sub_Webs;
                   this.Number_Of_Lists_Items = siteUsage.Number_Of_Lists_Items;
                   this.Storage = siteUsage.Storage;
                   this.Total_Page_Views = siteUsage.Total_Page_Views;
                   this.Total_Hits = siteUsage.Total_Hits;
                   this.Number_Of_Visited_Users = siteUsage.Number_Of_Visited_Users;
                   this.User = siteUsage.User;
                   this.User_Hits = siteUsage.User_Hits;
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

        [DisplayName("Created Date")]
        public DateTime Created_Date { get; set; }

        [DisplayName("Modified Date")]
        public DateTime Modified_Date { get; set; }

        [DisplayName("Number of Sub-webs")]
        public int Number_Of_Sub_Webs { get; set; }

        [DisplayName("Number of List Items")]
        public int Number_Of_Lists_Items { get; set; }

        /// <summary>
        /// The MB in the label is not enforced here. Storage is passed through as is, so the data
        /// model must already hold megabytes.
        /// </summary>
        [DisplayName("Storage (in MB)")]
        public double Storage { get; set; }

        [DisplayName("Total Page Views")]
        public int Total_Page_Views { get; set; }

        [DisplayName("Total Hits")]
        public int Total_Hits { get; set; }

        [DisplayName("Number of Visited Users")]
        public int Number_Of_Visited_Users { get; set; }

        [DisplayName("User")]
        public string User { get; set; }

        [DisplayName("User Hits")]
        public int User_Hits { get; set; }

    }
}
