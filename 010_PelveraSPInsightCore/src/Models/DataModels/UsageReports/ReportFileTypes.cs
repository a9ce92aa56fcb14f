/*
 * Report row giving, for one list and one file type, the number of files and their total size as
 * Int32 values, under a JobId.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportFileTypes
    {
        [Key]
        public Int32 Id { get; set; }
        public Int32 jobId { get; set; }
        public string List_URL { get; set; }
        public string Base_Template { get; set; }
        public string List_Name { get; set; }
        public string File_Type { get; set; }
        public Int32 Count { get; set; }
        public Int32 Total_Size { get; set; }
    }
}
