using System;
using System.CodeDom.Compiler;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Interop;
using System.Xml;
using System.Xml.XPath;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Utilities;
using Pelvera.SPInsight.UserControls;
using Pelvera.SPInsight.ViewModel;
using Pelvera.Windows.Application.Logging;
using Pelvera.Windows.Application.Schedule;
namespace Pelvera.SPInsight.Pages
{
	public class LiveCompareManageScheduleJob : Page, System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector
	{
		private class ScheduleListItem
		{
			public string TaskName
			{
				get;
				set;
			}

			public string TaskType
			{
				get;
				set;
			}

			public string Status
			{
				get;
				set;
			}

			public string URL1
			{
				get;
				set;
			}

			public string URL2
			{
				get;
				set;
			}

			public string LastRunTime
			{
				get;
				set;
			}

			public string NextRunTime
			{
				get;
				set;
			}

			public string LastRunResult
			{
				get;
				set;
			}

			public string IsSelected
			{
				get;
				set;
			}

			public string Tag
			{
				get;
				set;
			}

			public string Image
			{
				get;
				set;
			}

			public string Author
			{
				get;
				set;
			}

			public string Triggers
			{
				get;
				set;
			}

			public string ReportName
			{
				get;
				set;
			}

			public string ElapsedTime
			{
				get;
				set;
			}
		}

		internal LiveCompare liveCompare;

		internal Home homeWindow;

		internal WindowInteropHelper interopHelper;

		internal ConnectAgent connectAgent;

		internal LiveCompareSettings liveCompareSettings;

		private volatile int historyLoadGeneration;

		internal Grid layoutRoot;

		internal Grid scheduledJobsGrid;

		internal Button editButton;

		internal Button refreshButton;

		internal Button deleteButton;

		internal StackPanel actionsPanel;

		internal Grid searchGrid;

		internal TextBox TheField;

		internal Button closeButton;

		internal Button searchButton;

		internal System.Windows.Controls.ListView compareScheduledListView;

		internal GridView compareScheduledGridView;

		internal Grid noRecordsGrid;

		internal Grid loadingGrid;

		internal TextBlock loadingText;

		internal GridSplitter historySplitter;

		internal Grid historyGrid;

		internal System.Windows.Controls.ListView historyListView;

		internal GridView historyGridView;

		internal Grid historyLoadingGrid;

		private bool _contentLoaded;

		public LiveCompareManageScheduleJob(LiveCompare liveCompare)
		{
			InitializeComponent();
			Loaded += new RoutedEventHandler(LiveCompareManageScheduleJob_Loaded);
			this.liveCompare = liveCompare;
			homeWindow = Application.Current.MainWindow as Home;
		}

		private void LiveCompareManageScheduleJob_Loaded(object a, RoutedEventArgs e)
		{
			try
			{
				LoadScheduledJobs();
				Loaded -= new RoutedEventHandler(LiveCompareManageScheduleJob_Loaded);
			}
			catch (Exception e2)
			{
				ErrorLog.ActiveErrorLogWriter.WriteToLog("LiveCompareManageSchedule", "LiveCompareManageScheduleJob_Loaded", e2.Message);
			}
		}

