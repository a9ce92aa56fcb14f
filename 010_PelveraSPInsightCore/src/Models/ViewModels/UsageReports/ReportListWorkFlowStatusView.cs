/*
 * Holds one item's workflow run and its current task as labelled properties. The sole constructor
 * copies thirteen values from a workflow-status record with no conversion. A null record skips the
 * copy, and any exception during the copy is discarded, leaving earlier assignments in place.
 */
using Pelvera.SPInsight.Core.Models.DataModels.UsageReports;
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.UsageReports
{
    public class ReportListWorkFlowStatusView
    {
        public ReportListWorkFlowStatusView(ReportListWorkflowStatus listWorkStaus)
        {
            try
            {
                // If the record is null, every string stays null, Started_On and Last_Run stay
                // DateTime.MinValue, and Due_Date stays null.
                if (listWorkStaus != null)
                {
                    this.Base_Template = listWorkStaus.Base_Template;
                    this.Item_URL = listWorkStaus.Item_URL;
                    this.Item_Name = listWorkStaus.Item_Name;
                    this.Workflow_Status = listWorkStaus.Workflow_Status;
                    this.Workflow_Name = listWorkStaus.Workflow_Name;
                    this.Initiator = listWorkStaus.Initiator;
                    // Started_On and Last_Run are non-nullable, so they cannot show an absent date
                    // the way Due_Date can.
                    this.Started_On= listWorkStaus.Started_On;
                    this.Last_Run= listWorkStaus.Last_Run;
                    this.Task_Title = listWorkStaus.Task_Title;
                    this.Task_Assigned_To= listWorkStaus.Task_Assigned_To;
                    this.Due_Date= listWorkStaus.Due_Date;
                    this.Task_Status= listWorkStaus.Task_Status;
                    this.Outcome= listWorkStaus.Outcome; 
                }
            }
            catch (Exception ex) { }
        }

        [DisplayName("Base Template")]
        public string Base_Template { get; set; }

        [DisplayName("Item Url")]
        public string Item_URL { get; set; }

        [DisplayName("Item Name")]
        public string Item_Name { get; set; }

        [DisplayName("Workflow Status")]
        public string Workflow_Status { get; set; }

        [DisplayName("Workflow Name")]
        public string Workflow_Name { get; set; }

        [DisplayName("Initiator")]
        public string Initiator { get; set; }

        [DisplayName("Started On")]
        public DateTime Started_On { get; set; }

        [DisplayName("Last Run")]
        public DateTime Last_Run { get; set; }

        [DisplayName("Task Title")]
        public string Task_Title { get; set; }

        [DisplayName("Task Assigned To")]
        public string Task_Assigned_To { get; set; }
        
        /// <summary>
        /// Due_Date is the only nullable date in this view, so an item without a due date can be
        /// shown as empty instead of DateTime.MinValue.
        /// </summary>
        [DisplayName("Due Date")]
        public Nullable< DateTime> Due_Date { get; set; }

        [DisplayName("Task Status")]
        public string Task_Status { get; set; }

        /// <summary>
        /// The label is spelled "OutCome" here; that text, not the property name, is what metadata
        /// readers see.
        /// </summary>
        [DisplayName("OutCome")]
        public string Outcome { get; set; }
    }
}
