/*
 * Defines the row shape for a web part utilization report, linking a web part's title and name to
 * the page and web it sits on, with a size.
 */
using System;


using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportWebPartsUtilization
    {
        [Key]
        public int Id { get; set; }
        public int jobId { get; set; }
        public String Web_URL { get; set; }
        public String Web_Title { get; set; }
        public String Web_Part_Title { get; set; }
        public String Web_Part_Name { get; set; }
        public String Web_Page_Title { get; set; }
        public String Web_Page_Url { get; set; }
        /// <summary>
        /// A double, so fractional sizes are kept as given.
        /// </summary>
        public double Size { get; set; }
    }
}
