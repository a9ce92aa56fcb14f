using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    /// <summary>
    /// Usage hits per URL and user, read by the usage reports (the nine columns keep this order).
    /// </summary>
    public partial class ReportUsageHitsTables
    {
        [Key]
        public int Id { get; set; }
        public string URL { get; set; }
        public string UserName { get; set; }
        public int TotalHits { get; set; }
        public DateTime RecentDate { get; set; }
        public int RecentDayHits { get; set; }
        public int Last31DayHits { get; set; }
        public int GetMethodCount { get; set; }
        public int jobId { get; set; }
    }
}
