/*
 * Security report row for an entry in the limited site details report: URL, title, permission
 * levels, type and login name, tied to a job.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.SecurityReports
{
    public class ReportLimitedSiteDetails
    {
        [Key]
        public int Id { get; set; }
        public string URL { get; set; }
        public string Title { get; set; }
        public string Permission_Levels { get; set; }
        public string Type { get; set; }
        public string Login_Name { get; set; }
        public int jobId { get; set; }
    }
}
