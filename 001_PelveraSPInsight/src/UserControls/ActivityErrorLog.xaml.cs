/*
 * Shows the activity and error logs for one job. The job comes from either a snapshot history
 * model or a live compare history model, depending on which constructor was used.
 * RetrieveActivityLog finds text files in the shared ActivityLog folder whose names carry the job
 * id and loads them into the ActivityLog rich text box; when the live compare job id lists several
 * ids, it appends one file per id. LoadActivityLogView runs on a thread pool task, fetches
 * ErrorActivityLog rows from the SharePointContext database and binds them to lstSPContentView,
 * with each UI change sent through the Dispatcher. For T301 tasks the job ids are read from the
 * saved TaskHistory.xml, and the saved live compare settings are loaded as well.
 */
#region Namespace
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.IO;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Models;
using Pelvera.SPInsight.Core;
using System.Linq;
using Pelvera.SPInsight.Core.Models;
using System.Xml.XPath;
using Pelvera.SPInsight.Core.Models.DataModels;
using System.Data.Entity;
using System.Threading.Tasks;
#endregion

namespace Pelvera.SPInsight.UserControls
{
    public partial class ActivityErrorLog : Page
    {
        /// <summary>
        /// Snapshot source; RetrieveActivityLog and LoadActivityLogView check it first, so when it
        /// is set it wins over the live compare model.
        /// </summary>
        public HistoryCollectionModel _snapShotViewModel;
        /// <summary>
        /// Filled by LoadActivityLogView for T301 tasks from the settings saved with that job's
        /// history.
        /// </summary>
        public LiveCompareSettings liveCompareSettings = null;
        /// <summary>
        /// Live compare source, whose JobId may hold several ids separated by commas.
        /// </summary>
        public CompareHistoryCollectionModel _liveCompareViewModel;
        /// <summary>
        /// Rows bound to lstSPContentView; LoadActivityLogView appends to it and does not clear it
        /// first.
        /// </summary>
        public List<ErrorActivityLog> errorLog = new List<ErrorActivityLog>();

        #region Constructors

        public ActivityErrorLog()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Keeps the snapshot model, so both loaders take their snapshot branch.
        /// </summary>
        public ActivityErrorLog(HistoryCollectionModel snapShotViewModel)
        {
            InitializeComponent();
            _snapShotViewModel = snapShotViewModel;
        }

        /// <summary>
        /// Keeps the live compare model; the snapshot field stays null, so both loaders take their
        /// live compare branch.
        /// </summary>
        public ActivityErrorLog(CompareHistoryCollectionModel liveCompareViewModel)
        {
            InitializeComponent();
            _liveCompareViewModel = liveCompareViewModel;
        }
        #endregion

        /// <summary>
        /// Rebuilds the settings saved with a past run: it resolves the job's history folder, finds
        /// the task's settings file in its settings subfolder, and deserializes it as
        /// LiveCompareSettings.
        /// </summary>
        public LiveCompareSettings GetLiveCompareSettings(string taskName, string taskType, string jobId)
        {
            LiveCompareSettings settings;
            TaskHistoryBase t = new TaskHistoryBase(taskName, taskType);

            string historyPath = t.GetHistoryPath(taskName, taskType, jobId);

            // Get history path and settings path
            string historyLocation = TaskManagerBase.TaskHistoryFolderPath + @"\" + historyPath + @"\" + "settings";

            string settingsFile = Pelvera.SPInsight.Core.TaskBase.GetTaskSettingsFile(taskName, historyLocation);

            settings = Pelvera.SPInsight.Core.XmlSerializationManager<LiveCompareSettings>.Deserialize(settingsFile);

            // When deserialization gives no object, null is returned without calling Read.
            if (settings != null)
            {
                // The path must be set before Read, which is called with the settings pointed at
                // this history folder.
                settings.TaskSettingsPath = historyLocation;
                settings.Read();
            }

            return settings;
        }
        /// <summary>
        /// Loads TaskHistory.xml from the same history folder that GetLiveCompareSettings uses,
        /// resolved from task name, type and job id.
        /// </summary>
        public XPathDocument GetHistoryFile(string taskName, string taskType, string jobId)
        {
            XPathDocument doc;
            TaskHistoryBase t = new TaskHistoryBase(taskName, taskType);

            string historyPath = t.GetHistoryPath(taskName, taskType, jobId);

            // Get history path
            string historyLocation = TaskManagerBase.TaskHistoryFolderPath + @"\" + historyPath + @"\" + "TaskHistory.xml";

            // XPathDocument reads the whole file at once, so a missing file throws here and the
            // caller's catch has to handle it.
            doc = new XPathDocument(historyLocation);

            return doc;
        }

        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
        }

