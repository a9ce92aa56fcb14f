using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    /// <summary>
    /// An IIS log entry collected for the usage reports.
    /// </summary>
    public partial class ReportIISLogEntries
    {
        [Key]
        public int uniqueId { get; set; }
        public DateTime date { get; set; }
        public string time { get; set; }
        public string cip { get; set; }
        public string uristem { get; set; }
        public string uriQuery { get; set; }
        public string username { get; set; }
        public int jobId { get; set; }
        /// <summary>The request's method (cs-method), counted into ReportUsageHitsTables.GetMethodCount.</summary>
        [System.ComponentModel.DataAnnotations.Schema.NotMapped]
        public string method { get; set; }
    }
}
