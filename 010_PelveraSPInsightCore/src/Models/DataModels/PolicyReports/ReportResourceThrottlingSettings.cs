/*
 * Policy report row holding one web application's resource throttling limits for a job. The
 * numeric limits are nullable ints, so a setting that was not read stays null rather than zero.
 * The large-query window is kept both as text and as separate hour, minute and duration values.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.PolicyReports
{
    public class ReportResourceThrottlingSettings
    {
        [Key]
        public int ID
        {
            get;
            set;
        }
        public string WebApplication
        {
            get;
            set;
        }
        /// <summary>
        /// Null means the threshold was not captured, which differs from an actual limit of 0.
        /// </summary>
        public int? ListViewThreshold
        {
            get;
            set;
        }
        public string ObjectModelOverride
        {
            get;
            set;
        }
        public int? ListViewThresholdForAuditorsAndAdministrators
        {
            get;
            set;
        }
        public int? ListViewLookupThreshold
        {
            get;
            set;
        }
        public string DailyTimeWindowForLargeQueries
        {
            get;
            set;
        }
        /// <summary>
        /// Hour, minute and duration together describe the daily unthrottled window; each may be
        /// null on its own.
        /// </summary>
        public int? DailyUnthrottledOperationsHour
        {
            get;
            set;
        }
        public int? DailyUnthrottledOperationsMinute
        {
            get;
            set;
        }
        public int? DailyUnthrottledOperationsDuration
        {
            get;
            set;
        }
        public int? MaximumUniquePermissionsPerList
        {
            get;
            set;
        }
        public int? ChangeLogRetentionPeriod
        {
            get;
            set;
        }
        public int jobID { get; set; }
    }
}
