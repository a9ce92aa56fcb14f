/*
 * Loads and exports the result rows of one report job. LoadReportDetails first sets the report's
 * table on view, then does one of three things: it writes the job's rows to a workbook through
 * ExportToExcel, loads a per-job table through view.LoadGridData, or builds grid columns from a
 * view type's properties and fetches rows through BindWorkSite before binding them on the
 * dispatcher. GetReportExportHeaders builds the export's header lines from the task settings that
 * GetReportInfo reads from the job's history folder. The job id held in nyeizZ limits every query
 * and row predicate to one job. view.SelectColumns is shared text that the column builders extend
 * one after another.
 */
namespace Pelvera.SPInsight.Core
{
	using System;
	using System.Collections.Generic;
	using System.Collections.ObjectModel;
	using System.Windows.Controls;
	using System.Windows.Media;
	using System.Windows.Data;
	using DockitSPMgr;
	using Pelvera.SPInsight.Core.Exporting;
	using Pelvera.SPInsight.Core.Common;
	using System.ComponentModel;
	using System.Windows;
	using System.Data.SqlClient;
	using Pelvera.SPInsight.Pages;
	using Pelvera.SPInsight.Models;
	using Pelvera.SPInsight.Core.Models.DataModels;
	using Pelvera.SPInsight.Core.Models.ViewModels.UsageReports;
	using Pelvera.SPInsight.Core.Models.DataModels.UsageReports;
	using Pelvera.SPInsight.Core.Models;
	using System.Linq;
	using System.Threading.Tasks;
	using ListView = System.Windows.Controls.ListView;

	public partial class ReportResultDetails
	{
		/// <summary>
		/// Chooses the branch in LoadReportDetails, names the exported worksheet and picks some
		/// export header lines.
		/// </summary>
		string reportTitle = "";
		/// <summary>
		/// Passed to BindWorkSite and GetReportInfo; it stays empty unless code with internal
		/// access sets it after construction.
		/// </summary>
		internal string taskPath = "";
		/// <summary>
		/// Set only by the export constructor; ExportToExcel writes the workbook to this path.
		/// </summary>
		string exportFilePath = "";
		/// <summary>
		/// Starts as Trial and is passed to BindWorkSite; together with Product.EvalType it decides
		/// which count the "Number of Records:" header shows.
		/// </summary>
		internal EvalTypeEnum evalType = EvalTypeEnum.Trial;

		/// <summary>
		/// Keeps the list view and grid that BuildReportColumns fills and BindReportView binds, so
		/// only instances made this way can show rows.
		/// </summary>
		public ReportResultDetails(string reporName, int jobid, ListView listView, GridView ListViewGrid, ViewResult viewResult)
		{
			this.nyeizZ = jobid;
			this.reportTitle = reporName;
			this.reportResultListView = listView;
			this.reportResultGridview = ListViewGrid;
			this.view = viewResult;
		}

		/// <summary>
		/// Used for export only. reportResultListView and reportResultGridview stay null, so column-building paths cannot be used
		/// with this instance.
		/// </summary>
		public ReportResultDetails(string reporName, int jobid, string filePath, ViewResult viewResult)
		{
			this.nyeizZ = jobid;
			this.reportTitle = reporName;
			this.exportFilePath = filePath;
			this.view = viewResult;
		}

		/// <summary>
		/// The view type whose rows show a report; null for a title ReportDictionary does not list.
		/// </summary>
		public Type GetClassProperties(string reportName)
		{
			switch(reportName)
			{
				// Content Databases maps to ReportContentDatabasesView here, without a call to
				// GetReportViewType.
				case "Content Databases":
					return typeof(ReportContentDatabasesView);
				
				default:
				
					return GetReportViewType(reportName);
			}
		}

