/*
 * Holds one web application's data retrieval settings for a report, with an Id key and jobId
 * grouping; flags are strings, the size limit is a float and the timeout an int.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports
{
    public class ReportDataRetrievalSettings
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
        public string Inherit_Central_Admin_Settings
        {
            get;
            set;
        }
        public string Data_Retrieval_Services
        {
            get;
            set;
        }
        /// <summary>
        /// A float with no unit fixed by the class.
        /// </summary>
        public float Limit_Response_Size
        {
            get;
            set;
        }
        /// <summary>
        /// An int with no unit or range check here.
        /// </summary>
        public int Data_Source_Timeout
        {
            get;
            set;
        }
        public string Services_Enabled
        {
            get;
            set;
        }
        public string Update_Support_Enabled
        {
            get;
            set;
        }
    }
}
