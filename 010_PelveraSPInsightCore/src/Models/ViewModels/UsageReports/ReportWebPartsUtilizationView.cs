/*
 * Copies one ReportWebPartsUtilization row into five labelled properties describing a web part and
 * the page it sits on. The page URL is built by joining the web URL and the page's own URL.
 */
using System;
using Pelvera.SPInsight.Core.Models.DataModels.UsageReports;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.UsageReports
{
   public class ReportWebPartsUtilizationView
    {
        public ReportWebPartsUtilizationView(ReportWebPartsUtilization webPartUtil)
        {
           try
           {
               if (webPartUtil != null)
               {
                   this.Web_Part_Title = webPartUtil.Web_Part_Title;
                   this.Web_Part_Name = webPartUtil.Web_Part_Name;
                   this.Web_Page_Title = webPartUtil.Web_Page_Title;
                   // Plain concatenation with no separator handling: "A" and "/p" give "A/p". A
                   // null part counts as empty text.
                   this.Web_Page_Url = webPartUtil.Web_URL + webPartUtil.Web_Page_Url;
                   this.Size = webPartUtil.Size;
               }
           }
           catch (Exception ex)
           {
           }
        }

        [DisplayName("Web Part Title")]
        public string Web_Part_Title { get; set; }

        [DisplayName("Web Part Name")]
        public string Web_Part_Name { get; set; }

        [DisplayName("Web Page Title")]
        public string Web_Page_Title { get; set; }

        [DisplayName("Web Page Url")]
        public string Web_Page_Url { get; set; }

        /// <summary>
        /// Size is shown as kilobytes, and the value is passed through unconverted.
        /// </summary>
        [DisplayName("Size (in KB)")]
        public double Size { get; set; }

    }
}