		/// <summary>
		/// Columns are built on the UI thread first, because BindWorkSite receives SelectColumns and
		/// BuildReportColumns extends it. Task.Run keeps the calling code off the dispatcher while
		/// the columns are built.
		/// </summary>
		async void LoadReport<T>()
		{
			// Invoke blocks until BuildReportColumns has finished on the dispatcher, and the await
			// waits for that, so the SelectColumns read below already holds every column.
			await Task.Run(()=> view.Dispatcher.Invoke(new Action(() => { BuildReportColumns<T>(); })));

			// SelectColumns is read only at this point, after the column build, so the query text
			// it supplies lists the columns the grid shows.
			var report = new BindWorkSite<T>(nyeizZ, taskPath, view, view.rpType,view.SelectColumns.ToString(), "JobId", "DESC", Settings.Current.UserSettings.MaxRecordResultView, evalType);

			await report.Connect();

			// The fetched rows go into a new collection, which the list then binds to.
			var reportTypes = new ObservableCollection<T>(report.MData);

			view.Dispatcher.Invoke(new Action(() => { BindReportView(reportTypes); }));
		}

		/// <summary>
		/// Builds in code a cell template that shows the property named by templateBindingName in a
		/// HighlightTextBlock, with a light gray highlight background.
		/// </summary>
		DataTemplate CreateHighlightTemplate(string templateBindingName)
		{
			var factory = new FrameworkElementFactory(typeof(HighlightTextBlock));
			factory.SetBinding(TextBlock.TextProperty, new Binding(templateBindingName));
			// The binding path is whatever reportSearchBox.Text holds when the template is created. It is not
			// updated later.
			factory.SetBinding(HighlightTextBlock.HighlightTextProperty, new Binding(view.reportSearchBox.Text));
			factory.SetValue(HighlightTextBlock.HighlightBackgroundProperty, Brushes.LightGray);
			var template = new DataTemplate();
			template.VisualTree = factory;
			return template;
		}
		/// <summary>
		/// Branches on the trimmed report title. The table name is set before the branch because
		/// the export path, the per-job grid path and later filtering all read view.tableName.
		/// </summary>
		public async Task LoadReportDetails()
		{
			// The filter and the paging read the report's table from the view.
			view.tableName = GetReportTableName(this.reportTitle);
			// 013 keeps the monthly usage reports and List Item Metadata in a table of their own per
			// job, named by the report's table and the job id (ReportListHitsMonthlyUsage7).
			if (this.reportTitle.Trim().EndsWith("Monthly Usage") || this.reportTitle.Trim() == "List Item Metadata")
			{
				// Worked example: "List Item Metadata" for job 12 loses no " - ", drops its spaces
				// and becomes "ReportListItemMetadata12".
				view.tableName = "Report" + this.reportTitle.Trim().Replace(" - ", "").Replace(" ", "") + nyeizZ;
			}
			// An export writes the job's rows of the report's table to exportFilePath.
			if (resultType == ResultType.Export)
			{
				// The table name is put into the SQL text in brackets, and the job id goes in as a
				// parameter. The early return means an export instance, which has no grid, never
				// reaches the column-building code.
				ExportToExcel("select * from [" + view.tableName + "] where jobId = @jobId", new SqlParameter("@jobId", nyeizZ));
				return;
			}
			switch (this.reportTitle.Trim())
			{
				#region WebApplication node reports

				case "Content Databases":

				// The trailing comma lets the columns appended below continue the same list.
				view.SelectColumns = Settings.Current.MinReportFileds.ReportContentDatabases + ",";
				
				ReportingSchemaVersionEnum versionEnum = default(ReportingSchemaVersionEnum);

				var reportName = typeof(ReportContentDatabases).Name;
				
				await view.Dispatcher.Invoke(new Func<Task<string>>(async () => { return await GetSchemaVersion(); }));
				versionEnum = default(ReportingSchemaVersionEnum);
				// GetSchemaVersion runs its count on a worker thread and returns an enum member
				// name. Enum.Parse throws if the text names no member of
				// ReportingSchemaVersionEnum.
				versionEnum = (ReportingSchemaVersionEnum)Enum.Parse(typeof(ReportingSchemaVersionEnum), await view.Dispatcher.Invoke(new Func<Task<string>>(async () => { return await GetSchemaVersion(); })));
				if (versionEnum == ReportingSchemaVersionEnum.V2007)
				{
					// LoadReport is async void, so this call returns before its rows are bound.
					LoadReport<ReportContentDatabasesView2007>();
				}
				else
				{
					// This is not awaited either, so the steps below run while LoadReport builds
					// columns and queries.
					LoadReport<ReportContentDatabasesView>();

					ReportContentDatabasesView contentDatabasesView = new ReportContentDatabasesView();

					// FillOtherFields runs on the dispatcher and its result replaces the new
					// instance. The cast throws InvalidCastException if it returns another type.
					view.Dispatcher.Invoke(new Action(() => { contentDatabasesView = (ReportContentDatabasesView)FillOtherFields(contentDatabasesView, reportName); }));


					// TypeDescriptor gives the public properties of the runtime type. DisplayName
					// is the DisplayName attribute text, or the property name when that attribute
					// is absent.
					PropertyDescriptorCollection properties = TypeDescriptor.GetProperties(contentDatabasesView.GetType());

					view.Dispatcher.Invoke(new Action(() => {

						// Clearing first stops a repeated load from stacking a second set of
						// columns.
						reportResultGridview.Columns.Clear();

						foreach (PropertyDescriptor prop in properties)
						{
							var column = new GridViewColumn();
							// A NaN width makes the column size itself to its content.
							column.Width = double.NaN;
							column.DisplayMemberBinding = new Binding(prop.Name);
							column.Header = prop.DisplayName;
							reportResultGridview.Columns.Add(column);

							// jobId and Id still get grid columns but are left out of SelectColumns. For
							// example, a property Name shown as "Database Name" appends "[Name] as
							// [Database Name] ," to SelectColumns.
							if (prop.Name != "jobId" && prop.Name != "Id") { view.SelectColumns = view.SelectColumns + "[" + prop.Name + "] as [" + prop.DisplayName + "] ,"; }

						}
						// Worked example: "A ,[Name] as [Database Name] ," becomes "A ,[Name] as
						// [Database Name] ". Only the final comma is removed, and the space before
						// it stays.
						view.SelectColumns = view.SelectColumns.TrimEnd(',');
					}));

					// This must run after the dispatcher block above, because it passes the SelectColumns
					// text that the block has just extended.
					var report = new BindWorkSite<ReportContentDatabasesView>(nyeizZ, taskPath, view, view.rpType, view.SelectColumns.ToString(), "JobId", "DESC", Settings.Current.UserSettings.MaxRecordResultView, evalType);
					// The cast throws if reportSearchBox.ItemsSource is not a DataSource.
					view.reportSearchBox.Text = ((DataSource)view.reportSearchBox.ItemsSource).Name;
					await report.Connect();

					// report.MData is read only after Connect completes, so the collection holds
					// the rows that Connect fetched.
					var reportTypes2 = new ObservableCollection<ReportContentDatabasesView>(report.MData);

					view.Dispatcher.Invoke(new Action(() => { BindReportView(reportTypes2); }));
				}

				break;

				#endregion

				case "List Hits - Monthly Usage":
				case "Page Hits - Monthly Usage":
				case "Site Hits Summary - Monthly Usage":
				case "Site Visitors - Monthly Usage":
				case "List Item Metadata":
				// Their grid shows the job table's own columns (the months, the list's fields),
				// which the filter and the export read from it too.
				await view.LoadGridData(view.tableName);
				break;

				default:
				// Every other title loads the rows of the view type that ReportDictionary lists for it.
				Type viewType = GetClassProperties(this.reportTitle.Trim());
				if (viewType != null)
				{
					// GetMethod without binding flags finds only a public method, and a missing
					// one gives null, which makes the call throw. The value Invoke returns is
					// discarded, so a Task returned by that method is not awaited here.
					GetType().GetMethod("GetReportResultDetailsDataTable").MakeGenericMethod(viewType).Invoke(this, new object[] { this.reportTitle });
				}
				break;
			}
		}

