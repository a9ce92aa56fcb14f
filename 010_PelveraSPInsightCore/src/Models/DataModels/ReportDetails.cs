/*
 * Entity describing a report request: the agent, report name, target URL, scope, date range as
 * both text and day count, start and end dates, the requesting user, and the report start date.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    public class ReportDetails
    {
        [Key]
        public int id { get; set; }
        public string AgentName { get; set; }
        public string reportName { get; set; }
        public string Url { get; set; }
        /// <summary>
        /// Scope is a plain int with no enum here, so its meaning lives in the code that sets it.
        /// </summary>
        public int Scope { get; set; }
        public string dateRange { get; set; }
        public int days { get; set; }
        public DateTime startDate { get; set; }
        public DateTime endDate { get; set; }
        public string userName { get; set; }
        public string UserID { get; set; }
        public DateTime reportStartDate { get; set; }
    }
}