		private void LoadScheduledJobs()
		{
			Task.Run(async delegate
			{
				try
				{
					await Application.Current.Dispatcher.BeginInvoke(new Action(ShowLoading), new object[0]);
					List<ScheduleListItem> scheduleList = new List<ScheduleListItem>();
					ScheduleListItem scheduleItem = null;
					dynamic job = null;
					if (Directory.Exists(TaskManagerBase.TasksFolderPath))
					{
						string[] directories = Directory.GetDirectories(TaskManagerBase.TasksFolderPath);
						object scheduleFilter = null;
						foreach (string path in directories)
						{
							string task = path.Substring(path.LastIndexOf("\\") + 1);
							try
							{
								using (LiveCompareSettings settings = LiveCompareSettings.CreateInstance(task, "T301"))
								{
									string detailsPath = TaskManagerBase.TaskHistoryFolderPath + "\\" + task + "\\settings\\Details.xml";
									Type typeFromProgID = Type.GetTypeFromProgID(TaskManagerBase.JobSchedulerProgID);
									dynamic scheduler = Activator.CreateInstance(typeFromProgID);
									scheduler.ScheduleHandle = TaskManagerBase.JobSchedulerHandle;
									job = scheduler.Job(task);
									if (settings != null)
									{
										TaskManagerBase taskManager = new TaskManagerBase();
										TaskHistoryBase taskHistoryBase = new TaskHistoryBase(settings.TaskName, settings.TaskType);
										taskHistoryBase.TaskHistoryTable = taskManager.TaskHistoryTable;
										scheduleItem = new ScheduleListItem();
										scheduleItem.TaskName = settings.TaskName;
										scheduleItem.ReportName = settings.TaskName;
										scheduleItem.URL1 = settings.SiteDetails[0].SourceSite.URL;
										scheduleItem.URL2 = settings.SiteDetails[1].SourceSite.URL;
										dynamic nextRunTime = ScheduleTaskSettings.GetNextRunTime(job);
										string remarks = taskHistoryBase.ReadRemarks(settings.TaskName, settings.TaskType);
										scheduleItem.LastRunResult = remarks;
										dynamic schedules = job.GetSchedules(scheduleFilter);
										string triggers = schedules[0];
										scheduleItem.Triggers = triggers;
										scheduleItem.NextRunTime = nextRunTime;
										scheduleItem.LastRunTime = ScheduleTaskSettings.GetLastRunTime(job);
										scheduleItem.Author = job.account;
										scheduleItem.Tag = detailsPath;
										scheduleList.Add(scheduleItem);
									}
								}
							}
							catch (Exception ex2)
							{
								ErrorLog.ActiveErrorLogWriter.WriteToLog("LiveCompareManageScheduleJobs", "LoadScheduledJobs", ex2.Message);
							}
						}
						List<ScheduleListItem> blankmodel = new List<ScheduleListItem>();
						if (scheduleList.Count > 0)
						{
							await Application.Current.Dispatcher.BeginInvoke(new Action(delegate
							{
								compareScheduledListView.ItemsSource = blankmodel;
								compareScheduledListView.ItemsSource = scheduleList;
								CollectionView view = (CollectionView)CollectionViewSource.GetDefaultView(compareScheduledListView.ItemsSource);
								view.Filter = ScheduleFilter;
								compareScheduledListView.SelectedIndex = 0;
							}), new object[0]);
						}
						else
						{
							await Application.Current.Dispatcher.BeginInvoke(new Action(delegate
							{
								compareScheduledListView.ItemsSource = blankmodel;
								compareScheduledListView.ItemsSource = scheduleList;
							}), new object[0]);
						}
						await Application.Current.Dispatcher.BeginInvoke(new Action(delegate
						{
							compareScheduledListView.Visibility = Visibility.Visible;
							loadingGrid.Visibility = Visibility.Collapsed;
							if (scheduleList.Count == 0)
							{
								compareScheduledListView.ItemsSource = blankmodel;
								compareScheduledListView.ItemsSource = scheduleList;
								noRecordsGrid.Visibility = Visibility.Visible;
							}
						}), new object[0]);
					}
					else
					{
						await Application.Current.Dispatcher.BeginInvoke(new Action(delegate
						{
							compareScheduledListView.ItemsSource = scheduleList;
							compareScheduledListView.Items.Refresh();
							compareScheduledListView.Visibility = Visibility.Visible;
							loadingGrid.Visibility = Visibility.Collapsed;
							noRecordsGrid.Visibility = Visibility.Visible;
						}), new object[0]);
					}
					await Application.Current.Dispatcher.BeginInvoke(new Action(LoadSelectedHistory), new object[0]);
				}
				catch (Exception ex3)
				{
					ErrorLog.ActiveErrorLogWriter.WriteToLog("LiveCompareManageScheduleJobs", "LoadScheduledJobs", ex3.Message);
				}
			});
		}

		public async Task CheckRecordsCount()
		{
			try
			{
				List<ScheduleListItem> Tempmodel = new List<ScheduleListItem>();
				Tempmodel.Add(new ScheduleListItem
				{
					ReportName = "No scheduled reports found"
				});
				await Application.Current.Dispatcher.BeginInvoke(new Action(delegate
				{
					compareScheduledListView.ItemsSource = Tempmodel;
					compareScheduledListView.Visibility = Visibility.Visible;
					loadingGrid.Visibility = Visibility.Collapsed;
				}), new object[0]);
			}
			catch (Exception ex)
			{
				ErrorLog.ActiveErrorLogWriter.WriteToLog("LiveCompareManageScheduleJobs", "CheckRecordsCount", ex.Message);
			}
		}

