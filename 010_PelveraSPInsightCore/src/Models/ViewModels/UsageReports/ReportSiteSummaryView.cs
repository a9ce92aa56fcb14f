/*
 * Holds one web's summary: URL, title, author, creation and last-modified dates, own and
 * cumulative size, and seven counts (sub-webs, users, groups, lists, alerts, content types and
 * site columns). The constructor copies the fourteen values unchanged from the data record inside
 * a try block whose catch discards any exception.
 */
using Pelvera.SPInsight.Core.Models.DataModels.UsageReports;
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.UsageReports
{
    public class ReportSiteSummaryView
    {
        public ReportSiteSummaryView(ReportSiteSummary siteSum)
        {
            try
            {
                // A null record leaves the sizes at 0.0, the counts at 0, both dates at
                // DateTime.MinValue and the strings null.
                if (siteSum != null)
                {
                    this.Web_URL = siteSum.Web_URL;
                    this.Web_Title = siteSum.Web_Title;
                    this.Author = siteSum.Author;
                    this.Created_Date = siteSum.Created_Date;
                    this.Last_Item_Modified_Date = siteSum.Last_Item_Modified_Date;
                    // Sizes are copied without conversion while their labels say MB, so the record
                    // must already hold megabytes. For example, a record value of 12.5 is shown as
                    // 12.5 under "Web Size (in MB)".
                    this.Web_Size = siteSum.Web_Size;
                    // Cumulative_Size is taken from the record, not summed over sub-webs here, so
                    // it is only as complete as the source value.
                    this.Cumulative_Size = siteSum.Cumulative_Size;
                    // Each count is copied as is; none is derived from the others.
                    this.Number_Of_Sub_Webs = siteSum.Number_Of_Sub_Webs;
                    this.Number_Of_Users = siteSum.Number_Of_Users;
                    this.Number_Of_Groups = siteSum.Number_Of_Groups;
                    this.Number_Of_Lists = siteSum.Number_Of_Lists;
                    this.Number_Of_Alerts = siteSum.Number_Of_Alerts;
                    this.Number_Of_Content_Types= siteSum.Number_Of_Content_Types;
                    this.Number_Of_Site_Columns = siteSum.Number_Of_Site_Columns;
                }
            }catch(Exception ex)
            {
            }
        }

        [DisplayName("Web Url")]
        public string Web_URL { get; set; }

        [DisplayName("Web Title")]
        public string Web_Title { get; set; }

        [DisplayName("Author")]
        public string Author { get; set; }

        [DisplayName("Created Date")]
        public DateTime Created_Date { get; set; }

        [DisplayName("Last Item Modified Date")]
        public DateTime Last_Item_Modified_Date { get; set; }

        [DisplayName("Web Size (in MB)")]
        public Double Web_Size { get; set; }

        [DisplayName("Cumulative Size (in MB)")]
        public Double Cumulative_Size { get; set; }

        [DisplayName("Number of Sub-webs")]
        public int Number_Of_Sub_Webs { get; set; }

        [DisplayName("Number of Users")]
        public int Number_Of_Users { get; set; }

        [DisplayName("Number of Groups")]
        public int Number_Of_Groups { get; set; }
                
        [DisplayName("Number of Lists")]
        public int Number_Of_Lists { get; set; }
        
        [DisplayName("Number of Alerts")]
        public int Number_Of_Alerts { get; set; }
        
        [DisplayName("Number of Content Types")]
        public int Number_Of_Content_Types { get; set; }
        
        [DisplayName("Number of Site Columns")]
        public int Number_Of_Site_Columns { get; set; }
    }
}
