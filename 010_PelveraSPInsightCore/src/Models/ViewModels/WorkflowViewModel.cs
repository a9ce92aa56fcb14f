/*
 * Wraps a Workflow data model in nine string properties with display labels and compares two
 * wrappers, returning readable labels for the properties whose values differ. The constructor
 * copies the values once and leaves everything null when given null. GetDifference honours the
 * shared static siteWorkflowSelectedProperties: when it is null all nine properties are compared,
 * otherwise only those whose property names it contains.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    public class WorkflowViewModel
    {
        /// <summary>
        /// Public and static, so one selection applies to every GetDifference call in the process.
        /// Names must match property names exactly and case-sensitively, and an empty non-null list
        /// makes every result empty.
        /// </summary>
        public static List<string> siteWorkflowSelectedProperties = null;
        public WorkflowViewModel(Workflow workflow)
        {
            try
            {
                // A null workflow is accepted silently, with no exception and no log entry. All
                // nine properties stay null, so two view models built from null compare as equal.
                if (workflow != null)
                {
                    WorkflowName = workflow.WorkflowName;
                    Description = workflow.Description;
                    Initiator = workflow.Initiator;
                    StartedOn = workflow.StartedOn;
                    LastRun = workflow.LastRun;
                    HistoryList = workflow.HistoryList;
                    LockedState = workflow.LockedState;
                    TaskList = workflow.TaskList;
                    WorkflowStatus = workflow.WorkflowStatus;
                }
            }
            catch (Exception ex)
            {
                // Catches a failure from any property read. Values copied before the failure stay
                // set, later ones stay null, and the caller still receives the object.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("WorkflowViewModel", "WorkflowViewModel", ex);
            }

        }


        #region Properties
        [DisplayName("Workflow Name")]
        public string WorkflowName { get; set; }
        /// <summary>
        /// Description and Initiator carry no DisplayName, so displays that read DisplayName fall
        /// back to the property name.
        /// </summary>
        public string Description { get; set; }
        public string Initiator { get; set; }
        [DisplayName("Started on")]
        public string StartedOn { get; set; }
        [DisplayName("Last run")]
        public string LastRun { get; set; }
        [DisplayName("History list")]
        public string HistoryList { get; set; }
        [DisplayName("Locked state")]
        public string LockedState { get; set; }
        [DisplayName("Task list")]
        public string TaskList { get; set; }
        [DisplayName("Workflow status")]
        public string WorkflowStatus { get; set; }


        #endregion
    }

    /// <summary>
    /// Diffs two workflow view models over nine properties. A null argument throws on the first
    /// property read that runs, and the exception is not caught.
    /// </summary>
    public static class WorkflowViewModelExtension
    {
        /// <summary>
        /// Callback signature that takes one WorkflowViewModel and returns nothing.
        /// </summary>
        public delegate void WorkflowViewModelExtensionCallback(WorkflowViewModel WorkflowAssociationSource);

        /// <summary>
        /// Compares the Origin to destination.
        /// </summary>
        /// <param name="WorkflowOrigin">The Working  Workflow.</param>
        /// <param name="WorkflowDestination">The given Workflow.</param>
        public static List<string> GetDifference(this WorkflowViewModel WorkflowOrigin, WorkflowViewModel WorkflowDestination)
        {
            // A new list per call, empty rather than null when nothing differs. It holds at most
            // nine labels, in the fixed order of the checks below.
            List<string> list = new List<string>();
            // The static reference is read once, so every check in this call uses the same list
            // even if the field is reassigned meanwhile.
            List<string> siteWorkflowSelectedProperties = WorkflowViewModel.siteWorkflowSelectedProperties;

            if (siteWorkflowSelectedProperties != null)
            {
                // Example: with the list {"StartedOn", "LastRun"}, and origin and destination that
                // differ in StartedOn and Description, only "Started on" is returned.
                if (siteWorkflowSelectedProperties.Contains("WorkflowName"))
                {
                    // Labels are literals, not read from DisplayName. This one is "Workflow name",
                    // while the attribute text is "Workflow Name".
                    if (WorkflowOrigin.WorkflowName != WorkflowDestination.WorkflowName)
                        list.Add("Workflow name");
                }
                if (siteWorkflowSelectedProperties.Contains("Description"))
                {
                    if (WorkflowOrigin.Description != WorkflowDestination.Description)
                        list.Add("Description");
                }
                if (siteWorkflowSelectedProperties.Contains("Initiator"))
                {
                    if (WorkflowOrigin.Initiator != WorkflowDestination.Initiator)
                        list.Add("Intitiator");
                }
                if (siteWorkflowSelectedProperties.Contains("StartedOn"))
                {
                    // StartedOn and LastRun are text, so equal times formatted differently count
                    // as changed.
                    if (WorkflowOrigin.StartedOn != WorkflowDestination.StartedOn)
                        list.Add("Started on");
                }
                if (siteWorkflowSelectedProperties.Contains("LastRun"))
                {
                    if (WorkflowOrigin.LastRun != WorkflowDestination.LastRun)
                        list.Add("Last run");
                }
                if (siteWorkflowSelectedProperties.Contains("HistoryList"))
                {
                    if (WorkflowOrigin.HistoryList != WorkflowDestination.HistoryList)
                        list.Add("History list");
                }
                if (siteWorkflowSelectedProperties.Contains("LockedState"))
                {
                    if (WorkflowOrigin.LockedState != WorkflowDestination.LockedState)
                        list.Add("Locked state");
                }
                if (siteWorkflowSelectedProperties.Contains("TaskList"))
                {
                    if (WorkflowOrigin.TaskList != WorkflowDestination.TaskList)
                        list.Add("Task list");
                }
                if (siteWorkflowSelectedProperties.Contains("WorkflowStatus"))
                {
                    if (WorkflowOrigin.WorkflowStatus != WorkflowDestination.WorkflowStatus)
                        list.Add("Workflow status");
                }
            }
            else
            {

                // Unfiltered branch with the same nine checks, labels and order, so a null list
                // gives the same result as a list naming all nine properties.
                if (WorkflowOrigin.WorkflowName != WorkflowDestination.WorkflowName)
                    list.Add("Workflow name");
                if (WorkflowOrigin.Description != WorkflowDestination.Description)
                    list.Add("Description");
                if (WorkflowOrigin.Initiator != WorkflowDestination.Initiator)
                    list.Add("Intitiator");
                if (WorkflowOrigin.StartedOn != WorkflowDestination.StartedOn)
                    list.Add("Started on");
                if (WorkflowOrigin.LastRun != WorkflowDestination.LastRun)
                    list.Add("Last run");
                if (WorkflowOrigin.HistoryList != WorkflowDestination.HistoryList)
                    list.Add("History list");
                if (WorkflowOrigin.LockedState != WorkflowDestination.LockedState)
                    list.Add("Locked state");
                if (WorkflowOrigin.TaskList != WorkflowDestination.TaskList)
                    list.Add("Task list");
                if (WorkflowOrigin.WorkflowStatus != WorkflowDestination.WorkflowStatus)
                    list.Add("Workflow status");  
            }


            // Returned as built, whichever branch ran.
            return list;
        }
    }
}
