/*
 * Holds one workflow template row: the web application and site URL, the template's name and
 * description, and integer counts of associations and instances in progress, keyed by Id and
 * grouped by jobId.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports
{
    public class ReportSiteCollectionWorkflowTemplates
    {
        [Key]
        public int Id
        {
            get;
            set;
        }
        public int jobId
        {
            get;
            set;
        }
        public string Web_Application
        {
            get;
            set;
        }
        public string Site_URL
        {
            get;
            set;
        }
        public string Workflow_Template_Name
        {
            get;
            set;
        }
        public string Description
        {
            get;
            set;
        }
        /// <summary>
        /// Associations and In_Progress are ints, so they can be summed across rows directly.
        /// </summary>
        public int Associations
        {
            get;
            set;
        }
        public int In_Progress
        {
            get;
            set;
        }
    }
}
