/*
 * Report row for one content type: its name, id, parent, group and where it was created, with a
 * nullable usage count and a JobId.
 */
using System.ComponentModel.DataAnnotations;
using System;
namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportContentTypeUtilization
    {
        [Key]
        public Int32 Id { get; set; }
        public string Content_Type { get; set; }
        public string Content_Type_ID { get; set; }
        public string Parent_Name { get; set; }
        public string Group_Name { get; set; }
        public string Created_In { get; set; }
        /// <summary>
        /// Nullable, so a row can record that no count was taken, which is distinct from a count of
        /// 0.
        /// </summary>
        public Nullable<Int32> Usage_Count { get; set; }
        public Int32 jobId { get; set; }
    }
}