		/// <summary>
		/// Builds label and value pairs for the export header. If info is null, the dictionary
		/// comes back empty. Each path adds a given label at most once, so Dictionary.Add does not
		/// throw on duplicates here.
		/// </summary>
		public Dictionary<string, string> GetReportExportHeaders()
		{
			var headerText = new Dictionary<string, string>();
			var info = GetReportInfo(taskPath);
			try
			{
				if (info != null)
				{

					headerText.Add("Server Name:", info.SourceAgent.AgentName);


					// WebInstance reports are shown as Usage, except User Visits, which is shown
					// as Audit & Compliance. MigrationPlanning is shown as Inventory, and any
					// other category is shown as stored.
					if (info.ReportInfo.reportCategory == "WebInstance" && info.ReportInfo.reportName != "User Visits")
					{
						headerText.Add("Report Category:", "Usage");
					}
					else if (info.ReportInfo.reportCategory == "WebInstance" && info.ReportInfo.reportName == "User Visits")
					{
						headerText.Add("Report Category:", "Audit & Compliance");
					}
					else if (info.ReportInfo.reportCategory == "MigrationPlanning")
					{
						headerText.Add("Report Category:", "Inventory");
					}
					else
					{
						headerText.Add("Report Category:", info.ReportInfo.reportCategory);
					}
					headerText.Add("Report Name:", info.ReportInfo.reportName);


					// These titles are compared as stored, without the Trim that LoadReportDetails
					// applies.
					if (reportTitle == "Deleted Users in AD" || reportTitle == "Disabled Users in AD" || reportTitle == "User Visits" || reportTitle == "Effective Permissions of Users" || reportTitle == "Inaccessible Objects")
					{
						string scope = "";
						// The first matching scope wins: text holding both ADSiteSearchScope and
						// ADListSearchScope gives "All Site Objects". If nothing matches, the
						// label is an empty string. A null reportADScope throws into the outer
						// catch, which returns the lines added so far.
						if (info.ReportInfo.reportADScope.Contains("ADSiteSearchScope"))
							scope = "All Site Objects,";
						else if (info.ReportInfo.reportADScope.Contains("ADListSearchScope"))
							scope += "All List Objects,";
						else if (info.ReportInfo.reportADScope.Contains("ADListItemSearchScope"))
							scope += "All List Item Objects,";

						scope = scope.TrimEnd(',');

						headerText.Add("Object Scope:", scope);
						headerText.Add("Scope:", info.ReportInfo.reportScopeInText);
					}
					else
					{
						headerText.Add("Scope:", info.ReportInfo.reportScopeInText);

					}

					headerText.Add("URL:", info.ReportInfo.reportURL);
					try
					{
						// Worked example: Product not Trial, this instance Trial, RecordCount 500
						// and 800 rows shown gives "500". With RecordCount 0 and MinRecordCount
						// 100, the same 800 rows give "100".
						int totalRecords = this.view.shownRecordCount;
						if (Product.EvalType != EvalTypeEnum.Trial && (this.evalType == EvalTypeEnum.Trial))
						{
							if (Product.RecordCount > 0 && totalRecords >= Product.RecordCount)
							{
								headerText.Add("Number of Records:", Product.RecordCount.ToString());
							}
							else if (totalRecords >= Product.MinRecordCount)
							{
								headerText.Add("Number of Records:", Product.MinRecordCount.ToString());
							}
							else
							{
								headerText.Add("Number of Records:", this.view.shownRecordCount.ToString());
							}
						}
						else if (Product.EvalType == EvalTypeEnum.Trial || (this.evalType == EvalTypeEnum.Trial))
						{
							if (totalRecords >= Product.MinRecordCount)
							{
								headerText.Add("Number of Records:", Product.MinRecordCount.ToString().ToString());
							}
							else
							{
								headerText.Add("Number of Records:", this.view.shownRecordCount.ToString());
							}
						}
						else
						{
							headerText.Add("Number of Records:", this.view.shownRecordCount.ToString());
						}
					}
					catch (Exception)
					{ }
					if (info.ReportInfo.reportHasDateRange)
					{
						if (info.ReportInfo.ReportdateRange == "Last N Days")
						{
							// Worked example: reportDays 30 gives "Last 30 Days".
							headerText.Add("Date range:", "Last " + info.ReportInfo.reportDays + " Days");
						}
						else if (info.ReportInfo.ReportdateRange == "Custom Date")
						{
							headerText.Add("Date range:", "From " + info.ReportInfo.reportStartDate + " To " + info.ReportInfo.reportEndDate);
						}
						else
						{
							headerText.Add("Date range:", info.ReportInfo.ReportdateRange);
						}
					}
					// The Accounts line is added only for the three titles that are scoped to user
					// accounts.
					if (reportTitle == "User Visits" || reportTitle == "Effective Permissions of Users" || reportTitle == "Inaccessible Objects")
					{
						headerText.Add("Accounts:", info.ReportInfo.reportADUserNames);
					}
				}

				return headerText;
			}
			catch (Exception)
			{
			}
			return headerText;
		}

