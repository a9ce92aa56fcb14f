using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    /// <summary>
    /// One row per job (scan, report, compare or dashboard request) sent to an agent.
    /// </summary>
    public partial class Job
    {
        [Key]
        public int uniqueId { get; set; }
        public DateTime? JobStarted { get; set; }
        public DateTime? JobEnded { get; set; }
        public string SiteCollectionUrl { get; set; }
        public int JobId { get; set; }
        public string JobName { get; set; }
        public string JobStatus { get; set; }
        public string JobType { get; set; }
        public Pelvera.SPInsight.Core.TaskStatus Status { get; set; }
        public int statusCount { get; set; }
        public string TaskName { get; set; }
        public string TaskResult { get; set; }
        public string URL { get; set; }
        public string UserName { get; set; }
        /// <summary>
        /// The content database report rows of this job (column ReportInfo_JobId of that table).
        /// </summary>
        public virtual ICollection<Pelvera.SPInsight.Core.Models.DataModels.UsageReports.ReportContentDatabases> ReportContentDatabases { get; set; }
    }
}
