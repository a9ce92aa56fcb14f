/*
 * Lists up to five recent task-history records for the connected site and user, and opens the
 * history page for the one the user picks. The constructor loads the list at once: LoadAllReports
 * sorts the task history table newest first and reads each record's saved settings file. It keeps
 * the rows whose source site URL and report user name match the connect agent. The matches are
 * bound to historyBox. Selecting or double-clicking an entry builds a HistoryPage for it, places
 * that page in the main window's menu and navigates its frame to the page's history context. Every
 * handler logs exceptions instead of rethrowing them.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Controls;
using System.Windows.Input;
using Pelvera.SPInsight.Core;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Pages
{
    public partial class DashboardReportHistory : System.Windows.Controls.UserControl
    {
        public DashboardReportHistory(ConnectAgent connectAgent)
        {
            InitializeComponent();
            _connectAgent = connectAgent;
            LoadAllReports();
        }

        internal HistoryPage _historyPage;
        internal ConnectAgent _connectAgent;
        /// <summary>
        /// Filled by LoadAllReports and not cleared there, so matches from a later call are added
        /// to any entries already present.
        /// </summary>
        internal List<ListBoxHistoryModel> _reportHistoryListModel = new List<ListBoxHistoryModel>();

        public void LoadAllReports()
        {
            try
            {
                DataTable taskManagerHistoryRecordsTable = null;

                TaskManagerBase _taskManager = new TaskManagerBase();
                taskManagerHistoryRecordsTable = _taskManager.TaskHistoryTable;

                // Sorting the default view and copying it with ToTable gives a table whose rows
                // are in StartTime order, newest first.
                taskManagerHistoryRecordsTable.DefaultView.Sort = "StartTime desc";
                taskManagerHistoryRecordsTable = taskManagerHistoryRecordsTable.DefaultView.ToTable();

                // With no rows, CopyToDataTable throws an InvalidOperationException, so an empty
                // history goes straight to the catch and historyBox is never bound.
                taskManagerHistoryRecordsTable = taskManagerHistoryRecordsTable.AsEnumerable().OfType<DataRow>().CopyToDataTable();
                int val = taskManagerHistoryRecordsTable.Rows.Count;

                if (taskManagerHistoryRecordsTable != null)
                {
                    foreach (DataRow taskRow in taskManagerHistoryRecordsTable.Rows)
                    {
                        string taskName = taskRow["TaskName"].ToString();
                        string taskJobID = taskRow["JobId"].ToString();
                        string taskType = taskRow["TaskType"].ToString();
                        string taskPath = taskRow["ActivityLogPath"].ToString();
                        // For a row whose ActivityLogPath is Job1, this reads <history
                        // folder>\Job1\settings\Details.xml.
                        string taskFolderPath = TaskManagerBase.TaskHistoryFolderPath + @"\" + taskPath + @"\settings\Details.xml";
                        // The settings object is disposed at the end of each row, including the
                        // row that hits the five-entry break.
                        using (var settings = XmlSerializationManager<Core.Models.TaskSettings>.Deserialize(taskFolderPath))
                        {
                            string _SiteName = null;
                            if (settings != null)
                            {
                                // Trailing slashes are trimmed on both sides, so a URL ending in
                                // '/' matches the same URL without it; the comparisons are
                                // case-sensitive.
                                _SiteName = _connectAgent._url.TrimEnd('/');
                                if ((((_SiteName == settings.SourceSite.SiteCollectionURL.TrimEnd('/')) && (_connectAgent.credentialUserName == settings.ReportInfo.reportUserName))))
                                {
                                    _reportHistoryListModel.Add(new ListBoxHistoryModel { TaskName = taskName, JobID = taskJobID, TaskType = taskType });
                                    // Because rows are newest first, stopping at five matches
                                    // keeps the five latest records for this site and user.
                                    if (_reportHistoryListModel.Count() == 5)
                                        break;
                                }
                            }
                        }
                    }
                    // Bound even when nothing matched, which shows an empty list.
                    historyBox.ItemsSource = _reportHistoryListModel;
                    historyBox.Visibility = System.Windows.Visibility.Visible;
                }

            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("DashboardReportHistory", "LoadAllReports", ex.Message);
            }
        }

        private void historyBox_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            try
            {
                // Null when nothing is selected; HistoryPage then receives null as its record.
                ListBoxHistoryModel _obj = historyBox.SelectedItem as ListBoxHistoryModel;
                HistoryPage historyPage = new HistoryPage(_connectAgent, _obj);
                // Navigation happens only when the page produced a history context; otherwise
                // nothing changes.
                if (historyPage != null && historyPage._HistoryContext != null)
                {
                    Home home = System.Windows.Application.Current.MainWindow as Home;
                    home.HomeMenu.ContentPage = historyPage;
                    // Selects the fourth menu entry so the menu matches the page that was just
                    // placed in ContentPage.
                    home.HomeMenu.MenuList.SelectedIndex = 3;
                    historyPage.HistoryPageFrame.Navigate(historyPage._HistoryContext);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("DashboardReportHistory", "historyBox_MouseDoubleClick", ex.Message);
            }
        }

        private void historyBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                ListBoxHistoryModel _obj = historyBox.SelectedItem as ListBoxHistoryModel;
                HistoryPage historyPage = new HistoryPage(_connectAgent, _obj);
                if (historyPage != null && historyPage._HistoryContext != null)
                {
                    Home home = System.Windows.Application.Current.MainWindow as Home;
                    home.HomeMenu.ContentPage = historyPage;
                    home.HomeMenu.MenuList.SelectedIndex = 3;
                    // Only the selection path calls ShowResults(null) before navigating; the
                    // double-click path navigates directly.
                    historyPage._HistoryContext.ShowResults(null);
                    historyPage.HistoryPageFrame.Navigate(historyPage._HistoryContext);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("DashboardReportHistory", "historyBox_SelectionChanged", ex.Message);
            }
        }
    }

    /// <summary>
    /// One history list entry, holding the task name, job id and task type copied from a history
    /// row.
    /// </summary>
    public class ListBoxHistoryModel
    {
        public string TaskName { get; set; }
        public string JobID { get; set; }
        public string TaskType { get; set; }
    }
}
