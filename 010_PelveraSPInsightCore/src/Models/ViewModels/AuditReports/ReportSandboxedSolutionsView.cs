/*
 * Presents one sandboxed solution: its web application, site collection URL, name, ID and status,
 * and two resource-usage totals. The constructor assigns the seven values unchanged from the data
 * row. The totals are plain doubles, so the averaging and daily summing named in their labels
 * happen before this class receives them.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations.Schema;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.DataModels.AuditReports;




namespace Pelvera.SPInsight.Core.Models.ViewModels.AuditReports
{
    public class ReportSandboxedSolutionsView
    {
        public ReportSandboxedSolutionsView(ReportSandboxedSolutions SandBoxedSoln)
        {

            try
            {
                // For a null row nothing is assigned, so the strings stay null and both totals
                // stay 0.
                if (SandBoxedSoln != null)
                {
                    web_Application = SandBoxedSoln.web_Application;
                    site_Collection_URL = SandBoxedSoln.site_Collection_URL;
                    solution_Name = SandBoxedSoln.solution_Name;
                    solution_Id = SandBoxedSoln.solution_Id;
                    solution_Status = SandBoxedSoln.solution_Status;
                    total_Average_Resource_Usage = SandBoxedSoln.total_Average_Resource_Usage;
                    total_Current_Resource_Usage = SandBoxedSoln.total_Current_Resource_Usage;
                }
            }
            catch (Exception)
            {
            }
        }
        
        [DisplayName("Web Application")]
        public string web_Application { get; set; }
        [DisplayName("Site Collection URL")]
        public string site_Collection_URL { get; set; }
        [DisplayName("Solution Name")]
        public string solution_Name { get; set; }
        /// <summary>
        /// This label keeps the underscore, so it displays as Solution_Id rather than with a space.
        /// </summary>
        [DisplayName("Solution_Id")]
        public string solution_Id { get; set; }
        [DisplayName("Solution Status")]
        public string solution_Status { get; set; }
        /// <summary>
        /// The 14-day span is fixed in the label text alone. Nothing in this class enforces or
        /// computes it.
        /// </summary>
        [DisplayName("Total Average Resource Usage (Last 14 days)")]
        public double total_Average_Resource_Usage { get; set; }
        [DisplayName("Total Current Resource Usage (Today)")]
        public double total_Current_Resource_Usage { get; set; }
    }
}
