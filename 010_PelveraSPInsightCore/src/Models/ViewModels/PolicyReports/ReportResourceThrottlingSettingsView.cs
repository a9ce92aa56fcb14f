using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using Pelvera.SPInsight.Core.Models.DataModels.PolicyReports;

namespace Pelvera.SPInsight.Core.Models.ViewModels.PolicyReports
{
    /// <summary>
    /// One row of resource throttling settings per web application.
    /// </summary>
    public class ReportResourceThrottlingSettingsView
    {
        /// <summary>
        /// A null source leaves every property at its default: null for strings and for the
        /// nullable integers.
        /// </summary>
        public ReportResourceThrottlingSettingsView(ReportResourceThrottlingSettings resourceThrottling)
        {
            if (resourceThrottling != null)
            {
                WebApplication = resourceThrottling.WebApplication;
                // The numeric thresholds are nullable, so a setting that was not collected shows
                // as an empty cell rather than zero.
                ListViewThreshold = resourceThrottling.ListViewThreshold;
                ObjectModelOverride = resourceThrottling.ObjectModelOverride;
                ListViewThresholdForAuditorsAndAdministrators = resourceThrottling.ListViewThresholdForAuditorsAndAdministrators;
                ListViewLookupThreshold = resourceThrottling.ListViewLookupThreshold;
                // The large-query window is copied as text. The unthrottled hour, minute and
                // duration are copied as separate numbers below, and nothing here checks that the
                // two agree.
                DailyTimeWindowForLargeQueries = resourceThrottling.DailyTimeWindowForLargeQueries;
                // Hour, minute and duration are copied unchanged, with no range checks. For
                // example, 22, 0 and 3 are shown as three separate cells.
                DailyUnthrottledOperationsHour = resourceThrottling.DailyUnthrottledOperationsHour;
                DailyUnthrottledOperationsMinute = resourceThrottling.DailyUnthrottledOperationsMinute;
                DailyUnthrottledOperationsDuration = resourceThrottling.DailyUnthrottledOperationsDuration;
                MaximumUniquePermissionsPerList = resourceThrottling.MaximumUniquePermissionsPerList;
                ChangeLogRetentionPeriod = resourceThrottling.ChangeLogRetentionPeriod;
            }
        }
        /// <summary>
        /// Gets or sets the Web Application
        /// </summary>
        [DisplayName("Web Application")]
        public string WebApplication
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the List View Threshold
        /// </summary>        
        [DisplayName("List View Threshold")]
        public Nullable<int> ListViewThreshold
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Object Model Override
        /// </summary>
        [DisplayName("Object Model Override")]
        public string ObjectModelOverride
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the List View Threshold for Auditors and Administrators
        /// </summary>
        [DisplayName("List View Threshold for Auditors and Administrators")]
        public Nullable<int> ListViewThresholdForAuditorsAndAdministrators
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the List View Lookup Threshold
        /// </summary>
        [DisplayName("List View Lookup Threshold")]
        public Nullable<int> ListViewLookupThreshold
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Daily Time Window for Large Queries
        /// </summary>
        [DisplayName("Daily Time Window for Large Queries")]
        public string DailyTimeWindowForLargeQueries
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Daily Unthrottled Operations Hour
        /// </summary>
        [DisplayName("Daily Unthrottled Operations Hour")]
        public Nullable<int> DailyUnthrottledOperationsHour
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Daily Unthrottled Operations Minute
        /// </summary>
        [DisplayName("Daily Unthrottled Operations Minute")]
        public Nullable<int> DailyUnthrottledOperationsMinute
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Daily Unthrottled Operations Duration
        /// </summary>
        [DisplayName("Daily Unthrottled Operations Duration")]
        public Nullable<int> DailyUnthrottledOperationsDuration
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Maximum Unique Permissions Per List
        /// </summary>
        [DisplayName("Maximum Unique Permissions Per List")]
        public Nullable<int> MaximumUniquePermissionsPerList
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Change Log Retention Period
        /// </summary>
        [DisplayName("Change Log Retention Period")]
        public Nullable<int> ChangeLogRetentionPeriod
        {
            get;
            set;
        }
    }
}
