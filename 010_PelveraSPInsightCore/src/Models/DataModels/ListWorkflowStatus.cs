/*
 * Flat entity row for one workflow instance on a list item. It records where the instance sits
 * (web, list, item), its name and status, who started it, and the title and status of its task.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    public class ListWorkflowStatus
    {
        [Key]
        public int id { get; set; }
        public string webUrl { get; set; }
        public string webTitle { get; set; }
        public string baseTemplate { get; set; }
        public string listName { get; set; }
        public string itemUrl { get; set; }
        public string itemName { get; set; }
        public string workflowStatus { get; set; }
        public string workflowName { get; set; }
        public string initiator { get; set; }
        /// <summary>
        /// Both timestamps are non-nullable DateTime, so a row whose time was never set holds
        /// DateTime.MinValue, not null.
        /// </summary>
        public DateTime startedOn { get; set; }
        public DateTime lastRun { get; set; }
        public string taskTitle { get; set; }
        public string taskStatus { get; set; }
    }
}
