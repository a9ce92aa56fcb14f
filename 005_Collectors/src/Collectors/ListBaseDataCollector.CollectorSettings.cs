/*
 * Runs list-level collection when ActionToPreform names a full, list or list-and-library scope. It
 * reports progress, collects list data and, for full or metadata actions, item metadata, then
 * advances the shared counters and reports progress again. The collectors it creates receive the
 * same settings object and read their targets and counters from it. Whatever happens, the finally
 * block closes the shared XML writer with a "Completed" element and, for list requests, sends the
 * saved report file to the activity log. GetItems and GetLists walk web trees recursively, setting
 * FetchedWebID and FetchedListID before each per-list collector is created.
 */
namespace Collectors
{
	using System;
	using System.IO;
	using Microsoft.SharePoint;
	using Infrastructure;
		
	internal partial class ListBaseDataCollector : DataCollectorBase
	{
		#region Constructors
		internal ListBaseDataCollector(CollectorSettings manager) : base("ListBaseDataCollector", manager)
		{
			// listStartTime is later copied into the metadata collector, so it starts as an empty
			// string rather than null.
			this.listStartTime = string.Empty;
			this.m_Manager = manager;
		}
		#endregion
		#region Instance Methods

		protected override bool OnCollect()
		{
			bool result = false;
			try
			{
				// Matching is by substring, so any action text containing "Lists" passes. That
				// includes "Lists and Libraries".
				if (this.m_Manager.ActionToPreform.Contains("Full") || this.m_Manager.ActionToPreform.Contains("Lists and Libraries") || this.m_Manager.ActionToPreform.Contains("Lists"))
				{
					this.listEndTime = DateTime.Now.ToString("MM/dd/yy hh:mm:ss");
					this.m_Manager.PercentageComplete = (this.m_Manager.RemainingCounter / this.TotalCount) * 100.00;
					using (f.ProgressStatus status = new f.ProgressStatus())
					{
						status.SiteStatus = "Collecting  List details...";
						status.WebsProcessed = this.m_Manager.RemainingWebCount;
						// The "Remaining" counters in the settings hold processed counts. For
						// example, TotalWebCount 10 with RemainingWebCount 4 reports 4 processed
						// and 6 remaining.
						status.WebsRemaining = this.TotalWebCount - this.m_Manager.RemainingWebCount;
						status.ListsProcessed = this.m_Manager.RemainingListCount;
						status.ListsRemaining = this.TotalListCount - this.m_Manager.RemainingListCount;
						status.ListItemsProcessed = this.m_Manager.RemainingListItemsCount;
						status.ListItemsRemaining = this.TotalListItemsCount - this.m_Manager.RemainingListItemsCount;
						this.SendProgressStatus(status);
					}
					ListDataCollector listDataCollector = new ListDataCollector(this.m_Manager);
					result = listDataCollector.CollectData();
					// The metadata collector's result overwrites the list collector's result, so
					// the method reports the outcome of the last collector run.
					if (this.m_Manager.ActionToPreform.Contains("Full") || this.m_Manager.ActionToPreform.Contains("ListContentWithMetadata") || this.m_Manager.ActionToPreform.Contains("List Content With Metadata"))
					{
						ListItemDataCollector listcontentwithmetadataDataCollector = new ListItemDataCollector(this.m_Manager);
						listcontentwithmetadataDataCollector.listStartTime = this.listStartTime;
						result = listcontentwithmetadataDataCollector.CollectData();
					}
					// The counters are advanced before the second progress report, so the
					// "Completed" status already counts this list.
					this.m_Manager.RemainingCounter++;
					this.m_Manager.RemainingListCount++;
					this.listEndTime = DateTime.Now.ToString("MM/dd/yy hh:mm:ss");
					this.m_Manager.PercentageComplete = (this.m_Manager.RemainingCounter / this.TotalCount) * 100.00;
					using (f.ProgressStatus progressStatus = new f.ProgressStatus())
					{
						progressStatus.SiteStatus = "Collecting  List Completed...";
						progressStatus.WebsProcessed = this.m_Manager.RemainingWebCount;
						progressStatus.WebsRemaining = this.TotalWebCount - this.m_Manager.RemainingWebCount;
						progressStatus.ListsProcessed = this.m_Manager.RemainingListCount;
						progressStatus.ListsRemaining = this.TotalListCount - this.m_Manager.RemainingListCount;
						progressStatus.ListItemsProcessed = this.m_Manager.RemainingListItemsCount;
						progressStatus.ListItemsRemaining = this.TotalListItemsCount - this.m_Manager.RemainingListItemsCount;
						this.SendProgressStatus(progressStatus);
					}
				}
			}
			catch (Exception ex)
			{
				DiagnosticsHost.ErrorLogHost.Instance().WriteLine("ListBaseDataCollector", "OnCollect", new string[]
				{
					ex.Message
				});
			}
			finally
			{
				// This runs even after an exception, so a "Completed" element is always emitted.
				// It also closes the writer, so nothing may write to it after this block.
				this.XmlWriter.WriteStartElement("Data");
				XmlElementWriter.WriteElement<string>(this.XmlWriter, "Scope", "Completed");
				XmlElementWriter.WriteElement<string>(this.XmlWriter, "JobId", this.m_Manager.JobID);
				this.XmlWriter.WriteEndElement();
				this.XmlWriter.Flush();
				this.XmlWriter.Close();
				this.message.MessageStream.Position = 0L;
				try
				{
					// Only "List" and "SnapShot-List" requests export a file. IsSnapShot chooses
					// the Excel report or the standard report, and the path is read before that
					// report is disposed.
					if (this.m_Manager.RequestType == "List" || this.m_Manager.RequestType == "SnapShot-List")
					{
						string fileName = string.Empty;
						if (this.m_Manager.IsSnapShot)
						{
							fileName = this.m_Manager.ExcelSavedReport.GetFilePath();
							this.m_Manager.ExcelSavedReport.Dispose();
						}
						else
						{
							fileName = this.m_Manager.StandardSavedReport.GetFilePath();
							this.m_Manager.StandardSavedReport.Dispose();
						}
						// FileMode.Open throws if the file is missing. That error, like any other
						// export error, is swallowed by the empty catch and does not change the
						// returned result.
						FileStream exportStream = new FileStream(fileName, FileMode.Open);
						if (this.messaging != null)
						{
							this.messaging.OnActivityLog(exportStream);
						}
					}
				}
				catch (Exception)
				{
				}
			}
			return result;
		}

