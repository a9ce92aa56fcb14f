/*
 * Security report row pairing an object (type, URL, title) with the parent it shares permissions
 * with, identified by parent URL and title.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.SecurityReports
{
    public class ReportSameAsParentPermissions
    {
        [Key]
        public int Id { get; set; }
        public string Type { get; set; }
        public string Url { get; set; }
        public string Title { get; set; }
        public string Parent_Url { get; set; }
        public string Parent_Title { get; set; }
        public int jobId { get; set; }
    }
}
