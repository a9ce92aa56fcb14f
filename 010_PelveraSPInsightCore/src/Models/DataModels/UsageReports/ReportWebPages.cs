/*
 * Defines the row shape for a web pages report. Each instance pairs one page's title, URL, author,
 * web part title, dates and sizes with the web that holds it.
 */
using System;

using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportWebPages
    {
        [Key]
        public int Id { get; set; }
        public int jobId { get; set; }
        public String Web_URL { get; set; }
        public String Web_Title { get; set; }
        public String Web_Page_Title { get; set; }
        public String Web_Page_URL { get; set; }
        public String Author { get; set; }
        public String Web_Part_Title { get; set; }
        public DateTime Created_On { get; set; }
        public DateTime Last_Modified { get; set; }
        /// <summary>
        /// Page_Size and Total_Size are separate doubles; nothing in this type computes one from
        /// the other.
        /// </summary>
        public double Page_Size { get; set; }
        public double Total_Size { get; set; }
    }
}