		/// <summary>
		/// Depth-first walk over webs and their subwebs that runs item collection for every list.
		/// The result reflects only the last collector or recursive call. An exception ends the
		/// loop at the level where it is raised, and the caller continues with its own remaining
		/// webs.
		/// </summary>
		private bool GetItems(SPWebCollection webCollection)
		{
			bool result = false;
			try
			{
				foreach (SPWeb spWeb in webCollection)
				{
					this.m_Manager.FetchedWebID = spWeb.ID;
					foreach (SPList rclSPList in spWeb.Lists)
					{
						this.m_Manager.FetchedListID = rclSPList.ID;
						ListItemDataCollector listcontentwithmetadataDataCollector = new ListItemDataCollector(this.m_Manager);
						result = listcontentwithmetadataDataCollector.CollectData();
					}
					if (spWeb.Webs.Count > 0)
					{
						result = this.GetItems(spWeb.Webs);
					}
				}
			}
			catch (Exception ex)
			{
				DiagnosticsHost.ErrorLogHost.Instance().WriteLine("AllScopeDataDataCollector", "GetListItems", new string[]
				{
					ex.Message
				});
			}
			return result;
		}
		/// <summary>
		/// Same traversal as GetItems, but it runs ListDataCollector for each list instead of item
		/// collection.
		/// </summary>
		private bool GetLists(SPWebCollection webCollection)
		{
			bool result = false;
			try
			{
				foreach (SPWeb spWeb in webCollection)
				{
					this.m_Manager.FetchedWebID = spWeb.ID;
					foreach (SPList rclSPList in spWeb.Lists)
					{
						this.m_Manager.FetchedListID = rclSPList.ID;
						ListDataCollector listDataCollector = new ListDataCollector(this.m_Manager);
						result = listDataCollector.CollectData();
					}
					if (spWeb.Webs.Count > 0)
					{
						result = this.GetLists(spWeb.Webs);
					}
				}
			}
			catch (Exception ex)
			{
				DiagnosticsHost.ErrorLogHost.Instance().WriteLine("BuiltInListReport", "GetLists", new string[]
				{
					ex.Message
				});
			}
			return result;
		}
		#endregion
	}
}
