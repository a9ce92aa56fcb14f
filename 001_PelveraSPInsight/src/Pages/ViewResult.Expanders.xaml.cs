/*
 * Expands the expanders inside report list views by walking the WPF visual tree on the UI
 * dispatcher, and filters deleted-site records for the selected user row into a grid. Several
 * async helpers differ only in which list view they pass to FindListViewItem: the security list
 * when rpType is Security, otherwise the user access list. FindListViewItem recurses through all
 * visual children and hands each ListViewItem it meets to ExpandListViewItem, which sets
 * IsExpanded on every Expander below it. Failures are written to the error log rather than
 * rethrown.
 */
namespace Pelvera.SPInsight.Pages
{
    #region Using Directives

    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Data;
    using System.Windows;
    using System.Windows.Media;
    using System.Windows.Controls;
    using System.Threading.Tasks;

    using Pelvera.SPInsight.Core.Models;
    using Pelvera.SPInsight.Core.Models.DataModels.SecurityReports;
    using Pelvera.Windows.Application.Logging;

    #endregion

    /// <summary>
    /// Interaction logic for ViewResult.xaml
    /// </summary>
    public partial class ViewResult : Page
    {
        #region Button Expander Methods

        /// <summary>
        /// to expand the items of the current report
        /// </summary>
        /// <returns></returns>
        private async Task SecurityReportJob()
        {
            // Any ReportType other than Security falls through to the user access list.
            if (rpType == ReportType.Security)
            {
                await FindListViewItem(lvwSecurityReport);
            }
            else
            {
                await FindListViewItem(lvwUserAccessReport);
            }
        }
        /// <summary>
        /// to clear search
        /// </summary>
        private async Task ClearSearch()
        {
            try
            {
                // Disables the select-all checkbox and hides the progress label on the UI thread
                // before the expansion pass starts.
                await Dispatcher.BeginInvoke(new Action(() =>
                {
                    ChkAllcheckbox.IsEnabled = false;
                    this.ProgressbarLabel.Visibility = System.Windows.Visibility.Hidden;
                }));

                if (rpType == ReportType.Security)
                {
                    await FindListViewItem(lvwSecurityReport);
                }
                else
                {
                    await FindListViewItem(lvwUserAccessReport);
                }

                // The message appears only after the expansion pass has finished, because
                // FindListViewItem is awaited first.
                await Dispatcher.BeginInvoke(new Action(() =>
                {
                    MessageBox.Show(SPInsightMessageResource.SecurityResult_ClearSearch);
                }));
            }
            catch (Exception e)
            {
                // Only the exception message is logged, and the caller still sees a completed
                // task.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "ClearSearch", e.Message);
            }
        }
        /// <summary>
        /// to expand listview item
        /// </summary>
        private async Task ExpanderClose()
        {
            await FindListViewItem(lvwUserAccessReport);
        }

        private async Task CloseWindow()
        {
            await FindListViewItem(lvwUserAccessReport);
        }

        private async Task CloseItem()
        {
            await FindListViewItem(lvwUserAccessReport);
        }

        private async Task RefreshUserAccessItems()
        {
            await FindListViewItem(lvwUserAccessReport);
        }

        /// <summary>
        /// Holds the subset of lstDeletedSitesReports for the current job and selected login; each
        /// call replaces it rather than appending.
        /// </summary>
        private List<ReportDeletedSiteDetails> lstReportDeletedSiteDetails = new List<ReportDeletedSiteDetails>();
        private List<ReportDeletedSiteDetails> lstDeletedSitesReports = new List<ReportDeletedSiteDetails>();

        private async Task getDeletedFiles()
        {
            try
            {
                var selectedItem = (DataRowView)lvwActualUserAccess.SelectedItem;
                lstReportDeletedSiteDetails.Clear();
                if (selectedItem != null)
                {
                    // Column 1 of the selected row is compared as a string with Login_Name; a row
                    // holding "jdoe" there keeps only records with Login_Name "jdoe" and jobId
                    // equal to resultJobId.
                    lstReportDeletedSiteDetails = lstDeletedSitesReports.Where
                        (m => m.jobId == this.resultJobId && m.Login_Name == selectedItem.Row.ItemArray[1].ToString()).ToList();

                    await Dispatcher.BeginInvoke(new Action(() =>
                    {
                        // Assigned inside the dispatcher call because the grid belongs to the UI
                        // thread.
                        dgdDeletedSitesReport.ItemsSource = lstReportDeletedSiteDetails;
                        MessageBox.Show(SPInsightMessageResource.DeletedMessages_NoLogin);
                    }));
                }
            }
            catch (Exception e)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "getDeletedFiles", e.Message);
            }
        }

        #endregion

        /// <summary>
        /// Opens every expander inside the given list item.
        /// </summary>
        private void ExpandListViewItem(DependencyObject item)
        {
            // Depth-first: each child is checked for Expander, then its own children are visited,
            // so expanders nested at any depth are opened.
            for (int i = 0; i < VisualTreeHelper.GetChildrenCount(item); i++)
            {
                DependencyObject child = VisualTreeHelper.GetChild(item, i);
                Expander expander = child as Expander;
                if (expander != null)
                {
                    expander.IsExpanded = true;
                }
                ExpandListViewItem(child);
            }
        }

        #region Find ListView Item
        /// <summary>
        /// to expand the listview items below the given element
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        public async Task FindListViewItem(DependencyObject obj)
        {
            try
            {
                // InvokeAsync with a Func<Task> yields an operation whose result is the inner
                // Task; the first await gets that Task and the second waits for the async lambda,
                // including its recursive calls, to finish.
                await await Dispatcher.InvokeAsync(new Func<Task>(async () =>
                {
                    // When obj has no visual children the loop body never runs, so nothing below
                    // it is expanded.
                    for (int i = 0; i < VisualTreeHelper.GetChildrenCount(obj); i++)
                    {
                        // The per-child catch logs and moves on, so one failing branch does not
                        // stop the remaining children.
                        try
                        {
                            // This check sits inside the loop, so a ListViewItem with three visual
                            // children is passed to ExpandListViewItem three times.
                            var tsk = obj as ListViewItem;
                            if (tsk != null)
                            {
                                ExpandListViewItem(tsk);
                            }
                            DependencyObject child = VisualTreeHelper.GetChild(obj, i);
                            await FindListViewItem(child);
                        }
                        catch (Exception e)
                        {
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "FindListViewItem", e.Message);
                        }
                    }
                }));
            }
            catch (Exception e)
            {
                // Catches errors raised while scheduling or awaiting the dispatcher operation
                // itself.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "FindListViewItem", e.Message);
            }
        }
        #endregion
    }
}
