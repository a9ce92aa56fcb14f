/*
 * Holds one web's settings for a report: URL, title, description, time zone, theme, template,
 * navigation and RSS flags, and master page details, all as strings apart from the Id key and
 * jobId.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports
{
    public class ReportSiteSettings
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
        public string Web_URL
        {
            get;
            set;
        }
        public string Web_Title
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
        /// The time zone is text, not a TimeZoneInfo, so no conversion or validation happens here.
        /// </summary>
        public string Time_Zone
        {
            get;
            set;
        }
        public string Theme
        {
            get;
            set;
        }
        public string Template
        {
            get;
            set;
        }
        /// <summary>
        /// The flags from here to Master_Page_Reference_Enabled are strings, so the type permits
        /// any text or null.
        /// </summary>
        public string Quick_Launch_Enabled
        {
            get;
            set;
        }
        public string Tree_View_Enabled
        {
            get;
            set;
        }
        public string RSS_Enabled
        {
            get;
            set;
        }
        public string Master_Page_Reference_Enabled
        {
            get;
            set;
        }
        public string Master_Page_URL
        {
            get;
            set;
        }
    }
}
