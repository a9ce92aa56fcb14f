/*
 * Report row tying a web application and its available service applications to one term group,
 * term set and first-level term, all as text under a JobId.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportManagedMetadataCollection
    {
        [Key]
        public Int32 Id { get; set; }
        public Int32 jobId { get; set; }
        public string Web_Application { get; set; }
        public string Available_Service_Applications { get; set; }
        public string Group { get; set; }
        public string Term_Set { get; set; }
        public string Term_Level1 { get; set; }
    }
}
