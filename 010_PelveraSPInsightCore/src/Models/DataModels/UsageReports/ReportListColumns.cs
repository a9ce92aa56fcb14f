/*
 * Report row for one column of a list. It records the column's source, type and default value, and
 * its required, unique and read-only settings as text.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportListColumns
    {
        [Key]
        public Int32 Id { get; set; }
        public Int32 jobId { get; set; }
        public string List_URL { get; set; }
        public string Base_Template { get; set; }
        public string List_Name { get; set; }
        public string column_Source { get; set; }
        public string column_Name { get; set; }
        public string Type { get; set; }
        public string Description { get; set; }
        public string Required { get; set; }
        public string Enforce_Unique_Values { get; set; }
        public string Default_Value { get; set; }
        public string Read_Only_Field { get; set; }
        /// <summary>
        /// Version is an Int32 here, while the site model classes keep Version as a string.
        /// </summary>
        public Int32 Version { get; set; }
    }
}
