/*
 * Holds one workflow run's status for a list item, copied from a data model into properties
 * labelled through DisplayName attributes. The web, list, item, workflow, initiator and task
 * details are strings, while the start and last-run times keep their DateTime type.
 */
using System;
using System.Collections.Generic;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    using Pelvera.Windows.Application.Logging;
    public class ListWorkflowStatusViewModel
    {
        /// <summary>
        /// A null workflow skips the copy: the strings stay null and both DateTime properties stay
        /// at DateTime.MinValue, because DateTime is a value type.
        /// </summary>
        public ListWorkflowStatusViewModel(Pelvera.SPInsight.Core.Models.DataModels.ListWorkflowStatus workflow)
        {
            // Any exception during the copy is discarded without logging. Properties assigned
            // before the failure keep their values and the rest keep their defaults.
            try
            {
                if (workflow != null)
                {
                    webUrl = workflow.webUrl;
                    webTitle = workflow.webTitle;
                    baseTemplate = workflow.baseTemplate;
                    listName = workflow.listName;
                    itemUrl = workflow.itemUrl;
                    itemName = workflow.itemName;
                    workflowStatus = workflow.workflowStatus;
                    workflowName = workflow.workflowName;
                    initiator = workflow.initiator;
                    // startedOn and lastRun are the only non-string properties, so they keep date
                    // semantics instead of being turned into text.
                    startedOn = workflow.startedOn;
                    lastRun = workflow.lastRun;
                    taskTitle = workflow.taskTitle;
                    taskStatus = workflow.taskStatus;
                }
            }
            catch (Exception)
            {
            }
        }
        /// <summary>
        /// Property identifiers are lower camel case; the DisplayName attributes supply the
        /// title-case labels shown in bound UI.
        /// </summary>
        [System.ComponentModel.DisplayName("Web Url")]
        public string webUrl { get; set; }
        [System.ComponentModel.DisplayName("Web Title")]
        public string webTitle { get; set; }
        [System.ComponentModel.DisplayName("Base Template")]
        public string baseTemplate { get; set; }
        [System.ComponentModel.DisplayName("List Name")]
        public string listName { get; set; }
        [System.ComponentModel.DisplayName("Item Url")]
        public string itemUrl { get; set; }
        [System.ComponentModel.DisplayName("Item Name")]
        public string itemName { get; set; }
        [System.ComponentModel.DisplayName("Workflow Status")]
        public string workflowStatus { get; set; }
        [System.ComponentModel.DisplayName("Workflow Name")]
        public string workflowName { get; set; }
        [System.ComponentModel.DisplayName("Initiator")]
        public string initiator { get; set; }
        [System.ComponentModel.DisplayName("Started On")]
        public DateTime startedOn { get; set; }
        [System.ComponentModel.DisplayName("Last Run")]
        public DateTime lastRun { get; set; }
        [System.ComponentModel.DisplayName("Task Title")]
        public string taskTitle { get; set; }
        [System.ComponentModel.DisplayName("Task Status")]
        public string taskStatus { get; set; }
    }
}
