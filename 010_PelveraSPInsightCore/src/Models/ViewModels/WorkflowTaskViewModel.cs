/*
 * Holds five settable string fields for one workflow task (title, assignee, due date, status and
 * outcome), each labelled with a DisplayName attribute for display. No copying or comparison logic
 * lives here.
 */
using System.ComponentModel;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    public class WorkflowTaskViewModel
    {
        public WorkflowTaskViewModel(WorkflowTask task)
        {
        }

        #region Properties
        [DisplayName("Task title")]
        public string TaskTitle { get; set; }
        [DisplayName("Task assigned to")]
        public string TaskAssignedTo { get; set; }
        [DisplayName("Due date")]
        public string DueDate { get; set; }
        [DisplayName("Task status")]
        public string TaskStatus { get; set; }
        [DisplayName("Out come")]
        public string Outcome { get; set; }
        #endregion
    }
}
