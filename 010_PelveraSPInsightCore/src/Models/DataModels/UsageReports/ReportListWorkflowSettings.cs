/*
 * Report row for one workflow attached to a list. It records the template, name, description, task
 * and history lists, start options and permissions as text, and the creation and modification
 * dates.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportListWorkflowSettings
    {
        [Key]
        public Int32 Id { get; set; }
        public Int32 jobId { get; set; }
        public string List_URL { get; set; }
        public string Base_Template { get; set; }
        public string List_Name { get; set; }
        public string Workflow_Template { get; set; }
        public string Workflow_Name { get; set; }
        public string Description { get; set; }
        public DateTime Created_Date { get; set; }
        public DateTime Modified_Date { get; set; }
        public string Task_List { get; set; }
        public string History_List { get; set; }
        /// <summary>
        /// The three start options are separate text fields, so each is checked on its own; none is
        /// a bool.
        /// </summary>
        public string Allow_Manual_Start { get; set; }
        public string Auto_Start_Workflow_On_Item_Creation { get; set; }
        public string Auto_Start_Workflow_On_Item_Change { get; set; }
        public string Permissions { get; set; }
    }
}
