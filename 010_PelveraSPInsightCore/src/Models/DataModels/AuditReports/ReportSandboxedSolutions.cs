/*
 * One sandboxed solution, holding its web application and site collection, its name, id and status
 * as text, two resource-usage figures, and an integer jobId.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.AuditReports
{
    public class ReportSandboxedSolutions
    {
        [Key]
        public int Id { get; set; }
        public string web_Application { get; set; }
        public string site_Collection_URL { get; set; }
        public string solution_Name { get; set; }
        public string solution_Id { get; set; }
        public string solution_Status { get; set; }
        /// <summary>
        /// Both usage figures are doubles.
        /// </summary>
        public double total_Average_Resource_Usage { get; set; }
        public double total_Current_Resource_Usage { get; set; }
        public int jobId { get; set; }
    }
}