		private async Task<string> GetSchemaVersion()
		{
			// The count runs on the thread pool, and the using blocks dispose the command and the
			// connection even if the query throws.
			return await Task.Run(() =>
			{
				bool noRecord = false;

				string query = "select Count(*) from ReportContentDatabases where ReportInfo_JobId = @jobId";

				using (SqlConnection sqlConnection = new SqlConnection(new DBConnectionString().GetConnectionString()))
				{
					sqlConnection.Open();
					using (SqlCommand sqlCommand = new SqlCommand(query, sqlConnection))
					{
						sqlCommand.Parameters.AddWithValue("@jobId", nyeizZ);

						var val = sqlCommand.ExecuteScalar();
						noRecord = Convert.ToInt32(val) == 0 ? true : false;


					}
				}

				// Whatever the count is, the value returned is the V2010 member name.
				return ReportingSchemaVersionEnum.V2010.ToString();
			});
		}

		/// <summary>
		/// This must run on the dispatcher thread because it changes reportResultGridview.Columns. It needs the
		/// constructor that supplies the grid.
		/// </summary>
		void BuildReportColumns<T>()
		{
			// Uses the compile-time type T, so the columns follow the view type that LoadReport
			// was called with.
			PropertyDescriptorCollection properties = TypeDescriptor.GetProperties(typeof(T));


			reportResultGridview.Columns.Clear();
			foreach (PropertyDescriptor prop in properties)
			{
				var column = new GridViewColumn();
				column.Width = double.NaN;
				// Stores the property name on the column for GridViewColumnHeaderSort, next to the
				// display binding.
				GridViewColumnHeaderSort.SetPropertyName(column, prop.Name);
				column.DisplayMemberBinding = new Binding(prop.Name);
				column.Header = prop.DisplayName;
				reportResultGridview.Columns.Add(column);
				// Content Databases' LoadReportDetails has listed its columns already; they are not listed twice.
				if (prop.Name != "jobId" && prop.Name != "Id" && !view.SelectColumns.Contains("[" + prop.Name + "] as [")) view.SelectColumns = view.SelectColumns + "[" + prop.Name + "] as [" + prop.DisplayName + "] ,";


			}
			// Worked example: an appended "[Size] as [Size] ," leaves "[Size] as [Size] " after
			// the trim.
			view.SelectColumns = view.SelectColumns.TrimEnd(',');
		}

