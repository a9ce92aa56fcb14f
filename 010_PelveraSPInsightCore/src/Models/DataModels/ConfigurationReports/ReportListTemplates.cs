/*
 * Holds one list template row for a report: the web it was found on, the template's display and
 * internal names, description, document template and type details, and whether it shows on quick
 * launch or is custom, with an Id key and jobId grouping.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports
{
    public class ReportListTemplates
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
        public string List_Template
        {
            get;
            set;
        }
        public string Internal_Name
        {
            get;
            set;
        }
        public string Description
        {
            get;
            set;
        }
        public string Document_Template
        {
            get;
            set;
        }
        /// <summary>
        /// Type and Base_Type are strings, not numbers, so comparisons between them are by text.
        /// </summary>
        public string Type
        {
            get;
            set;
        }
        public string Base_Type
        {
            get;
            set;
        }
        public string Category_Type
        {
            get;
            set;
        }
        public string On_Quick_Launch
        {
            get;
            set;
        }
        public string Is_Custom_Template
        {
            get;
            set;
        }
    }
}
