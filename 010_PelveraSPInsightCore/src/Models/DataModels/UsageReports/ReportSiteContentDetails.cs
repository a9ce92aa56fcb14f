/*
 * Defines the row shape for a site content details report. Each instance relates a URL and title
 * to list item counts, a share value and a content type ID.
 */
using System;

using System.ComponentModel.DataAnnotations;


namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportSiteContentDetails
    {
        [Key]
        public int Id { get; set; }
        public String Url { get; set; }
        public String Title { get; set; }
        public int List_Item_Usage_Count { get; set; }
        public int Total_List_Items_Count { get; set; }
        /// <summary>
        /// A float that is stored as given; nothing here derives it from the two counts above.
        /// </summary>
        public float List_Items_Share { get; set; }
        public String Content_Type_ID { get; set; }
        public int jobId { get; set; }
    }
}
