/*
 * Security report row for a deleted-site permission entry: the object's URL, title, type, where
 * its permission is inherited from, its permission levels and the login name, tied to a job.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.SecurityReports
{
    public class ReportDeletedSiteDetails
    {
        [Key]
        public int Id { get; set; }
        public string URL { get; set; }
        public string Title { get; set; }
        public string Type { get; set; }
        public string Permission_Inherited_From { get; set; }
        public string Permission_Levels { get; set; }
        public string Login_Name { get; set; }
        public int jobId { get; set; }
    }
}