		async Task RefreshDataViewer()
		{
			// Dispatcher.Invoke with a Func<Task> returns the Task made by the lambda, so the
			// reload starts on the dispatcher thread and this method completes only when the
			// reload completes.
			await view.Dispatcher.Invoke(new Func<Task>(async () =>
						{
							await BindDataViewer();
						}));


		}


		/// <summary>
		/// Shows the loaded rows in the result list and marks the report as done.
		/// </summary>
		void BindReportView<T>(ObservableCollection<T> rows)
		{
			// The collection passed in becomes the list's items, and ShowDoneStatus runs
			// afterwards on the same thread.
			reportResultListView.ItemsSource = rows;
			ShowDoneStatus();
		}

		/// <summary>
		/// Loads the report's rows again.
		/// </summary>
		Task BindDataViewer()
		{
			// On an instance made for export, this writes the workbook again instead of refreshing
			// a grid.
			return LoadReportDetails();
		}

		void ShowResultPanel()
		{
			// Leaves dpd as the only visible one of the three panels.
			view.don.Visibility = Visibility.Collapsed;
			view.dpd.Visibility = Visibility.Visible;
			view.dos.Visibility = Visibility.Collapsed;
		}

		TaskSettings GetReportInfo(string taskFilePath)
		{
			// Any failure while mapping the type, finding the folder or deserializing returns
			// null, and GetReportExportHeaders then writes no header lines.
			try
			{
				string strTaskId = "";
				if (view.rpType == ReportType.Web)
				{
					strTaskId = "T106";
				}
				else if (view.rpType == ReportType.WebApplication)
				{
					strTaskId = "T107";
				}
				else if (view.rpType == ReportType.FarmEnvironment)
				{
					strTaskId = "T108";
				}
				else if (view.rpType == ReportType.ServerMachine)
				{
					strTaskId = "T109";
				}
				else if (view.rpType == ReportType.ServerEnvironment)
				{
					strTaskId = "T110";
				}
				else if (view.rpType == ReportType.SiteCollection)
				{
					strTaskId = "T111";
				}
				else if (view.rpType == ReportType.MigrationPlanning)
				{
					// If rpType matches none of these types, strTaskId stays empty and is still
					// passed on.
					strTaskId = "T101";
				}
				TaskSettings taskSettings = null;

				TaskHistoryBase taskHistory = new TaskHistoryBase(taskFilePath, strTaskId);
				string jobIdFolderName = taskHistory.GetHistoryPath(taskFilePath, strTaskId, this.nyeizZ.ToString());
				// The settings are read from a "settings" folder inside the job's history folder
				// under TaskManagerBase.TaskHistoryFolderPath.
				string jobIdFolderPath = TaskManagerBase.TaskHistoryFolderPath + "\\" + jobIdFolderName + "\\settings";
				string settingsFile = TaskBase.GetTaskSettingsFile(taskFilePath, jobIdFolderPath);
				taskSettings = XmlSerializationManager<TaskSettings>.Deserialize(settingsFile);
				if (taskSettings != null)
				{
					// The folder path is stored on the settings before Read is called.
					taskSettings.TaskSettingsPath = jobIdFolderPath;
					taskSettings.Read();
				}
				return taskSettings;
			}
			catch (Exception)
			{
				return null;
			}
		}
		/// <summary>
		/// Runs the given SQL text with its parameters and streams the rows into the workbook at
		/// exportFilePath. Any failure is swallowed, so the caller gets no signal and the file may
		/// not be written.
		/// </summary>
		void ExportToExcel(string sqlQueryText, params SqlParameter[] parameters)
		{
			try
			{
				DBConnectionString dbConnectionString = new DBConnectionString();
				string connString = dbConnectionString.GetConnectionString();
				SqlDataReader reader = null;
				SqlCommand sqlCommand = new SqlCommand();
				SqlConnection sqlConnection = new SqlConnection();
				sqlConnection = new SqlConnection(connString);
				sqlConnection.Open();
				sqlCommand = new SqlCommand();
				sqlCommand.Connection = sqlConnection;
				sqlCommand.CommandText = sqlQueryText;
				sqlCommand.Parameters.AddRange(parameters);
				// The parameters from the caller bind the job id, and the reader streams rows to
				// the exporter without loading them all first.
				reader = sqlCommand.ExecuteReader();
				XlsxExporter excelPageExporter = new XlsxExporter() { excelFileName = exportFilePath };
				// The headers are built here, at export time, so the record count they take from
				// view.shownRecordCount is the value the view holds then.
				excelPageExporter.CreateWorksheetWithSql(reportTitle, reader, this.GetReportExportHeaders());
				reader.Close();
				sqlConnection.Close();
			}
			catch (Exception)
			{ }
		}

