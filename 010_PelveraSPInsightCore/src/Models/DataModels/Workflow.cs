/*
 * Describes one workflow run on a web for a job, with its dates, status and list names kept as
 * strings and its tasks collected in a list.
 */
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    public class Workflow
    {
        [Key]
        public int uniqueId { get; set; }        
        public int JobId { get; set; }
        public string SiteUrl { get; set; }
        public string SiteCollectionUrl { get; set; }
        public string SiteCollectionID { get; set; }
        public string WorkflowName { get; set; }
        public string Description { get; set; }
        public string Initiator { get; set; }
        public string StartedOn { get; set; }
        public string LastRun { get; set; }
        public string HistoryList { get; set; }
        public string LockedState { get; set; }
        public string TaskList { get; set; }
        public string WorkflowStatus { get; set; }
        /// <summary>
        /// Not virtual, unlike the web reference; each WorkflowTask points back through its
        /// Workflow property, and the list is null until assigned.
        /// </summary>
        public List<WorkflowTask> tasks { get; set; }

        public virtual Web web { get; set; }
    }
}
