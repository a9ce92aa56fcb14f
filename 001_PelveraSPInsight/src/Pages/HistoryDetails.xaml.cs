using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Controls;
using System.Windows.Input;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for HistoryDetails.xaml: the runs of past reports, newest first, read from
    /// the task history. Opened from the history page it lists every run; opened from a report
    /// category it lists the runs on the connected site by the connected user. A double-click or
    /// Enter on a run shows its result in a ViewResult in the frame that hosts this page.
    /// </summary>
    public partial class HistoryDetails : Page
    {
        internal HistoryPage _historyPage;
        internal ConnectAgent _connectAgent;
        internal TaskSettings _taskSettings;
        internal ReportType _reportType;
        internal List<ListBoxHistoryModel> _reportHistoryListModel = new List<ListBoxHistoryModel>();

        public HistoryDetails(HistoryPage historyPage)
        {
            InitializeComponent();
            _historyPage = historyPage;
            LoadAllReports();
        }

        public HistoryDetails(ReportType reportType, ConnectAgent connectAgent, TaskSettings taskSettings)
        {
            InitializeComponent();
            _reportType = reportType;
            _connectAgent = connectAgent;
            _taskSettings = taskSettings;
            LoadAllReports();
        }

        /// <summary>
        /// Fills the list from the task history table. With a connect agent, a run is kept only
        /// when its saved settings name the agent's site collection and user.
        /// </summary>
        public void LoadAllReports()
        {
            try
            {
                _reportHistoryListModel.Clear();
                TaskManagerBase _taskManager = new TaskManagerBase();
                DataTable taskManagerHistoryRecordsTable = _taskManager.TaskHistoryTable;
                taskManagerHistoryRecordsTable.DefaultView.Sort = "StartTime desc";
                foreach (DataRow taskRow in taskManagerHistoryRecordsTable.DefaultView.ToTable().Rows)
                {
                    string taskName = taskRow["TaskName"].ToString();
                    string taskJobID = taskRow["JobId"].ToString();
                    string taskType = taskRow["TaskType"].ToString();
                    if (_connectAgent != null)
                    {
                        string taskFolderPath = TaskManagerBase.TaskHistoryFolderPath + @"\" + taskRow["ActivityLogPath"].ToString() + @"\settings\Details.xml";
                        using (var settings = XmlSerializationManager<TaskSettings>.Deserialize(taskFolderPath))
                        {
                            if (settings == null || _connectAgent._url.TrimEnd('/') != settings.SourceSite.SiteCollectionURL.TrimEnd('/') || _connectAgent.UserName != settings.ReportInfo.reportUserName)
                                continue;
                        }
                    }
                    _reportHistoryListModel.Add(new ListBoxHistoryModel { TaskName = taskName, JobID = taskJobID, TaskType = taskType });
                }
                historyBox.ItemsSource = null;
                historyBox.ItemsSource = _reportHistoryListModel;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("HistoryDetails", "LoadAllReports", ex.Message);
            }
        }

        private void OpenResult()
        {
            try
            {
                ListBoxHistoryModel model = historyBox.SelectedItem as ListBoxHistoryModel;
                if (model != null)
                {
                    NavigationService.Navigate(new ViewResult(this, model));
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("HistoryDetails", "OpenResult", ex.Message);
            }
        }

        private void historyBox_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            OpenResult();
        }

        private void historyBox_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Enter)
                OpenResult();
        }
    }
}
