/*
 * Holds one content type row: its web, name, description, group, document template name and URL, a
 * read-only flag, column references and an int version, keyed by Id and grouped by jobId.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports
{
    public class ReportSiteContentTypes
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
        public string Content_Type
        {
            get;
            set;
        }
        public string Description
        {
            get;
            set;
        }
        public string Group
        {
            get;
            set;
        }
        public string Document_Template
        {
            get;
            set;
        }
        public string Document_Template_URL
        {
            get;
            set;
        }
        public string Read_Only
        {
            get;
            set;
        }
        /// <summary>
        /// All referenced columns share this one string; how they are separated is up to whoever
        /// fills it.
        /// </summary>
        public string Column_References
        {
            get;
            set;
        }
        /// <summary>
        /// An int, unlike the other fields; an unset value reads as 0.
        /// </summary>
        public int Version
        {
            get;
            set;
        }
    }
}
