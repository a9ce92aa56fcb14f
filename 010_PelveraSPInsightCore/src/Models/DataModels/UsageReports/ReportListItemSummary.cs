/*
 * Report row for one list item. It records who created and modified the item and when, its content
 * type, attachment and published-version flags as text, and its size as a double.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportListItemSummary
    {
        [Key]
        public Int32 Id { get; set; }
        public Int32 jobId { get; set; }
        public string Base_Template { get; set; }
        public string Item_URL { get; set; }
        public string Item_Name { get; set; }
        public string Created_By { get; set; }
        public DateTime Created_Date { get; set; }
        public string Modified_By { get; set; }
        public DateTime Modified_Date { get; set; }
        public string Has_Published_Version { get; set; }
        public string Content_Type { get; set; }
        public string Attachments { get; set; }
        public double Size { get; set; }
    }
}