		#region Views

		/// <summary>
		/// Each Is...OfJob predicate keeps a row whose jobId equals this instance's job id. Each
		/// To...View wraps one data row in its view type. In each 2007 pair the predicate is the
		/// same as its plain twin, and only the view type it builds differs.
		/// </summary>
		bool IsContentAlert2007OfJob(ReportContentAlerts m)
		{
			return m.jobId == nyeizZ;
		}


		/// <summary>
		/// This is static because the wrapper needs no instance state, unlike the predicates, which
		/// read the job id.
		/// </summary>
		static ContentAlertsView2007 ToContentAlertsView2007(ReportContentAlerts m)
		{
			return new ContentAlertsView2007(m);
		}


		bool IsContentAlertOfJob(ReportContentAlerts m)
		{
			return m.jobId == nyeizZ;
		}


		static ReportContentAlertsView ToContentAlertsView(ReportContentAlerts m)
		{
			return new ReportContentAlertsView(m);
		}

		/// <summary>
		/// Worked example: with job id 7, a content database row whose jobId is 7 passes, and a row
		/// with jobId 8 is dropped.
		/// </summary>
		bool IsContentDatabase2007OfJob(ReportContentDatabases m)
		{
			return m.jobId == nyeizZ;
		}

		static ReportContentDatabasesView2007 ToContentDatabasesView2007(ReportContentDatabases m)
		{
			return new ReportContentDatabasesView2007(m);
		}

