/*
 * Holds one list's general settings for a report: its URL, base template, name and description, a
 * series of yes/no style settings, two version limits and several permission and search options.
 * Apart from the Id key, jobId and the two version limits, every field is a string.
 */
using System.ComponentModel.DataAnnotations;


namespace Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports
{
    public class ReportListGeneralSettings
    {
        /// <summary>
        /// Id is the [Key]; jobId has no key attribute and groups the rows of one run.
        /// </summary>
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
        public string List_URL
        {
            get;
            set;
        }
        public string Base_Template
        {
            get;
            set;
        }
        public string List_Name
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
        /// Flags such as this one are strings, so the type permits any text or null; filters on
        /// them should compare the exact stored text.
        /// </summary>
        public string Attachments_Enabled
        {
            get;
            set;
        }
        public string On_Quick_Launch_Bar
        {
            get;
            set;
        }
        public string Permission_Inheritance
        {
            get;
            set;
        }
        public string Versioning_Enabled
        {
            get;
            set;
        }
        public string Minor_Versions_Enabled
        {
            get;
            set;
        }
        public string Folder_Creation_Enabled
        {
            get;
            set;
        }
        public string RSS_Enabled
        {
            get;
            set;
        }
        public string EMail_Enabled
        {
            get;
            set;
        }
        /// <summary>
        /// Major_Version_Limit and Major_With_Minor_Version_Limit are ints, so they compare
        /// numerically; an unset value reads as 0.
        /// </summary>
        public int Major_Version_Limit
        {
            get;
            set;
        }
        public int Major_With_Minor_Version_Limit
        {
            get;
            set;
        }
        public string Unique_Role_Assignments
        {
            get;
            set;
        }
        public string Force_Check_Out
        {
            get;
            set;
        }
        public string Allow_Content_Types
        {
            get;
            set;
        }
        public string Allow_Everyone_To_View_Items
        {
            get;
            set;
        }
        public string Is_Site_Assets_Library
        {
            get;
            set;
        }
        public string Throttling_Enabled
        {
            get;
            set;
        }
        public string Enforce_Data_Validation
        {
            get;
            set;
        }
        public string Allow_In_Search_Results
        {
            get;
            set;
        }
    }
}
