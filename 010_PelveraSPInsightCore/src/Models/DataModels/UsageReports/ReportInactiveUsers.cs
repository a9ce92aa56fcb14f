/*
 * Report row for one user on a web, with the user's groups as text and a last visit date that may
 * be null.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportInactiveUsers
    {
        [Key]
        public Int32 Id { get; set; }
        public string Web_URL { get; set; }
        public string Web_Title { get; set; }
        public string UserName { get; set; }
        public string Login_Name { get; set; }
        public string Groups { get; set; }
        /// <summary>
        /// Null here means no visit date is recorded, unlike the non-nullable dates elsewhere,
        /// which default to DateTime.MinValue.
        /// </summary>
        public Nullable<DateTime> LastVisitedDate { get; set; }
        public Int32 jobId { get; set; }
    }
}
