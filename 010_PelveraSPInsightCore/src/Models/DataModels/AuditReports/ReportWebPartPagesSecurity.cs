/*
 * One web application's web part settings, with each of the three allow flags stored as text
 * rather than bool, plus jobId.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.AuditReports
{
    public class ReportWebPartPagesSecurity
    {
        [Key]
        public int Id { get; set; }
        public string web_Application { get; set; }
        public string allow_Web_Parts_To_Communicate { get; set; }
        public string allow_Access_To_Web_Part_Catalog { get; set; }
        public string Allow_Contributors_To_Edit_Scriptable_Web_Parts { get; set; }
        public int jobId { get; set; }
    }
}
