/*
 * Loads the first page of a job's report rows from a SQL Server table into the report list view.
 * LoadGridData resets paging on the UI thread, then queries the job's lowest ID and row count. It
 * picks a column list by report title and fills dtResult with rows whose ID falls in a 500-wide
 * window starting at that lowest ID. Database calls run on the calling thread, while list-view
 * changes go through the dispatcher. LoadPointerPopUp then builds the grid columns and binds the
 * rows, and SetScrollViewer runs last; errors are logged rather than thrown.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;
using System.Windows.Threading;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.Windows.Application;
using Pelvera.Windows.Application.Logging;
namespace Pelvera.SPInsight.Pages
{
	public partial class ViewResult : Page
	{
		public async Task LoadGridData(string tableName)
		{
			try
			{
				this.currentPage = 1;
				// The filter's temporary table leaves the stored source table name unchanged, so
				// tableName keeps the real report table while selectedTable tracks what is being
				// shown.
				if (tableName != "FilterTempTable")
				{
					this.tableName = tableName;
				}
				this.selectedTable = tableName;
				// Awaiting the dispatcher operation waits for the queued reset to run before the
				// database work starts.
				await Application.Current.Dispatcher.BeginInvoke(new Action(() =>
				{
					this.currentPage = 1;
				}));
				string connectionString = this.resultConnectionString.GetConnectionString();
				SqlConnection connect = new SqlConnection(connectionString);
				SqlCommand cmd = new SqlCommand();
				await Application.Current.Dispatcher.BeginInvoke(new Action(() =>
				{
					ClearResultTable();
					this.reportListView.ItemsSource = null;
					// Page size is fixed at 500 rows; the page limit box must agree with it or the ID
					// window below drifts from the displayed page.
					this.rowsPerPage = 500;
					this.SetPageLimitText();
				}));
				connect.Open();
				try
				{
					string cmdText = "Select min(ID) from " + tableName + " where jobId = @jobId";
					cmd = new SqlCommand(cmdText, connect);
					cmd.Parameters.AddWithValue("@jobId", this.jobId);
					// When the job has no rows, min(ID) returns NULL and this cast throws. The
					// catch below logs it, and loading goes on with the earlier firstRowId and
					// totalRows.
					this.firstRowId = (int)cmd.ExecuteScalar();
					cmdText = "Select Count(ID) from " + tableName + " where jobId = @jobId";
					cmd = new SqlCommand(cmdText, connect);
					cmd.Parameters.AddWithValue("@jobId", this.jobId);
					this.totalRows = (int)cmd.ExecuteScalar();
					await Application.Current.Dispatcher.BeginInvoke(new Action(() =>
					{
						this.ShowRecordCount();
					}));
				}
				catch (Exception ex)
				{
					ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "ListProducts", ex.Message);
				}
				// Each known report title selects its own column list and formats dates with style
				// 110 (mm-dd-yyyy); any other title reads every column.
				if (this.reportTitle == "List Hits")
				{
					cmd = new SqlCommand("SELECT List_Url,List_Name,Total_Hits,CONVERT(VARCHAR(20),Last_Accessed_Date,110) AS Last_Accessed_Date,Last_Accessed_Date_Hits FROM " + tableName + " where ID between @firstId and @lastId and jobId = @jobId", connect);
				}
				else
				{
					if (this.reportTitle == "Page Hits")
					{
						cmd = new SqlCommand("SELECT Web_URL,Web_Title,File_URL,Total_Hits,CONVERT(VARCHAR(20),Recent_Day,110) AS Recent_Day,Recent_Day_Hits FROM " + tableName + " where ID between @firstId and @lastId and jobId = @jobId", connect);
					}
					else
					{
						if (this.reportTitle == "Site Usage Summary")
						{
							cmd = new SqlCommand("SELECT Web_URL,Web_Title,CONVERT(VARCHAR(20),Created_Date,110) AS Created_Date,CONVERT(VARCHAR(20),Modified_Date,110) AS Modified_Date,Number_Of_Sub_Webs,Number_Of_Lists_Items,Storage,Total_Page_Views,Total_Hits,Number_Of_Visited_Users,[User],User_Hits FROM " + tableName + " where ID between @firstId and @lastId and jobId = @jobId", connect);
						}
						else
						{
							if (this.reportTitle == "Site Hits Summary")
							{
								cmd = new SqlCommand("SELECT Web_URL,Web_Title,Total_Hits,CONVERT(VARCHAR(20), Recent_Day,110) AS Recent_Day,Recent_Day_Hits FROM " + tableName + " where ID between @firstId and @lastId and jobId = @jobId", connect);
							}
							else
							{
								if (this.reportTitle == "User Visits")
								{
									cmd = new SqlCommand("SELECT UserName,Url,Title,CONVERT(VARCHAR(20), VisitedOn,110) AS VisitedOn,Type FROM " + tableName + " where ID between @firstId and @lastId and jobId = @jobId", connect);
								}
								else
								{
									cmd = new SqlCommand("SELECT * FROM " + tableName + " where ID between @firstId and @lastId and jobId = @jobId", connect);
								}
							}
						}
					}
				}
				cmd.Parameters.AddWithValue("@firstId", this.firstRowId);
				// The window spans one page of IDs: with firstRowId 1001 and 500 rows per page, it
				// covers IDs 1001 to 1500.
				cmd.Parameters.AddWithValue("@lastId", (double)this.firstRowId + (double)this.rowsPerPage - 1.0);
				cmd.Parameters.AddWithValue("@jobId", this.jobId);
				SqlDataAdapter sda = new SqlDataAdapter(cmd);
				try
				{
					try
					{
						this.pageNumber = 1;
						// The connection is closed right after the fill, before any UI work is
						// queued.
						sda.Fill(dtResult);
						connect.Close();
						// A partly filled last page counts: 1234 rows at 500 per page gives 3.
						this.totalPages = Math.Ceiling((double)this.totalRows / this.rowsPerPage);
						// An empty result clears the list's items but leaves the columns from the
						// previous load in place.
						if (dtResult.Rows.Count > 0)
						{
							await Application.Current.Dispatcher.BeginInvoke(new Action(() =>
							{
								this.LoadPointerPopUp();
							}));
							dtResult.Dispose();
						}
						else
						{
							await Application.Current.Dispatcher.BeginInvoke(new Action(() =>
							{
								this.reportListView.ItemsSource = null;
							}));
							dtResult.Dispose();
						}
					}
					catch (Exception ex2)
					{
						ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "ListProducts", ex2.Message);
					}
				}
				finally
				{
					// Runs whether the fill succeeded or not, so the adapter, command and
					// connection are released on every path past this point.
					sda.Dispose();
					cmd.Dispose();
					connect.Dispose();
				}
				// Queued after the data is loaded and bound, so the list view already holds the
				// new rows when the scroll viewer is looked up.
				await Dispatcher.BeginInvoke(new Action(async () =>
				{
					await this.SetScrollViewer();
				}));
			}
			catch (Exception ex3)
			{
				ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "ListProducts", ex3.Message);
			}
		}
		/// <summary>
		/// Shows the first page just loaded: one grid column per column of the table but its keys
		/// Id and jobId (the filter copies the shown columns with the job id), then the rows, the
		/// range shown and the page count.
		/// </summary>
		private void LoadPointerPopUp()
		{
			GridView gridView = this.reportListView.View as GridView;
			gridView.Columns.Clear();
			foreach (System.Data.DataColumn column in dtResult.Columns)
			{
				// The check is case-insensitive, so ID, Id and JobId are all left out.
				if (column.ColumnName.ToLower() == "id" || column.ColumnName.ToLower() == "jobid")
					continue;
				GridViewColumn gridViewColumn = new GridViewColumn();
				gridViewColumn.Header = column.ColumnName;
				// An indexer path such as [Web_URL] reads each bound item's value by column name.
				gridViewColumn.DisplayMemberBinding = new System.Windows.Data.Binding("[" + column.ColumnName + "]");
				gridView.Columns.Add(gridViewColumn);
			}
			// The shown range starts again at row 1 because this method only ever displays the
			// first page.
			this.firstShownRow = 1;
			this.BindResult();
			pageCount = this.totalPages;
			this.UpdatePageCount();
			this.reportListView.Visibility = Visibility.Visible;
		}
		private async Task SetScrollViewer()
		{
			// Additional reports live in lvReport2; every other report type uses lvReport1.
			if (rpType == ReportType.Additional)
			{
				await FindListViewItem(lvReport2);
			}
			else
			{
				await FindListViewItem(lvReport1);
			}
		}
		private enum PagingMode
		{
			/// <summary>
			/// Starting at 1 keeps zero, the enum default, out of the named modes.
			/// </summary>
			First = 1,
			Next,
			Previous,
			Last
		}
	}
}
