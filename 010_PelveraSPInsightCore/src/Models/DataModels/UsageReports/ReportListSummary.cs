/*
 * Report row summarising one list: counts of columns, users, folders and items as Int32, its size
 * as text, its author and three non-nullable dates.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportListSummary
    {
        [Key]
        public Int32 Id { get; set; }
        public Int32 jobId { get; set; }
        public string List_URL { get; set; }
        public string List_Name { get; set; }
        public string Base_Template { get; set; }
        public Int32 Number_Of_Columns { get; set; }
        public Int32 Number_Of_Users { get; set; }
        public Int32 Number_Of_Folders { get; set; }
        public Int32 Number_Of_Items { get; set; }
        /// <summary>
        /// List_Size is a string while the counts beside it are integers, so it sorts as text.
        /// </summary>
        public string List_Size { get; set; }
        public string Author { get; set; }
        public DateTime Created_Date { get; set; }
        public DateTime Last_Modified_Date { get; set; }
        public DateTime Last_Item_Deleted_Date { get; set; }
    }
}
