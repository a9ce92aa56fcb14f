/*
 * Security report row for one permission level defined on a web: URL, title, level name,
 * description and the included permissions as one string.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.SecurityReports
{
    public class ReportSitePermissionLevels
    {
        [Key]
        public int Id { get; set; }
        public int jobId { get; set; }
        public string Web_URL { get; set; }
        public string Web_Title { get; set; }
        public string Permission_Level { get; set; }
        public string Description { get; set; }
        public string Permissions { get; set; }
    }
}
