/*
 * Defines the row shape for a report on publishing pages and their layouts: each instance holds
 * one page's URL, title, size and last change beside a layout's URL, title, name and size. Every
 * row also carries an int jobId.
 */
using System;

using System.ComponentModel.DataAnnotations;


namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportPublishingPagesAndLayouts
    {
        [Key]
        public int Id { get; set; }
        public String Page_URL { get; set;}
        public String Page_Title { get; set; }
        public int Size { get; set; }
        public DateTime Last_Modified_Date { get; set; }
        public String Last_Modified_By { get; set; }
        public String Layout_URL { get; set; }
        public String Layout_Title { get; set; }
        public String Layout_Name { get; set; }
        public int Layout_Size { get; set; }
        /// <summary>
        /// Kept as a string, unlike Last_Modified_Date, so no date parsing or range check applies
        /// to this value.
        /// </summary>
        public String Last_Update { get; set; }
        public String Modified_By { get; set; }
        public int jobId { get; set; }
    }
}
