/*
 * Part of ReportResultDetails: it clears the view's column selection and then queues a typed
 * report load on the WPF UI dispatcher. It also holds small helpers that keep only the property
 * rows whose jobId equals nyeizZ, wrap data rows in their view types, and switch the view's status
 * elements when work ends.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Data.SqlClient;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.SPInsight.Core.Models.DataModels.SecurityReports;
using Pelvera.SPInsight.Core.Models.DataModels.MigrationPlanning;
using Pelvera.SPInsight.Core.Models.DataModels.PolicyReports;
using Pelvera.SPInsight.Core.Models.DataModels.UsageReports;
using Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports;
using Pelvera.SPInsight.Core.Models.ViewModels.ConfigurationReports;

namespace Pelvera.SPInsight.Core
{
    public partial class ReportResultDetails
    {
        public async void GetReportResultDetailsDataTable<T>(string sName)
        {
            // The column selection is cleared before the load is queued, so it is already empty
            // when LoadReport<T> runs.
            view.SelectColumns = "";
            // BeginInvoke queues LoadReport<T> on the UI thread, and awaiting the returned
            // operation resumes only after that delegate has finished.
            await Application.Current.Dispatcher.BeginInvoke(new Action(LoadReport<T>));
        }

        #region "Methods"
        /// <summary>
        /// Each static converter wraps one data row in its matching view type, one view per row.
        /// </summary>
        private static ReportSearchApplicationManagedPropertiesView ToManagedPropertiesView(ReportSearchApplicationManagedProperties m)
        {
            return new ReportSearchApplicationManagedPropertiesView(m);
        }
        /// <summary>
        /// Returns true only when the row's jobId equals nyeizZ, so a filter that uses it keeps
        /// just that job's rows.
        /// </summary>
        private bool IsCrawledPropertyOfJob(ReportSearchApplicationCrawledProperties m)
        {
            return m.jobId == nyeizZ;
        }
        private static ReportSearchApplicationCrawledPropertiesView ToCrawledPropertiesView(ReportSearchApplicationCrawledProperties m)
        {
            return new ReportSearchApplicationCrawledPropertiesView(m);
        }
        private bool IsSEOPropertyOfJob(ReportSEOProperties m)
        {
            return m.jobId == nyeizZ;
        }
        private static ReportSEOPropertiesView ToSEOPropertiesView(ReportSEOProperties m)
        {
            return new ReportSEOPropertiesView(m);
        }
        #endregion

        #region "Lambda Functions"
        /// <summary>
        /// This method makes don visible and collapses dpd in the same step.
        /// </summary>
        private void ShowDoneStatus()
        {
            view.don.Visibility = Visibility.Visible;
            view.dpd.Visibility = Visibility.Collapsed;
        }
        #endregion
    }
}
