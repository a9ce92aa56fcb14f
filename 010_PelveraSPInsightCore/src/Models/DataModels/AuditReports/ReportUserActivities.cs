/*
 * One user visit, holding the URL, title, user name, visit time and a type string.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.AuditReports
{
    public class ReportUserActivities
    {
        /// <summary>
        /// These are spelled id and jobID, unlike Id and jobId in the sibling rows.
        /// </summary>
        [Key]
        public int id { get; set; }
        public int jobID { get; set; }
        public string Url { get; set; }
        public string Title { get; set; }
        public string UserName { get; set; }
        public DateTime VisitedOn { get; set; }
        public string Type { get; set; }
    }
}
