/*
 * Turns one data-retrieval settings record into a seven-column report row. Two of the columns are
 * numeric. The constructor copies each field directly. A null record leaves the string columns
 * null and the numeric ones at zero. Any exception during copying is caught, keeping the values
 * set before it.
 */
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.ConfigurationReports
{
    public class ReportDataRetrievalSettingsView
    {
        public ReportDataRetrievalSettingsView(DataModels.ConfigurationReports.ReportDataRetrievalSettings dataRetrieve)
        {
            try
            {
                if (dataRetrieve != null)
                {
                    this.Web_Application = dataRetrieve.Web_Application;
                    this.Inherit_Central_Admin_Settings = dataRetrieve.Inherit_Central_Admin_Settings;
                    this.Data_Retrieval_Services = dataRetrieve.Data_Retrieval_Services;
                    this.Limit_Response_Size = dataRetrieve.Limit_Response_Size;
                    this.Data_Source_Timeout = dataRetrieve.Data_Source_Timeout;
                    this.Services_Enabled = dataRetrieve.Services_Enabled;
                    this.Update_Support_Enabled = dataRetrieve.Update_Support_Enabled;
                }
            }
            catch (Exception)
            {
            }
        }

        [DisplayName("Web Application")]
        public string Web_Application { get; set; }

        [DisplayName("Inherit Central Administration Application Settings")]
        public string Inherit_Central_Admin_Settings { get; set; }

        [DisplayName("Data Retrieval Services")]
        public string Data_Retrieval_Services { get; set; }

        /// <summary>
        /// Kept as a float in kilobytes, as the caption says. It defaults to 0 when the source
        /// record is null, which cannot be told apart from a real zero limit.
        /// </summary>
        [DisplayName("Limit Response Size (in KB)")]
        public float Limit_Response_Size { get; set; }

        /// <summary>
        /// An int in seconds. It is 0 when no record was supplied.
        /// </summary>
        [DisplayName("Data Source Time-out (in secs)")]
        public int Data_Source_Timeout { get; set; }

        [DisplayName("Services Enabled")]
        public string Services_Enabled { get; set; }

        [DisplayName("Update Support Enabled")]
        public string Update_Support_Enabled { get; set; }
    }
}
