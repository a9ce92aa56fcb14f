/*
 * Report row for one view of a list. It holds the view's type, default flag and editing settings
 * as text and the number of items to display as an Int32, under a JobId.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportListViews
    {
        [Key]
        public Int32 Id { get; set; }
        public Int32 jobId { get; set; }
        public string List_URL { get; set; }
        public string Base_Template { get; set; }
        public string List_Name { get; set; }
        public string View_Name { get; set; }
        public string View_Type { get; set; }
        /// <summary>
        /// Default_View is text, so finding a list's default view means matching a text value
        /// rather than reading a bool.
        /// </summary>
        public string Default_View { get; set; }
        public string Allow_Inline_Editing { get; set; }
        public string Allow_Individual_Item_Checkboxes { get; set; }
        public string Display_Items_In_Batches { get; set; }
        public Int32 Number_Of_Items_To_Display { get; set; }
    }
}