        internal void RetrieveActivityLog()
        {
            try
            {
                // The snapshot branch replaces the document with a single file, while the live
                // compare branch appends one file per job id.
                if (_snapShotViewModel != null)
                {
                    string activityLogPath = TaskManagerBase.CommonUserDataPath + "\\ActivityLog";
                    string[] allfiles = System.IO.Directory.GetFiles(activityLogPath);

                    string activityFilePath = "";

                    foreach (string filePath in allfiles)
                    {
                        try
                        {
                            // The snapshot match uses the third dash-separated part up to its
                            // first dot; for a path ending in "x-y-123.txt" that part is "123",
                            // which is compared with JobId.
                            string[] nameSplit = filePath.Split('-');

                            // A file name with no dash is skipped outright.
                            if (nameSplit.Count() > 1)
                            {
                                string[] jobIdSplit = nameSplit[2].Split('.');

                                if (jobIdSplit[0] == _snapShotViewModel.JobId)
                                {
                                    activityFilePath = filePath;
                                    // Only the first matching file in GetFiles order is used.
                                    break;
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ActivityErrorLog", "RetrieveActivityLog()", "foreach", ex.Message);
                        }
                    }

                    string activityFileName = activityFilePath;

                    // Cleared first so an old log is not left showing when no file matches.
                    ActivityLog.Document.Blocks.Clear();

                    // Text is loaded only when the matched path names an existing file.
                    if (File.Exists(activityFileName))
                    {
                        // A range over the whole document, so the file text replaces the content.
                        TextRange range = new TextRange(ActivityLog.Document.ContentStart, ActivityLog.Document.ContentEnd);
                        FileStream fStream = new FileStream(activityFileName, FileMode.OpenOrCreate);
                        range.Load(fStream, DataFormats.Text);
                        fStream.Close();
                        fStream.Dispose();
                    }
                }
                else
                {
                    ActivityLog.Document.Blocks.Clear();

                    string jobIds = "";
                    jobIds = _liveCompareViewModel.JobId;
                    // For example, "12,15" gives the ids "12" and "15", which are searched one
                    // after the other.
                    string[] jobIdSplits = jobIds.Split(',');

                    string activityLogPath = TaskManagerBase.CommonUserDataPath + "\\ActivityLog";
                    string[] allfiles = System.IO.Directory.GetFiles(activityLogPath);

                    string activityFilePath = "";

                    // Each id in the comma separated JobId is matched in turn, and each matching
                    // file is appended to the same document. activityFilePath is cleared for each
                    // id, so an id with no file of its own adds nothing.
                    foreach (string jobId in jobIdSplits)
                    {
                        activityFilePath = "";
                        foreach (string filePath in allfiles)
                        {
                            try
                            {
                                string[] nameSplit = filePath.Split('-');

                                if (nameSplit.Count() > 1)
                                {
                                    // Unlike the snapshot branch, the live compare match uses the
                                    // second dash-separated part, up to its first dot.
                                    string[] jobIdSplit = nameSplit[1].Split('.');

                                    if (jobIdSplit[0] == jobId)
                                    {
                                        activityFilePath = filePath;
                                        break;
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("ActivityErrorLog", "RetrieveActivityLog()", "foreach", ex.Message);
                            }
                        }

                        string activityFileName = activityFilePath;

                        if (File.Exists(activityFileName))
                        {
                            // An empty range at ContentEnd, so each file's text is added after the
                            // text of the files before it.
                            TextRange range = new TextRange(ActivityLog.Document.ContentEnd, ActivityLog.Document.ContentEnd);
                            FileStream fStream = new FileStream(activityFileName, FileMode.OpenOrCreate);
                            range.Load(fStream, DataFormats.Text);
                            fStream.Close();
                            fStream.Dispose();
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ActivityErrorLog", "RetrieveActivityLog()", ex.Message);
            }
        }

        /// <summary>
        /// Works out the task name, type and job id from whichever model is set, then runs the
        /// database work on a thread pool task so the UI stays responsive.
        /// </summary>
        internal void LoadActivityLogView()
        {
            string TaskName = "";
            string TaskType = "";
            string JobId = "";

            // Unbinds the list right away so old rows are not shown while loading.
            lstSPContentView.ItemsSource = null;

            if (_snapShotViewModel != null)
            {
                TaskName = _snapShotViewModel.TaskName;
                TaskType = _snapShotViewModel.TaskType;
                JobId = _snapShotViewModel.JobId;
            }
            else if (_liveCompareViewModel != null)
            {
                TaskName = _liveCompareViewModel.TaskName;
                TaskType = _liveCompareViewModel.TaskType;
                JobId = _liveCompareViewModel.JobId;
            }


            Task.Run(async () =>
               {
                   try
                   {
                       // Control changes must run on the UI thread; awaiting the dispatch makes
                       // the loading panel appear before the query starts.
                       await this.Dispatcher.BeginInvoke((Action)(() =>
                       {
                           resultPanel.Visibility = Visibility.Collapsed;
                           loadingPanel.Visibility = Visibility.Visible;
                           Loading loading = new Loading();
                           loadingPanel.Children.Clear();
                           loadingPanel.Children.Insert(0, loading);
                       }));

                       DBConnectionString dbConnect = new DBConnectionString();
                       using (SharePointContext db = new SharePointContext(dbConnect.GetConnectionString()))
                       {
                           // T301 tasks read their job ids from the history file, not from the
                           // model.
                           if (TaskType == "T301")
                           {
                               this.liveCompareSettings = this.GetLiveCompareSettings(TaskName, TaskType, JobId);

                               XPathDocument doc = this.GetHistoryFile(TaskName, TaskType, JobId);
                               XPathNavigator navigator = doc.CreateNavigator();
                               // The JobId attribute on the TaskHistory element may list several
                               // ids, split on commas just below.
                               string value = navigator.SelectSingleNode("//TaskHistory/@JobId").Value;

                               List<string> webjobId = value.Split(',').ToList();

                               foreach (var webid in webjobId)
                               {
                                   // Convert.ToInt32 throws on any part that is not a number,
                                   // which sends control to the catch below.
                                   int job = Convert.ToInt32(webid);
                                   List<ErrorActivityLog> log = db.ErrorActivityLog.Where(m => m.JobId == job).ToList();
                                   this.errorLog.AddRange(log);
                               }

                               // When no rows match, a single placeholder row with only ScopeName
                               // set keeps the list from being blank.
                               if (this.errorLog.Count == 0)
                               {
                                   ErrorActivityLog logCtlFailed = new ErrorActivityLog();
                                   logCtlFailed.ScopeName = "No errors found";
                                   this.errorLog.Add(logCtlFailed);
                               }


                               await this.Dispatcher.BeginInvoke((Action)(() =>
                               {
                                   lstSPContentView.ItemsSource = this.errorLog;
                               }));
                           }
                           else
                           {
                               // Any task type other than T301 takes its job id from the snapshot
                               // model, not from the local JobId.
                               int job = Convert.ToInt32(this._snapShotViewModel.JobId);
                               //Snapshot
                               List<ErrorActivityLog> log = db.ErrorActivityLog.Where(m => m.JobId == job).ToList();
                               this.errorLog.AddRange(log);

                               if (this.errorLog.Count == 0)
                               {
                                   ErrorActivityLog logCtlFailed = new ErrorActivityLog();
                                   logCtlFailed.ScopeName = "No errors found";
                                   this.errorLog.Add(logCtlFailed);
                               }

                               await this.Dispatcher.BeginInvoke((Action)(() =>
                               {
                                   lstSPContentView.ItemsSource = this.errorLog;
                               }));
                           }
                       }

                       // Shows the results and hides the loading panel only after the list has
                       // been bound.
                       await this.Dispatcher.BeginInvoke((Action)(() =>
                       {
                           resultPanel.Visibility = Visibility.Visible;
                           loadingPanel.Visibility = Visibility.Collapsed;
                       }));
                      
                   }
                   catch (Exception ex)
                   {
                       ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "LoadActivityLogView()", ex.Message);
                   }
               });
        }

        private void lstContentView_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            SetlstSPContentViewColumnWidth();
        }

        /// <summary>
        /// Shares the list width equally among all GridView columns; for example, 600 pixels over 4
        /// columns gives each column 150.
        /// </summary>
        private void SetlstSPContentViewColumnWidth()
        {
            try
            {
                GridView gView = lstSPContentView.View as GridView;
                double lstWidth = lstSPContentView.ActualWidth;

                // Before layout ActualWidth is 0, so the widths are left alone.
                if (lstWidth > 0)
                {
                    for (int colCount = 0; colCount < gView.Columns.Count; colCount++)
                    {
                        gView.Columns[colCount].Width = (lstWidth) / gView.Columns.Count;
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "SetlstSPContentViewColumnWidth", ex.Message);
            }
        }

        private void refreshButton_Click(object sender, RoutedEventArgs e )
        {
        }

        /// <summary>
        /// Clears the search box; TheField_SelectionChanged then hides this button once the text is
        /// empty.
        /// </summary>
        private void closeButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                TheField.Clear();
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "closeButton_Click", ex.Message);
            }
        }

        private void comparisonDefinitionButton_Click(object sender, RoutedEventArgs e)
        {
        }
        /// <summary>
        /// The clear button is shown only while the search box holds at least one character.
        /// </summary>
        private void TheField_SelectionChanged(object sender, RoutedEventArgs e)
        {
            try
            {
                if (TheField.Text.Length >= 1)
                {
                    closeButton.Visibility = Visibility.Visible;
                }
                else
                {
                    closeButton.Visibility = Visibility.Collapsed;
                }
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "TheField_SelectionChanged", ex.Message);
            }
        }
        private void TheField_KeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                // Return is accepted but does nothing; only Escape clears the box.
                if (e.Key == Key.Return)
                {
                }
                else if (e.Key == Key.Escape)
                {
                    TheField.Clear();
                }
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "TheField_KeyDown", ex.Message);
            }
        }

    }
}
