/*
 * Flattens one ReportSiteWorkflows record, which covers a workflow run and a task on it, into
 * twelve labelled display properties. The three DateTime properties are value types, so when the
 * record is null they hold DateTime.MinValue rather than null. Any exception during the copy is
 * discarded, leaving the properties after the failing one at their defaults.
 */
using System;
using System.ComponentModel;
using Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports;

namespace Pelvera.SPInsight.Core.Models.ViewModels.ConfigurationReports
{
    public class ReportSiteWorkflowsView
    {
        public ReportSiteWorkflowsView(ReportSiteWorkflows siteWorkflow)
        {
            try
            {
                if (siteWorkflow != null)
                {
                    this.Web_URL = siteWorkflow.Web_URL;
                    this.Web_Title = siteWorkflow.Web_Title;
                    this.Workflow_Name = siteWorkflow.Workflow_Name;
                    this.Initiator = siteWorkflow.Initiator;
                    // Started_On and Last_Run are assigned as they are, with no time-zone
                    // conversion, so they keep whatever DateTimeKind the record supplies.
                    this.Started_On = siteWorkflow.Started_On;
                    this.Last_Run = siteWorkflow.Last_Run;
                    this.Workflow_Status = siteWorkflow.Workflow_Status;
                    this.Task_Title = siteWorkflow.Task_Title;
                    this.Task_Assigned_To = siteWorkflow.Task_Assigned_To;
                    this.Due_Date = siteWorkflow.Due_Date;
                    this.Task_Status = siteWorkflow.Task_Status;
                    this.Outcome = siteWorkflow.Outcome;
                }
            }
            catch (Exception ex) { }
        }

        [DisplayName("Web URL")]
        public string Web_URL { get; set; }

        [DisplayName("Web Title")]
        public string Web_Title { get; set; }

        [DisplayName("Workflow Name")]
        public string Workflow_Name { get; set; }

        [DisplayName("Initiator")]
        public string Initiator { get; set; }

        [DisplayName("Started On")]
        public DateTime Started_On { get; set; }

        [DisplayName("Last Run")]
        public DateTime Last_Run { get; set; }

        [DisplayName("Workflow Status")]
        public string Workflow_Status { get; set; }

        [DisplayName("Task Title")]
        public string Task_Title { get; set; }

        [DisplayName("Task Assigned To")]
        public string Task_Assigned_To { get; set; }

        /// <summary>
        /// Due_Date is non-nullable, so a task without a due date can only show whatever value the
        /// record puts here, or DateTime.MinValue by default.
        /// </summary>
        [DisplayName("Due Date")]
        public DateTime Due_Date { get; set; }

        [DisplayName("Task Status")]
        public string Task_Status { get; set; }

        [DisplayName("Outcome")]
        public string Outcome { get; set; }
    }
}
