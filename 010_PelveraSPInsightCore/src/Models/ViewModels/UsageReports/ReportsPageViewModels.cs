/*
 * Three display forms built from three page-level data records: page hit totals with a
 * most-recent-day count, individual page visits, and publishing pages paired with their layouts.
 * Each constructor copies values across unchanged. The one derived value is the visit view's
 * Page_URL, built by joining the record's site URL and page URL. Every constructor skips the copy
 * on a null record and discards any exception thrown during it.
 */
using Pelvera.SPInsight.Core.Models.DataModels.UsageReports;
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.UsageReports
{
    /// <summary>
    /// Carries the same five hit columns as ReportSiteHitsSummaryView, with matching names and
    /// labels, plus File_URL.
    /// </summary>
    public class ReportPageHitsView
    {
        public ReportPageHitsView(ReportPageHits pageHit)
        {
            try
            {
                if (pageHit != null)
                {
                    this.Web_URL = pageHit.Web_URL;
                    this.Web_Title = pageHit.Web_Title;
                    this.File_URL = pageHit.File_URL;
                    this.Total_Hits = pageHit.Total_Hits;
                    this.Recent_Day = pageHit.Recent_Day;
                    this.Recent_Day_Hits = pageHit.Recent_Day_Hits;
                }
            }catch(Exception ex)
            {
            }
        }

        [DisplayName("Web Url")]
        public string Web_URL { get; set; }

        [DisplayName("Web Title")]
        public string Web_Title { get; set; }

        [DisplayName("File Url")]
        public string File_URL { get; set; }

        [DisplayName("Total Hits")]
        public int Total_Hits { get; set; }

        /// <summary>
        /// Nullable, so with a null record it stays null while both hit counts stay 0.
        /// </summary>
        [DisplayName("Recent Day")]
        public DateTime? Recent_Day { get; set; }

        [DisplayName("Recent Day Hits")]
        public int Recent_Day_Hits { get; set; }
    }

    /// <summary>
    /// Has no Site_URL property; the site part appears only inside the combined Page_URL.
    /// </summary>
    public class ReportPageVisitsView
    {
        public ReportPageVisitsView(ReportPageVisits pageVisit)
        {
            try
            {
                if (pageVisit != null)
                {
                    this.Web_Application = pageVisit.Web_Application;
                    // Plain string concatenation with no separator added. A Site_URL of "/sites/a"
                    // and a Page_URL of "/Pages/home.aspx" give "/sites/a/Pages/home.aspx", so the
                    // record must supply exactly one slash between the two parts. A null part
                    // counts as empty, so two nulls give an empty string, not null.
                    this.Page_URL = pageVisit.Site_URL + pageVisit.Page_URL;
                    this.User = pageVisit.User;
                    this.Client_IP_Address = pageVisit.Client_IP_Address;
                    this.Visited_Date = pageVisit.Visited_Date;
                }
            }catch(Exception ex)
            {
            }
        }

        [DisplayName("Web Application")]
        public string Web_Application { get; set; }

        [DisplayName("Page Url")]
        public string Page_URL { get; set; }

        [DisplayName("User")]
        public string User { get; set; }

        [DisplayName("Client IP Address")]
        public string Client_IP_Address { get; set; }

        /// <summary>
        /// Non-nullable, so it stays DateTime.MinValue if the record is null.
        /// </summary>
        [DisplayName("Visited Date")]
        public DateTime Visited_Date { get; set; }
    }

    /// <summary>
    /// Page and layout details sit side by side in one row, each with its own size.
    /// </summary>
    public class ReportPublishingPagesAndLayoutsView
    {
        public ReportPublishingPagesAndLayoutsView(ReportPublishingPagesAndLayouts publishPage)
        {
            try
            {
                if (publishPage != null)
                {
                    this.Page_URL = publishPage.Page_URL;
                    this.Page_Title = publishPage.Page_Title;
                    // Size and Layout_Size are ints copied without conversion, so the "in KB"
                    // labels hold only if the record already stores kilobytes.
                    this.Size = publishPage.Size;
                    this.Last_Modified_Date = publishPage.Last_Modified_Date;
                    this.Last_Modified_By = publishPage.Last_Modified_By;
                    this.Layout_URL = publishPage.Layout_URL;
                    this.Layout_Title = publishPage.Layout_Title;
                    this.Layout_Name = publishPage.Layout_Name;
                    this.Layout_Size = publishPage.Layout_Size;
                    // Last_Update is a string, unlike Last_Modified_Date, so it shows the record's
                    // text as given rather than a DateTime.
                    this.Last_Update = publishPage.Last_Update;
                    // Modified_By and Last_Modified_By come from two distinct record fields and
                    // are never filled from one another.
                    this.Modified_By = publishPage.Modified_By;
                }
            }catch(Exception ex)
            {
            }
        }

        [DisplayName("Page Url")]
        public string Page_URL { get; set; }

        [DisplayName("Page Title")]
        public string Page_Title { get; set; }

        [DisplayName("Size (in KB)")]
        public int Size { get; set; }

        [DisplayName("Last Modified Date")]
        public DateTime Last_Modified_Date { get; set; }

        [DisplayName("Last Modified By")]
        public string Last_Modified_By { get; set; }

        [DisplayName("Layout Url")]
        public string Layout_URL { get; set; }

        [DisplayName("Layout Title")]
        public string Layout_Title { get; set; }

        [DisplayName("Layout Name")]
        public string Layout_Name { get; set; }

        [DisplayName("Layout Size (in KB)")]
        public int Layout_Size { get; set; }

        [DisplayName("Last Update")]
        public string Last_Update { get; set; }

        [DisplayName("Modified By")]
        public string Modified_By { get; set; }
    }
}