		private bool ScheduleFilter(object a)
		{
			try
			{
				if (string.IsNullOrEmpty(TheField.Text))
				{
					return true;
				}
				return (a as ScheduleListItem).TaskName.ToUpper().Contains(TheField.Text.ToUpper()) || (a as ScheduleListItem).URL1.ToUpper().Contains(TheField.Text.ToUpper());
			}
			catch (Exception ex)
			{
				ErrorLog.ActiveErrorLogWriter.WriteToLog("LiveCompareManageScheduleJobs", "ScheduleFilter", ex.Message);
				return false;
			}
		}

		private void editschedule_Click(object a, RoutedEventArgs e)
		{
			try
			{
				ScheduleListItem scheduleListObj = compareScheduledListView.SelectedItem as ScheduleListItem;
				EditSchedule(scheduleListObj);
			}
			catch (Exception ex)
			{
				ErrorLog.ActiveErrorLogWriter.WriteToLog("LiveCompareManageScheduleJobs", "editschedule_Click", ex.Message);
			}
		}

		private void EditSchedule(ScheduleListItem scheduleListObj)
		{
			try
			{
				MyHub.IsEditScheduleTaskRun = true;
				MyHub.isLiveCompareCancelled = true;
				Home home = Application.Current.MainWindow as Home;
				LiveCompareSettings settings = LiveCompareSettings.CreateInstance(scheduleListObj.TaskName, "T301");
				LiveCompare selectedPage = new LiveCompare(settings, true);
				home.pages.pageFrame.Navigate(selectedPage);
			}
			catch (Exception ex)
			{
				ErrorLog.ActiveErrorLogWriter.WriteToLog("LiveCompareManageScheduleJobs", "editschedule_Click", ex.Message);
			}
		}

		private void refresh_Click(object a, RoutedEventArgs e)
		{
			LoadScheduledJobs();
		}

		/// <summary>
		/// Reloads the scheduled compares once a run has executed, so its last and next run show.
		/// </summary>
		public void RefreshScheduleListOnExcute()
		{
			LoadScheduledJobs();
		}

		private void delete_Click(object a, RoutedEventArgs e)
		{
			try
			{
				IList selectedList = compareScheduledListView.SelectedItems;
				ScheduleListItem scheduleItem = null;
				string empty = string.Empty;
				if (selectedList.Count == 0)
				{
					return;
				}
				if (selectedList.Count > 1)
				{
					empty = string.Concat("Are you sure you want to remove the selected scheduled reports?");
				}
				else
				{
					scheduleItem = compareScheduledListView.SelectedItem as ScheduleListItem;
					empty = string.Concat("Are you sure you want to remove the scheduled report '" + scheduleItem.ReportName + "' ?");
				}
				MessageBoxResult messageBoxResult = ((CloseAction(empty) == MessageBoxResult.Yes) ? MessageBoxResult.Yes : MessageBoxResult.No);
				if (messageBoxResult != MessageBoxResult.No && selectedList != null && selectedList.Count > 0)
				{
					foreach (object item in selectedList)
					{
						ScheduleListItem taskObj = item as ScheduleListItem;
						ScheduleTaskSettings.DeleteTask(taskObj.TaskName);
						if (File.Exists(taskObj.Tag))
						{
							File.Delete(taskObj.Tag);
						}
					}
					LoadScheduledJobs();
				}
			}
			catch (Exception ex2)
			{
				ErrorLog.ActiveErrorLogWriter.WriteToLog("LiveCompareManageScheduleJobs", "delete_Click", ex2.Message);
			}
		}

		public MessageBoxResult CloseAction(string message)
		{
			Home home = Application.Current.MainWindow as Home;
			WindowInteropHelper helper = null;
			MessageBoxResult result = MessageBoxResult.None;
			ConfirmClose dialog = new ConfirmClose();
			dialog.contentText.Text = message;
			helper = new WindowInteropHelper(dialog)
			{
				Owner = new WindowInteropHelper(home).Handle
			};
			dialog.ShowDialog();
			result = dialog.Result;
			return result;
		}

