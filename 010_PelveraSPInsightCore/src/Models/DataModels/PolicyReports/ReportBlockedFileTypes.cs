/*
 * Policy report row listing the blocked file types of one web application for a job. ID is the
 * key.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.PolicyReports
{
    public class ReportBlockedFileTypes
    {
        [Key]
        public int ID
        {
            get;
            set;
        }

        public string WebApplication
        {
            get;
            set;
        }

        /// <summary>
        /// All blocked types for the web application sit in this single string.
        /// </summary>
        public string BlockedFileTypes
        {
            get;
            set;
        }

        public int jobID { get; set; }
    }
}
