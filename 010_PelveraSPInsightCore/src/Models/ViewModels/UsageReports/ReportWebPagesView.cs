/*
 * Copies one ReportWebPages row into eight labelled properties. It builds the page URL by joining
 * the web URL and the page URL, and passes the titles, author, dates and sizes through unchanged.
 */
using System;
using Pelvera.SPInsight.Core.Models.DataModels.UsageReports;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.UsageReports
{
   public class ReportWebPagesView
    {
        public ReportWebPagesView(ReportWebPages webPage)
        {
           try
           {
               // A null row leaves the URL and other strings null, the dates at their defaults and
               // both sizes at zero.
               if (webPage != null)
               {                    
                   this.Web_Page_Title = webPage.Web_Page_Title;
                   // The two parts are joined with plain string concatenation, with no separator
                   // added or removed. For example, "A" and "/p" give "A/p". If one side is null,
                   // it counts as empty, so the result is just the other part.
                   this.Web_Page_URL = webPage.Web_URL + webPage.Web_Page_URL;                   
                   this.Author = webPage.Author;
                   this.Web_Part_Title = webPage.Web_Part_Title;
                   this.Created_On = webPage.Created_On;
                   this.Last_Modified = webPage.Last_Modified;
                   this.Page_Size = webPage.Page_Size;
                   this.Total_Size = webPage.Total_Size;

               }
           }
           catch (Exception ex)
           {
           }
        }

        [DisplayName("Page Title")]
        public string Web_Page_Title { get; set; }

        [DisplayName("Page Url")]
        public string Web_Page_URL { get; set; }

        [DisplayName("Author")]
        public string Author { get; set; }

        [DisplayName("Web Part Title")]
        public string Web_Part_Title { get; set; }

        [DisplayName("Created On")]
        public DateTime Created_On { get; set; }

        [DisplayName("Last Modified")]
        public DateTime Last_Modified { get; set; }

        /// <summary>
        /// Page_Size and Total_Size are labelled in KB, but no conversion is done here. The data
        /// model must already supply kilobytes.
        /// </summary>
        [DisplayName("Page Size (in KB)")]
        public double Page_Size { get; set; }

        [DisplayName("Total Size (in KB)")]
        public double Total_Size { get; set; }

    }
}
