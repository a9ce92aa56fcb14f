/*
 * Report row for one workflow run on an item. It gives the run's status, initiator, start and last
 * run times, plus the task's title, assignee, due date, status and outcome.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportListWorkflowStatus
    {
        [Key]
        public Int32 Id { get; set; }
        public Int32 jobId { get; set; }
        public string Base_Template { get; set; }
        public string Item_URL { get; set; }
        public string Item_Name { get; set; }
        public string Workflow_Status { get; set; }
        public string Workflow_Name { get; set; }
        public string Initiator { get; set; }
        public DateTime Started_On { get; set; }
        public DateTime Last_Run { get; set; }
        public string Task_Title { get; set; }
        public string Task_Assigned_To { get; set; }
        /// <summary>
        /// Due_Date is nullable, so a task without a due date stays null, while Started_On and
        /// Last_Run read DateTime.MinValue when unset.
        /// </summary>
        public Nullable<DateTime> Due_Date { get; set; }
        public string Task_Status { get; set; }
        public string Outcome { get; set; }
    }
}