		bool IsContentDatabaseOfJob(ReportContentDatabases m)
		{
			return m.jobId == nyeizZ;
		}

		static ReportContentDatabasesView ToContentDatabasesView(ReportContentDatabases m)
		{
			return new ReportContentDatabasesView(m);
		}

		bool IsFileTypeOfJob(ReportFileTypes m)
		{
			return m.jobId == nyeizZ;
		}

		static ReportFileTypesView ToFileTypesView(ReportFileTypes m)
		{
			return new ReportFileTypesView(m);
		}

		bool IsInactiveUserOfJob(ReportInactiveUsers m)
		{
			return m.jobId == nyeizZ;
		}

		static ReportInactiveUsersView ToInactiveUsersView(ReportInactiveUsers m)
		{
			return new ReportInactiveUsersView(m);
		}

		bool IsInvitedUsersFeatureStatusOfJob(ReportInvitedUsersFeatureStatus m)
		{
			return m.jobId == nyeizZ;
		}

		static ReportInvitedUsersFeatureStatusView ToInvitedUsersFeatureStatusView(ReportInvitedUsersFeatureStatus m)
		{
			return new ReportInvitedUsersFeatureStatusView(m);
		}

		bool IsListActivityOfJob(ReportListActivity m)
		{
			return m.jobId == nyeizZ;
		}

		static ReportListActivityView ToListActivityView(ReportListActivity m)
		{
			return new ReportListActivityView(m);
		}

		bool IsListColumn2007OfJob(ReportListColumns m)
		{
			return m.jobId == nyeizZ;
		}

		static ReportListColumnsView2007 ToListColumnsView2007(ReportListColumns m)
		{
			return new ReportListColumnsView2007(m);
		}

		bool IsListColumnOfJob(ReportListColumns m)
		{
			return m.jobId == nyeizZ;
		}

		static ReportListColumnsView ToListColumnsView(ReportListColumns m)
		{
			return new ReportListColumnsView(m);
		}

		bool IsListHitOfJob(ReportListHits m)
		{
			return m.jobId == nyeizZ;
		}

		static ReportListHitsView ToListHitsView(ReportListHits m)
		{
			return new ReportListHitsView(m);
		}

		bool IsListItemSummaryOfJob(ReportListItemSummary m)
		{
			return m.jobId == nyeizZ;
		}

		static ReportListItemSummaryView ToListItemSummaryView(ReportListItemSummary m)
		{
			return new ReportListItemSummaryView(m);
		}

		bool IsListSummaryOfJob(ReportListSummary m)
		{
			return m.jobId == nyeizZ;
		}

		static ReportListSummaryView ToListSummaryView(ReportListSummary m)
		{
			return new ReportListSummaryView(m);
		}

		/// <summary>
		/// Same test as IsListViewOfJob; the pair differs only in ToListViewsView2007 building
		/// ListViewsView2007.
		/// </summary>
		bool IsListView2007OfJob(ReportListViews m)
		{
			return m.jobId == nyeizZ;
		}

		static ListViewsView2007 ToListViewsView2007(ReportListViews m)
		{
			return new ListViewsView2007(m);
		}

		bool IsListViewOfJob(ReportListViews m)
		{
			return m.jobId == nyeizZ;
		}

		static ReportListViewsView ToListViewsView(ReportListViews m)
		{
			return new ReportListViewsView(m);
		}

		bool IsListVisitOfJob(ReportListVisits m)
		{
			return m.jobId == nyeizZ;
		}

		static ReportListVisitsView ToListVisitsView(ReportListVisits m)
		{
			return new ReportListVisitsView(m);
		}

		bool IsListWorkflowSettingOfJob(ReportListWorkflowSettings m)
		{
			return m.jobId == nyeizZ;
		}

		static ReportListWorkFlowSettingsView ToListWorkflowSettingsView(ReportListWorkflowSettings m)
		{
			return new ReportListWorkFlowSettingsView(m);
		}

		bool IsListWorkflowStatusOfJob(ReportListWorkflowStatus m)
		{
			return m.jobId == nyeizZ;
		}

