/*
 * Holds one workflow instance row for a report: the web, workflow name, initiator, start and
 * last-run times, status, the task title, assignee, due date and status, and the outcome, keyed by
 * Id and grouped by jobId.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports
{
    public class ReportSiteWorkflows
    {
        [Key]
        public int Id
        {
            get;
            set;
        }
        public int jobId
        {
            get;
            set;
        }
        public string Web_URL
        {
            get;
            set;
        }
        public string Web_Title
        {
            get;
            set;
        }
        public string Workflow_Name
        {
            get;
            set;
        }
        public string Initiator
        {
            get;
            set;
        }
        /// <summary>
        /// Started_On, Last_Run and Due_Date are non-nullable DateTime values, so a task with no
        /// due date still needs some value here.
        /// </summary>
        public DateTime Started_On
        {
            get;
            set;
        }
        public DateTime Last_Run
        {
            get;
            set;
        }
        public string Workflow_Status
        {
            get;
            set;
        }
        public string Task_Title
        {
            get;
            set;
        }
        public string Task_Assigned_To
        {
            get;
            set;
        }
        public DateTime Due_Date
        {
            get;
            set;
        }
        /// <summary>
        /// Workflow_Status and Task_Status are separate strings with no check that they agree.
        /// </summary>
        public string Task_Status
        {
            get;
            set;
        }
        public string Outcome
        {
            get;
            set;
        }
    }
}