		private void TheField_SelectionChanged(object a, RoutedEventArgs e)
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
				ErrorLog.ActiveErrorLogWriter.WriteToLog("LiveCompareManageScheduleJobs", "TheField_SelectionChanged", ex.Message);
			}
		}

		private void TheField_KeyDown(object a, KeyEventArgs e)
		{
			try
			{
				if (e.Key == Key.Return)
				{
					CollectionViewSource.GetDefaultView(compareScheduledListView.ItemsSource).Refresh();
				}
				else if (e.Key == Key.Escape)
				{
					TheField.Clear();
					CollectionViewSource.GetDefaultView(compareScheduledListView.ItemsSource).Refresh();
				}
			}
			catch (Exception ex)
			{
				ErrorLog.ActiveErrorLogWriter.WriteToLog("LiveCompareManageScheduleJobs", "TheField_KeyDown", ex.Message);
			}
		}

		private void closeButton_Click(object a, RoutedEventArgs e)
		{
			try
			{
				TheField.Clear();
				CollectionViewSource.GetDefaultView(compareScheduledListView.ItemsSource).Refresh();
			}
			catch (Exception ex)
			{
				ErrorLog.ActiveErrorLogWriter.WriteToLog("LiveCompareManageScheduleJobs", "closeButton_Click", ex.Message);
			}
		}

		private void ReportName_PreviewMouseDown(object a, MouseButtonEventArgs e)
		{
			try
			{
				TextBlock textBlock = a as TextBlock;
				ContentPresenter presenter = textBlock.TemplatedParent as ContentPresenter;
				ScheduleListItem scheduleListObj = presenter.Content as ScheduleListItem;
				EditSchedule(scheduleListObj);
			}
			catch (Exception ex)
			{
				ErrorLog.ActiveErrorLogWriter.WriteToLog("LiveCompareManageScheduleJobs", "TextBlock_PreviewMouseDown", ex.Message);
			}
		}

		private void compareScheduledListViewItem_MouseDoubleClick(object a, MouseButtonEventArgs e)
		{
			try
			{
				ScheduleListItem scheduleListObj = compareScheduledListView.SelectedItem as ScheduleListItem;
				if (scheduleListObj.TaskName != "No scheduled reports found")
				{
					EditSchedule(scheduleListObj);
				}
			}
			catch (Exception ex)
			{
				ErrorLog.ActiveErrorLogWriter.WriteToLog("LiveCompareManageScheduleJobs", "compareScheduledListViewItem_MouseDoubleClick", ex.Message);
			}
		}

		private void compareScheduledListView_SizeChanged(object a, SizeChangedEventArgs e)
		{
			SetScheduledListColumnWidth();
		}

		private void SetScheduledListColumnWidth()
		{
			try
			{
				double actualWidth = compareScheduledListView.ActualWidth;
				if (actualWidth > 0.0)
				{
					for (int i = 0; i < (compareScheduledListView.View as GridView).Columns.Count; i++)
					{
						(compareScheduledListView.View as GridView).Columns[i].Width = actualWidth / 7.0;
					}
				}
			}
			catch (Exception ex)
			{
				ErrorLog.ActiveErrorLogWriter.WriteToLog("LiveCompareManageScheduleJobs", "SetlstSPContentViewColumnWidth", ex.Message);
			}
		}

		private void searchButton_Click(object a, RoutedEventArgs e)
		{
			try
			{
				CollectionViewSource.GetDefaultView(compareScheduledListView.ItemsSource).Refresh();
			}
			catch (Exception ex)
			{
				ErrorLog.ActiveErrorLogWriter.WriteToLog("LiveCompareManageScheduleJobs", "searchButton_Click", ex.Message);
			}
		}

		private void ViewReport_PreviewMouseDown(object a, MouseButtonEventArgs e)
		{
			try
			{
				Cursor = Cursors.Wait;
				TextBlock textBlock = a as TextBlock;
				ContentPresenter presenter = textBlock.TemplatedParent as ContentPresenter;
				CompareHistoryCollectionModel dataModel = presenter.Content as CompareHistoryCollectionModel;
				if (File.Exists(dataModel.ViewReport))
				{
					ProcessStartInfo sInfo = new ProcessStartInfo(dataModel.ViewReport);
					Process.Start(sInfo);
				}
				Cursor = Cursors.Arrow;
			}
			catch (Exception ex)
			{
				ErrorLog.ActiveErrorLogWriter.WriteToLog("LiveCompareManageScheduleJobs", "TextBlock_PreviewMouseDown", ex.Message);
			}
		}

		private void HistorySetColumnWidth()
		{
			try
			{
				double actualWidth = historyListView.ActualWidth;
				if (actualWidth > 0.0)
				{
					for (int i = 0; i < (historyListView.View as GridView).Columns.Count; i++)
					{
						(historyListView.View as GridView).Columns[i].Width = actualWidth / 7.0;
					}
				}
			}
			catch (Exception ex)
			{
				ErrorLog.ActiveErrorLogWriter.WriteToLog("LiveCompareManageScheduleJobs", "HistorySetColumnWidth", ex.Message);
			}
		}

		private void HistoryListView_MouseDoubleClick(object a, MouseButtonEventArgs e)
		{
			try
			{
				CompareHistoryCollectionModel dataModel = historyListView.SelectedItem as CompareHistoryCollectionModel;
				if (dataModel.StartTime != "No report history found")
				{
					CompareHistoryCollectionModel cmModel = historyListView.SelectedItem as CompareHistoryCollectionModel;
					liveCompare.viewResult = new CompareViewResult(liveCompare, cmModel.TaskName, cmModel.TaskType, cmModel.JobId);
					CompareViewResult(cmModel.TaskName, cmModel.JobId, cmModel.TaskType);
					liveCompare.PageFrame.Navigate(liveCompare.viewResult);
				}
			}
			catch (Exception ex)
			{
				ErrorLog.ActiveErrorLogWriter.WriteToLog("LiveCompareManageScheduleJobs", "HistoryListView_MouseDoubleClick", ex.Message);
			}
		}

		public void CompareViewResult(string TaskName, string jobId, string TaskType)
		{
			try
			{
				Home home = Application.Current.MainWindow as Home;
				if (home.pages == null || home.pages.liveCompare == null)
				{
					return;
				}
				List<TreeViewItemData> treeItemsList2 = null;
				List<InventorySettings> inventoryList = new List<InventorySettings>();
				string listType = string.Empty;
				LiveCompareSettings liveCompareSettings = GetLiveCompareSettings(TaskName, TaskType, jobId);
				XPathDocument historyFile = GetHistoryFile(TaskName, TaskType, jobId);
				XPathNavigator historyFileNav = historyFile.CreateNavigator();
				int SelectedArrayIndex = 0;
				string[] jobids = jobId.Split(',').ToArray();
				string[] array = jobids;
				foreach (string id in array)
				{
					InventorySettings iSettings = new InventorySettings();
					iSettings.UniqueId = Convert.ToInt32(id.ToString());
					iSettings.TaskStarted = Convert.ToDateTime(historyFileNav.SelectSingleNode("//TaskHistory/@StartTime").Value);
					iSettings.TaskName = liveCompareSettings.TaskName;
					iSettings.Scope = liveCompareSettings.SiteDetails[SelectedArrayIndex].SourceSite.Scope;
					iSettings.JobType = liveCompareSettings.TaskType;
					iSettings.NodeText = liveCompareSettings.SiteDetails[SelectedArrayIndex].SourceSite.URL;
					inventoryList.Add(iSettings);
					SelectedArrayIndex++;
				}
				if (liveCompareSettings.SiteDetails[0].SourceSite.Scope == 3)
				{
					listType = liveCompareSettings.SiteDetails[0].SourceSite.ListType.ToString();
				}
				TreeListView listView = new TreeListView(inventoryList, home.pages.liveCompare);
				TreeViewUserControl t = new TreeViewUserControl(listView);
				List<TreeViewItemData> dataitems = new List<TreeViewItemData>();
				if (listType == "Library" || listType == "List")
				{
					TreeViewItemData sessiondata = new TreeViewItemData();
					sessiondata.Title = "List and Library";
					sessiondata.Image = "../Images/itgen.png";
					sessiondata.TreeViewItemType = SPTreeNodeType.ListItems;
					sessiondata.Expand = true;
					sessiondata.Children = new ObservableCollection<TreeViewItemData>();
					treeItemsList2 = new List<TreeViewItemData>();
					home.AddListTreeViewItems(ref sessiondata, liveCompareSettings.SiteDetails[0]);
					dataitems.Add(sessiondata);
				}
				else
				{
					TreeViewItemData sessiondata2 = new TreeViewItemData();
					sessiondata2.Image = "/Images/SharePointFoundation16.png";
					sessiondata2.Title = "Site";
					sessiondata2.TreeViewItemType = SPTreeNodeType.Site;
					sessiondata2.Expand = true;
					treeItemsList2 = new List<TreeViewItemData>();
					home.AddSiteTreeViewItems(ref treeItemsList2, liveCompareSettings.SiteDetails[0]);
					sessiondata2.Children = new ObservableCollection<TreeViewItemData>(treeItemsList2);
					dataitems.Add(sessiondata2);
				}
				t.treeview.ItemsSource = null;
				t.treeview.ItemsSource = dataitems;
				t.treeview.Items.Refresh();
				listView.treeColumnContainer.Children.Insert(0, t);
				home.pages.liveCompare.viewResult.resultPanel.Children.Insert(0, listView);
				home.pages.liveCompare.resultGrid.Visibility = Visibility.Visible;
				home.pages.liveCompare.settingsGrid.Visibility = Visibility.Collapsed;
				home.compareResultGrid.Visibility = Visibility.Visible;
			}
			catch (Exception ex)
			{
				ErrorLog.ActiveErrorLogWriter.WriteToLog("LiveCompareManageScheduleJobs", "CompareViewResult", ex.Message);
			}
		}

		public LiveCompareSettings GetLiveCompareSettings(string taskName, string taskType, string jobId)
		{
			TaskHistoryBase taskHistory = new TaskHistoryBase(taskName, taskType);
			string folderName = taskHistory.GetHistoryPath(taskName, taskType, jobId);
			string settingsFolderObj = TaskManagerBase.TaskHistoryFolderPath + "\\" + folderName + "\\settings";
			string detailsPath = TaskBase.GetTaskSettingsFile(taskName, settingsFolderObj);
			LiveCompareSettings liveCompareSettings = XmlSerializationManager<LiveCompareSettings>.Deserialize(detailsPath);
			if (liveCompareSettings != null)
			{
				liveCompareSettings.TaskSettingsPath = settingsFolderObj;
				liveCompareSettings.Read();
			}
			return liveCompareSettings;
		}

		public XPathDocument GetHistoryFile(string taskName, string taskType, string jobId)
		{
			TaskHistoryBase taskHistory = new TaskHistoryBase(taskName, taskType);
			string folderName = taskHistory.GetHistoryPath(taskName, taskType, jobId);
			string settingsFolderObj = TaskManagerBase.TaskHistoryFolderPath + "\\" + folderName + "\\TaskHistory.xml";
			return new XPathDocument(settingsFolderObj);
		}

		private void compareScheduledListView_SelectionChanged(object a, SelectionChangedEventArgs e)
		{
			try
			{
				ScheduleListItem selectedListData = compareScheduledListView.SelectedItem as ScheduleListItem;
				if (selectedListData != null)
				{
					LoadHistoryDetails(selectedListData.TaskName);
				}
			}
			catch (Exception ex)
			{
				ErrorLog.ActiveErrorLogWriter.WriteToLog("LiveCompareManageScheduleJobs", "compareScheduledListView_SelectionChanged", ex.Message);
			}
		}

		public void LoadHistoryDetails(string selectedTaskName)
		{
			CompareHistoryViewModel historyViewModel = DataContext as CompareHistoryViewModel;
			int generation = ++historyLoadGeneration;
			Task.Run(async delegate
			{
				if (historyViewModel == null)
				{
					return;
				}
				lock (historyViewModel.syncLock)
				{
					if (generation == historyLoadGeneration)
						historyViewModel.CompareHistoryCollectionModel.Clear();
				}
				try
				{
					TaskManagerBase taskManager = new TaskManagerBase();
					DataTable dt = taskManager.TaskHistoryTable;
					dt.DefaultView.Sort = "StartTime desc";
					dt = dt.DefaultView.ToTable();
					List<CompareHistoryCollectionModel> models = new List<CompareHistoryCollectionModel>();
					if (selectedTaskName != "" && selectedTaskName != null)
					{
						string filter = $"TaskName='{selectedTaskName.Replace("'", "''")}'";
						DataRow[] matchingRows = dt.Select(filter);
						dt = (matchingRows.Length > 0) ? matchingRows.CopyToDataTable() : dt.Clone();
						int taskCount = dt.Rows.Count;
						if (dt != null)
						{
							foreach (DataRow dr in dt.Rows)
							{
								string name = dr["TaskName"].ToString();
								string type = dr["TaskType"].ToString();
								DateTime StartTime = Convert.ToDateTime(dr["StartTime"].ToString());
								DateTime EndTime = Convert.ToDateTime(dr["EndTime"].ToString());
								TimeSpan ElapsedTime = EndTime.Subtract(StartTime);
								string Remarks = dr["Remarks"].ToString();
								string SourceDomainUserName = (dr["SourceDomainUserName"] != DBNull.Value) ? dr["SourceDomainUserName"].ToString() : string.Empty;
								string ActivityPath = dr["ActivityLogPath"].ToString();
								string JobId = dr["JobId"].ToString();
								string folderPath = TaskManagerBase.TaskHistoryFolderPath + "\\" + ActivityPath + "\\settings\\Details.xml";
								string elapsedTime = ElapsedTime.ToString();
								using (LiveCompareSettings settings = XmlSerializationManager<LiveCompareSettings>.Deserialize(folderPath))
								{
									if (settings != null)
									{
										CompareHistoryCollectionModel model = new CompareHistoryCollectionModel();
										SharepointObject scope = (SharepointObject)settings.SiteDetails[0].SourceSite.Scope;
										model.TaskName = name;
										model.TaskType = type;
										model.ElapsedTime = elapsedTime;
										model.ActivityPath = ActivityPath;
										model.StartTime = StartTime.ToString();
										model.EndTime = EndTime.ToString();
										model.SharePointObject = scope.ToString();
										model.SourceUrl = settings.SiteDetails[0].SourceSite.URL;
										model.TargetUrl = settings.SiteDetails[1].SourceSite.URL;
										model.JobId = JobId;
										model.Status = Remarks;
										model.Tag = Path.Combine(TaskManagerBase.TaskHistoryFolderPath, ActivityPath);
										model.Image = "/Images/takesnapshot.png";
										if (settings.ScheduleInfo.exportPath != "")
										{
											model.ViewReport = settings.ScheduleInfo.exportPath + "\\" + settings.ScheduleInfo.exportFileName;
										}
										models.Add(model);
									}
								}
							}
						}
					}
					lock (historyViewModel.syncLock)
					{
						if (generation != historyLoadGeneration)
						{
							return;
						}
						historyViewModel.CompareHistoryCollectionModel.Clear();
						foreach (CompareHistoryCollectionModel item in models)
						{
							historyViewModel.CompareHistoryCollectionModel.Add(item);
						}
						if (historyViewModel.CompareHistoryCollectionModel.Count == 0)
						{
							CompareHistoryCollectionModel model2 = new CompareHistoryCollectionModel();
							model2.StartTime = "No report history found";
							historyViewModel.CompareHistoryCollectionModel.Add(model2);
						}
					}
					await Dispatcher.BeginInvoke(new Action(delegate
					{
						historySplitter.Visibility = Visibility.Visible;
						historyGrid.Visibility = Visibility.Visible;
						loadingGrid.Visibility = Visibility.Collapsed;
					}), new object[0]);
				}
				catch (Exception ex)
				{
					ErrorLog.ActiveErrorLogWriter.WriteToLog("LiveCompareManageScheduleJobs", "LoadHistoryDetails", ex.Message);
				}
			});
		}

		private void HistoryListView_SizeChanged(object a, SizeChangedEventArgs e)
		{
			HistorySetColumnWidth();
		}

		private void compareScheduledListViewItem_PreviewKeyDown(object a, KeyEventArgs e)
		{
			try
			{
				ScheduleListItem selectedListData = compareScheduledListView.SelectedItem as ScheduleListItem;
				if (selectedListData != null)
				{
					LoadHistoryDetails(selectedListData.TaskName);
				}
			}
			catch (Exception ex)
			{
				ErrorLog.ActiveErrorLogWriter.WriteToLog("LiveCompareManageScheduleJobs", "compareScheduledListView_SelectionChanged", ex.Message);
			}
		}

		private void HistoryListViewItem_PreviewKeyDown(object a, KeyEventArgs e)
		{
		}

		[GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
		[DebuggerNonUserCode]
		public void InitializeComponent()
		{
			if (!_contentLoaded)
			{
				_contentLoaded = true;
				Uri resourceLocator = new Uri("/DockitSPMgr;component/pages/livecomparemanageschedulejob.xaml", UriKind.Relative);
				Application.LoadComponent(this, resourceLocator);
			}
		}

		[DebuggerNonUserCode]
		[GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
		internal Delegate _CreateDelegate(Type delegateType, string handler)
		{
			return Delegate.CreateDelegate(delegateType, this, handler);
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		[GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
		[DebuggerNonUserCode]
		void System.Windows.Markup.IComponentConnector.Connect(int connectionId, object target)
		{
			switch (connectionId)
			{
			case 1:
				layoutRoot = (Grid)target;
				break;
			case 2:
				scheduledJobsGrid = (Grid)target;
				break;
			case 3:
				editButton = (Button)target;
				editButton.Click += new RoutedEventHandler(editschedule_Click);
				break;
			case 4:
				refreshButton = (Button)target;
				refreshButton.Click += new RoutedEventHandler(refresh_Click);
				break;
			case 5:
				deleteButton = (Button)target;
				deleteButton.Click += new RoutedEventHandler(delete_Click);
				break;
			case 6:
				actionsPanel = (StackPanel)target;
				break;
			case 7:
				searchGrid = (Grid)target;
				break;
			case 8:
				TheField = (TextBox)target;
				TheField.KeyDown += new KeyEventHandler(TheField_KeyDown);
				TheField.SelectionChanged += new RoutedEventHandler(TheField_SelectionChanged);
				break;
			case 9:
				closeButton = (Button)target;
				closeButton.Click += new RoutedEventHandler(closeButton_Click);
				break;
			case 10:
				searchButton = (Button)target;
				searchButton.Click += new RoutedEventHandler(searchButton_Click);
				break;
			case 11:
				compareScheduledListView = (System.Windows.Controls.ListView)target;
				compareScheduledListView.SizeChanged += new SizeChangedEventHandler(compareScheduledListView_SizeChanged);
				compareScheduledListView.SelectionChanged += new SelectionChangedEventHandler(compareScheduledListView_SelectionChanged);
				break;
			case 13:
				compareScheduledGridView = (GridView)target;
				break;
			case 15:
				noRecordsGrid = (Grid)target;
				break;
			case 16:
				loadingGrid = (Grid)target;
				break;
			case 17:
				loadingText = (TextBlock)target;
				break;
			case 18:
				historySplitter = (GridSplitter)target;
				break;
			case 19:
				historyGrid = (Grid)target;
				break;
			case 20:
				historyListView = (System.Windows.Controls.ListView)target;
				historyListView.SizeChanged += new SizeChangedEventHandler(HistoryListView_SizeChanged);
				break;
			case 22:
				historyGridView = (GridView)target;
				break;
			case 24:
				historyLoadingGrid = (Grid)target;
				break;
			default:
				_contentLoaded = true;
				break;
			}
		}

		[DebuggerNonUserCode]
		[GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
		[EditorBrowsable(EditorBrowsableState.Never)]
		void System.Windows.Markup.IStyleConnector.Connect(int connectionId, object target)
		{
			EventSetter eventSetter;
			switch (connectionId)
			{
			case 12:
				eventSetter = new EventSetter();
				eventSetter.Event = Control.MouseDoubleClickEvent;
				eventSetter.Handler = new MouseButtonEventHandler(compareScheduledListViewItem_MouseDoubleClick);
				((Style)target).Setters.Add(eventSetter);
				eventSetter = new EventSetter();
				eventSetter.Event = UIElement.PreviewKeyDownEvent;
				eventSetter.Handler = new KeyEventHandler(compareScheduledListViewItem_PreviewKeyDown);
				((Style)target).Setters.Add(eventSetter);
				break;
			case 14:
				((TextBlock)target).PreviewMouseDown += new MouseButtonEventHandler(ReportName_PreviewMouseDown);
				break;
			case 21:
				eventSetter = new EventSetter();
				eventSetter.Event = Control.MouseDoubleClickEvent;
				eventSetter.Handler = new MouseButtonEventHandler(HistoryListView_MouseDoubleClick);
				((Style)target).Setters.Add(eventSetter);
				eventSetter = new EventSetter();
				eventSetter.Event = UIElement.PreviewKeyDownEvent;
				eventSetter.Handler = new KeyEventHandler(HistoryListViewItem_PreviewKeyDown);
				((Style)target).Setters.Add(eventSetter);
				break;
			case 23:
				((TextBlock)target).PreviewMouseDown += new MouseButtonEventHandler(ViewReport_PreviewMouseDown);
				break;
			}
		}

		private void ShowLoading()
		{
			compareScheduledListView.Visibility = Visibility.Collapsed;
			loadingGrid.Visibility = Visibility.Visible;
		}

		private void LoadSelectedHistory()
		{
			ScheduleListItem selectedListData = compareScheduledListView.SelectedItem as ScheduleListItem;
			if (selectedListData != null)
			{
				LoadHistoryDetails(selectedListData.TaskName);
				return;
			}
			CompareHistoryViewModel cmModel = DataContext as CompareHistoryViewModel;
			cmModel.CompareHistoryCollectionModel.Clear();
		}
	}
}