		static ReportListWorkFlowStatusView ToListWorkflowStatusView(ReportListWorkflowStatus m)
		{
			return new ReportListWorkFlowStatusView(m);
		}

		bool IsManagedMetadataOfJob(ReportManagedMetadataCollection m)
		{
			return m.jobId == nyeizZ;
		}

		static ReportManagedMetadataCollectionView ToManagedMetadataCollectionView(ReportManagedMetadataCollection m)
		{
			return new ReportManagedMetadataCollectionView(m);
		}

		bool IsPageHitOfJob(ReportPageHits m)
		{
			return m.jobId == nyeizZ;
		}

		static ReportPageHitsView ToPageHitsView(ReportPageHits m)
		{
			return new ReportPageHitsView(m);
		}

		bool IsPageVisitOfJob(ReportPageVisits m)
		{
			return m.jobId == nyeizZ;
		}

		static ReportPageVisitsView ToPageVisitsView(ReportPageVisits m)
		{
			return new ReportPageVisitsView(m);
		}

		bool IsPublishingPageOfJob(ReportPublishingPagesAndLayouts m)
		{
			return m.jobId == nyeizZ;
		}

		static ReportPublishingPagesAndLayoutsView ToPublishingPagesAndLayoutsView(ReportPublishingPagesAndLayouts m)
		{
			return new ReportPublishingPagesAndLayoutsView(m);
		}

		/// <summary>
		/// Same job test as IsRecycleBinSummaryOfJob below; only the view type built for it
		/// differs.
		/// </summary>
		bool IsRecycleBinSummary2007OfJob(ReportRecycleBinSummary m)
		{
			return m.jobId == nyeizZ;
		}

		static RecycleBinSummaryView2007 ToRecycleBinSummaryView2007(ReportRecycleBinSummary m)
		{
			return new RecycleBinSummaryView2007(m);
		}

		bool IsRecycleBinSummaryOfJob(ReportRecycleBinSummary m)
		{
			return m.jobId == nyeizZ;
		}

		static ReportRecycleBinSummaryView ToRecycleBinSummaryView(ReportRecycleBinSummary m)
		{
			return new ReportRecycleBinSummaryView(m);
		}

		bool IsSiteActivityOfJob(ReportSiteActivity m)
		{
			return m.jobId == nyeizZ;
		}

		static ReportSiteActivityView ToSiteActivityView(ReportSiteActivity m)
		{
			return new ReportSiteActivityView(m);
		}

		/// <summary>
		/// Same job test as IsSiteCollectionSummaryOfJob; the 2007 wrapper builds
		/// ReportSiteCollectionSummaryView2007.
		/// </summary>
		bool IsSiteCollectionSummary2007OfJob(ReportSiteCollectionSummary m)
		{
			return m.jobId == nyeizZ;
		}

		static ReportSiteCollectionSummaryView2007 ToSiteCollectionSummaryView2007(ReportSiteCollectionSummary m)
		{
			return new ReportSiteCollectionSummaryView2007(m);
		}

		bool IsSiteCollectionSummaryOfJob(ReportSiteCollectionSummary m)
		{
			return m.jobId == nyeizZ;
		}

		static ReportSiteCollectionSummaryView ToSiteCollectionSummaryView(ReportSiteCollectionSummary m)
		{
			return new ReportSiteCollectionSummaryView(m);
		}

		bool IsSiteHitsSummaryOfJob(ReportSiteHitsSummary m)
		{
			return m.jobId == nyeizZ;
		}

		static ReportSiteHitsSummaryView ToSiteHitsSummaryView(ReportSiteHitsSummary m)
		{
			return new ReportSiteHitsSummaryView(m);
		}

		bool IsSiteSummaryOfJob(ReportSiteSummary m)
		{
			return m.jobId == nyeizZ;
		}

		static ReportSiteSummaryView ToSiteSummaryView(ReportSiteSummary m)
		{
			return new ReportSiteSummaryView(m);
		}

		/// <summary>
		/// Keeps site usage summary rows of this instance's job, in the same way as the predicates
		/// above.
		/// </summary>
		bool IsSiteUsageSummaryOfJob(ReportSiteUsageSummary m)
		{
			return m.jobId == nyeizZ;
		}

		#endregion
	}
}
