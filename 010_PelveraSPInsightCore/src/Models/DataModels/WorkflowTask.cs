/*
 * Describes one task created by a workflow, with its assignee, due date, status and outcome as
 * strings and a link back to the owning Workflow.
 */
using System.Web;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    public class WorkflowTask
    {
        [Key]
        public int uniqueId { get; set; }
        public string TaskTitle { get; set; }
        public string TaskAssignedTo { get; set; }
        public string DueDate { get; set; }
        public string TaskStatus { get; set; }
        public string Outcome { get; set; }
        public virtual Workflow Workflow { get; set; }


    }
}
