/*
 * Holds a web's first and last recorded activity, each given as a date, a user name and a
 * transaction, plus the web's URL and title. The constructor copies the eight values unchanged
 * from the data record. A null record, or an exception while copying, leaves the remaining
 * properties at their defaults.
 */
using Pelvera.SPInsight.Core.Models.DataModels.UsageReports;
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.UsageReports
{
    public class ReportSiteActivityView
    {
        public ReportSiteActivityView(ReportSiteActivity siteActive)
        {
            try
            {
                // Both activity dates are non-nullable, so with a null record they read
                // DateTime.MinValue and the strings stay null.
                if (siteActive != null)
                {
                    this.Web_URL = siteActive.Web_URL;
                    this.Web_Title = siteActive.Web_Title;
                    // The first and last activity dates are copied independently; nothing here
                    // orders or compares them.
                    this.First_Activity_Date = siteActive.First_Activity_Date;
                    this.First_Activity_UserName = siteActive.First_Activity_UserName;
                    this.First_Activity_Transaction = siteActive.First_Activity_Transaction;
                    this.Last_Activity_Date = siteActive.Last_Activity_Date;
                    this.Last_Activity_UserName = siteActive.Last_Activity_UserName;
                    this.Last_Activity_Transaction = siteActive.Last_Activity_Transaction;
                }
            }catch(Exception ex)
            {
            }
        }

        [DisplayName("Web Url")]
        public string Web_URL { get; set; }

        [DisplayName("Web Title")]
        public string Web_Title { get; set; }

        [DisplayName("First Activity Date")]
        public DateTime First_Activity_Date { get; set; }

        [DisplayName("First Activity User Name")]
        public string First_Activity_UserName { get; set; }

        /// <summary>
        /// Transactions are held as text exactly as the record gives them.
        /// </summary>
        [DisplayName("First Activity Transaction")]
        public string First_Activity_Transaction { get; set; }

        [DisplayName("Last Activity Date")]
        public DateTime Last_Activity_Date { get; set; }

        [DisplayName("Last Activity User Name")]
        public string Last_Activity_UserName { get; set; }

        [DisplayName("Last Activity Transaction")]
        public string Last_Activity_Transaction { get; set; }
    }
}
