/*
 * Holds one web application's general settings for a report: time zone, default quota template,
 * presence, upload size, alerts, RSS and blog API options, security validation, event handlers,
 * log retention and recycle bin settings. Yes/no settings are strings, the upload size is a float
 * and the limits and periods are ints.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports
{
    public class ReportWebApplicationGeneralSettings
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
        public string Default_Time_Zone
        {
            get;
            set;
        }
        public string Default_Quota_Template
        {
            get;
            set;
        }
        public string Presence_Enabled
        {
            get;
            set;
        }
        /// <summary>
        /// A float with no unit fixed by the class.
        /// </summary>
        public float Max_Upload_Size
        {
            get;
            set;
        }
        public string Alerts_Enabled
        {
            get;
            set;
        }
        public string Alerts_Limited
        {
            get;
            set;
        }
        /// <summary>
        /// Max_Alerts and the later period and quota values are ints; none of them is range-checked
        /// here, and an unset one reads as 0.
        /// </summary>
        public int Max_Alerts
        {
            get;
            set;
        }
        public string RSS_Feeds_Enabled
        {
            get;
            set;
        }
        public string Blog_API_Enabled
        {
            get;
            set;
        }
        public string Blog_API_Auth_Enabled
        {
            get;
            set;
        }
        public string Sec_Valid_Enabled
        {
            get;
            set;
        }
        /// <summary>
        /// Text, while Security_Validation_Timeout is an int, so the two are not combined or
        /// checked against each other.
        /// </summary>
        public string Security_Validation_Expires
        {
            get;
            set;
        }
        public int Security_Validation_Timeout
        {
            get;
            set;
        }
        public string Send_Login_Credentials
        {
            get;
            set;
        }
        public string Event_Handlers_Enabled
        {
            get;
            set;
        }
        public string Delete_Log_Entries
        {
            get;
            set;
        }
        public int Log_Retention_Period
        {
            get;
            set;
        }
        public string Recycle_Bin_Enabled
        {
            get;
            set;
        }
        public string Recycle_Bin_Cleanup_Enabled
        {
            get;
            set;
        }
        public int Recycle_Bin_Retention_Period
        {
            get;
            set;
        }
        public int Second_Stage_Recycle_Bin_Quota
        {
            get;
            set;
        }

    }
}
