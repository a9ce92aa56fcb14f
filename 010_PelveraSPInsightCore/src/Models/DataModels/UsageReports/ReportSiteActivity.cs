/*
 * Defines the row shape for a site activity report. Each instance records, for one web, the date,
 * user name and transaction of its first and of its last activity.
 */
using System;

using System.ComponentModel.DataAnnotations;


namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportSiteActivity
    {
        [Key]
        public int Id { get; set; }
        public int jobId { get; set; }
        public String Web_URL { get; set; }
        public String Web_Title { get; set; }
        /// <summary>
        /// Both activity dates are non-nullable, so a row built without them holds
        /// DateTime.MinValue rather than null.
        /// </summary>
        public DateTime First_Activity_Date { get; set; }
        public String First_Activity_UserName { get; set; }
        public String First_Activity_Transaction { get; set; }
        public DateTime Last_Activity_Date { get; set; }
        public String Last_Activity_UserName { get; set; }
        public String Last_Activity_Transaction { get; set; }
    }
}
