/*
 * Base for collectors that gather SharePoint site, list and item data as XML and deliver it either
 * to a connected client callback or to a folder watcher that exports and archives it. The
 * constructor wires each instance to a shared ReportRequestManager, which holds the request
 * settings, job id, callback channel and the running counters. CollectData runs the template
 * PrepareCollect, BeginCollect, OnCollect, EndCollect, while the Send methods push small status
 * XML documents to the callback as work runs. GetSubsiteDetails and GetListandListItemDetails walk
 * webs and lists recursively, creating the concrete collectors for each node and updating the
 * manager's progress counters.
 */
using System;
using System.IO;
using System.Xml;
using AgentCore;

namespace DataCollection
{
	internal abstract partial class DataCollectorBase : ICollector
	{
		/// <summary>
		/// Null when no client is connected; then results go to ResultSink and status messages are
		/// not sent.
		/// </summary>
		protected Pelvera.SPInsight.Core.Communication.IBroadcastServiceCallback BroadcastCallback;

		protected string CollectorName;

		/// <summary>
		/// Stays 0 when the request job id is empty or "NA".
		/// </summary>
		protected int JobId;

		internal AgentStreams Streams;

		protected XmlWriter MessageWriter;

		/// <summary>
		/// Shared by the message writer and the first status writer; the Send methods use fresh
		/// default settings instead.
		/// </summary>
		protected XmlWriterSettings WriterSettings = new XmlWriterSettings();

		protected System.Xml.XPath.XPathDocument Document;

		protected FileWatching.FolderWatcher ResultSink;

		protected XmlWriter StatusWriter;

		internal string StartTime = "";

		/// <summary>
		/// Totals come from the manager's current counts and are the bases for the Remaining values
		/// in progress messages.
		/// </summary>
		public ulong TotalWebCount
		{
			get
			{
				return this.manager.CurrentSiteCount;
			}
		}

		public ulong TotalListCount
		{
			get
			{
				return this.manager.CurrentListCount;
			}
		}

		public ulong TotalListItemsCount
		{
			get
			{
				return this.manager.CurrentListItemCount;
			}
		}

		/// <summary>
		/// Denominator for progressPercent; e.g. 2 webs, 5 lists and 13 items give 20.
		/// </summary>
		public ulong TotalCount
		{
			get
			{
				return (this.manager.CurrentSiteCount + this.manager.CurrentListCount) + this.manager.CurrentListItemCount;
			}
		}

		/// <summary>
		/// Reads the callback, document and watcher from the manager, so the manager must already
		/// be populated. A RequestJobId that is neither empty nor "NA" must be numeric, or
		/// Convert.ToInt32 throws a FormatException out of the constructor.
		/// </summary>
		protected DataCollectorBase(string collectorName, ReportRequestManager manager)
		{
			this.CollectorName = collectorName;
			this.BroadcastCallback = manager.CallbackChannel;
			this.Document = manager._document;
			this.Streams = this.CreateStreams();
			this.MessageWriter = this.CreateMessageWriter(this.Streams);
			// This first status writer targets the initial ProcessStatusStream; the Send methods
			// later replace both.
			this.StatusWriter = XmlWriter.Create(this.Streams.ProcessStatusStream, this.WriterSettings);
			this.ResultSink = manager.Watcher;
			if (manager.RequestJobId != "" && manager.RequestJobId != "NA")
			{
				this.JobId = Convert.ToInt32(manager.RequestJobId);
			}
			// Set last, but none of the calls above read it; the Total properties and the Send and
			// Get methods do.
			this.manager = manager;
		}

		/// <summary>
		/// Implemented by each concrete collector to do the actual gathering; its return value is
		/// ignored by CollectData.
		/// </summary>
		protected abstract bool OnCollect();

		protected internal ReportRequestManager Manager
		{
			get
			{
				return this.manager;
			}
		}

		protected AgentStreams CreateStreams()
		{
			return new AgentStreams();
		}

		protected XmlWriter CreateMessageWriter(AgentStreams streams)
		{
			return XmlWriter.Create(streams.MessageStream, this.WriterSettings);
		}

		protected virtual bool PrepareCollect()
		{
			return true;
		}

		protected virtual bool BeginCollect()
		{
			return true;
		}

		/// <summary>
		/// Returns EndCollect's result only when both PrepareCollect and BeginCollect return true.
		/// Any exception from the steps, including OnCollect, is logged and gives false.
		/// </summary>
		public bool CollectData()
		{
			try
			{
				if (this.PrepareCollect() && this.BeginCollect())
				{
					this.OnCollect();
					return this.EndCollect();
				}
			}
			catch (Exception exception)
			{
				ErrorLogHost.ErrorLogger.Current().WriteEntry("RequestManager", "initializeReportStatusWriter", new string[]
				{
					"ds",
					exception.Message
				});
			}
			return false;
		}

		/// <summary>
		/// Returns false only when the evaluation period has expired, and then nothing is
		/// delivered. Otherwise it returns true even if delivery throws, because the catch only
		/// logs.
		/// </summary>
		protected virtual bool EndCollect()
		{
			try
			{
				if (BririVan.Models.Product.IsEvalPeriodExpired)
				{
					return false;
				}
				// With a client connected the message stream goes straight to the callback;
				// otherwise it is exported and archived through the folder watcher.
				if (this.BroadcastCallback != null)
				{
					this.BroadcastCallback.OnNotificationSend(this.Streams.MessageStream);
				}
				else
				{
					new StreamReader(this.Streams.MessageStream).ReadToEnd();
					this.ResultSink.ExportAndArchive(this.Streams.MessageStream);
				}
			}
			catch (Exception exception)
			{
				ErrorLogHost.ErrorLogger.Current().WriteEntry("DataCollectorBase", this.CollectorName, new string[]
				{
					"EndCollect",
					exception.Message
				});
			}
			return true;
		}

		/// <summary>
		/// Each Send method builds a new MemoryStream and writer per call, replacing
		/// Streams.ProcessStatusStream and StatusWriter, so a message never carries data from an
		/// earlier one. Nothing is sent without a callback or after the evaluation period expires,
		/// and errors are only logged.
		/// </summary>
		protected virtual void SendProcessStatus(string actionName, string Percentage, string overallPercentage, string jobId)
		{
			if (this.BroadcastCallback != null)
			{
				try
				{
					if (BririVan.Models.Product.IsEvalPeriodExpired)
					{
						return;
					}
					this.Streams.ProcessStatusStream = new MemoryStream();
					XmlWriterSettings xmlWriterSetting = new XmlWriterSettings();
					this.StatusWriter = XmlWriter.Create(this.Streams.ProcessStatusStream, xmlWriterSetting);
					this.StatusWriter.WriteStartElement("Data");
					XmlWriterExtensions.WriteElement<string>(this.StatusWriter, "Scope", "Status");
					XmlWriterExtensions.WriteElement<string>(this.StatusWriter, "Position", actionName);
					XmlWriterExtensions.WriteElement<string>(this.StatusWriter, "JobId", jobId);
					XmlWriterExtensions.WriteElement<string>(this.StatusWriter, "Percentage", Percentage);
					XmlWriterExtensions.WriteElement<string>(this.StatusWriter, "OverallPercentage", overallPercentage);
					this.StatusWriter.WriteEndElement();
					this.StatusWriter.Flush();
					this.StatusWriter.Close();
					// Rewind after writing so the callback reads the XML from the start; without
					// it the receiver would get no content.
					this.Streams.ProcessStatusStream.Position = (long)0;
					this.BroadcastCallback.OnNotificationSend(this.Streams.ProcessStatusStream);
				}
				catch (Exception exception)
				{
					ErrorLogHost.ErrorLogger.Current().WriteEntry("DataCollectorBase", "SendProcessStatus", new string[]
					{
						exception.Message
					});
				}
			}
		}

		/// <summary>
		/// Sends the SiteProgress counts together with the manager's totals, start time, progress
		/// percentage and job id for the current site.
		/// </summary>
		protected virtual void SendProgressStatus(Progress.SiteProgress progressModel)
		{
			if (this.BroadcastCallback != null)
			{
				try
				{
					if (BririVan.Models.Product.IsEvalPeriodExpired)
					{
						return;
					}
					this.Streams.ProcessStatusStream = new MemoryStream();
					XmlWriterSettings xmlWriterSetting = new XmlWriterSettings();
					this.StatusWriter = XmlWriter.Create(this.Streams.ProcessStatusStream, xmlWriterSetting);
					this.StatusWriter.WriteStartElement("Data");
					XmlWriterExtensions.WriteElement<string>(this.StatusWriter, "Scope", "Status");
					XmlWriterExtensions.WriteElement<bool>(this.StatusWriter, "IsSource", this.manager.IsSource);
					XmlWriterExtensions.WriteElement<string>(this.StatusWriter, "SiteUrl", this.manager.RequestSiteUrl);
					XmlWriterExtensions.WriteElement<string>(this.StatusWriter, "SiteStatus", progressModel.SiteStatus);
					XmlWriterExtensions.WriteElement<ulong>(this.StatusWriter, "WebsToProcess", this.TotalWebCount);
					XmlWriterExtensions.WriteElement<ulong>(this.StatusWriter, "WebsProcessed", progressModel.WebsProcessed);
					XmlWriterExtensions.WriteElement<ulong>(this.StatusWriter, "WebsRemaining", progressModel.WebsRemaining);
					XmlWriterExtensions.WriteElement<ulong>(this.StatusWriter, "ListsToProcess", this.TotalListCount);
					XmlWriterExtensions.WriteElement<ulong>(this.StatusWriter, "ListsProcessed", progressModel.ListsProcessed);
					XmlWriterExtensions.WriteElement<ulong>(this.StatusWriter, "ListsRemaining", progressModel.ListsRemaining);
					XmlWriterExtensions.WriteElement<ulong>(this.StatusWriter, "ListItemsToProcess", this.TotalListItemsCount);
					XmlWriterExtensions.WriteElement<ulong>(this.StatusWriter, "ListItemsProcessed", progressModel.ListItemsProcessed);
					XmlWriterExtensions.WriteElement<ulong>(this.StatusWriter, "ListItemsRemaining", progressModel.ListItemsRemaining);
					XmlWriterExtensions.WriteElement<string>(this.StatusWriter, "StartTime", this.StartTime);
					// The cast drops the fraction, so 37.9 percent is sent as 37.
					XmlWriterExtensions.WriteElement<ulong>(this.StatusWriter, "ProgressValue", (ulong)this.manager.progressPercent);
					XmlWriterExtensions.WriteElement<string>(this.StatusWriter, "JobId", this.manager.RequestJobId);
					this.StatusWriter.WriteEndElement();
					this.StatusWriter.Flush();
					this.StatusWriter.Close();
					this.Streams.ProcessStatusStream.Position = (long)0;
					this.BroadcastCallback.OnNotificationSend(this.Streams.ProcessStatusStream);
				}
				catch (Exception exception)
				{
					ErrorLogHost.ErrorLogger.Current().WriteEntry("DataCollectorBase", "SendProgressStatus", new string[]
					{
						exception.Message
					});
				}
			}
		}

		/// <summary>
		/// Status for one site job, taking the counts, start time, progress and job id from the
		/// model rather than from the manager.
		/// </summary>
		protected virtual void SendProcessStatus(Progress.SiteJob sourceModel)
		{
			if (this.BroadcastCallback != null)
			{
				try
				{
					if (BririVan.Models.Product.IsEvalPeriodExpired)
					{
						return;
					}
					this.Streams.ProcessStatusStream = new MemoryStream();
					XmlWriterSettings xmlWriterSetting = new XmlWriterSettings();
					this.StatusWriter = XmlWriter.Create(this.Streams.ProcessStatusStream, xmlWriterSetting);
					this.StatusWriter.WriteStartElement("Data");
					XmlWriterExtensions.WriteElement<string>(this.StatusWriter, "Scope", "Status");
					// IsSource is included only when the job type is exactly "LiveCompare",
					// compared case-sensitively.
					if (this.manager.RequestJobType == "LiveCompare")
					{
						XmlWriterExtensions.WriteElement<bool>(this.StatusWriter, "IsSource", sourceModel.IsSource);
					}
					XmlWriterExtensions.WriteElement<string>(this.StatusWriter, "SiteUrl", sourceModel.SiteUrl);
					XmlWriterExtensions.WriteElement<string>(this.StatusWriter, "SiteStatus", sourceModel.SiteStatus);
					XmlWriterExtensions.WriteElement<ulong>(this.StatusWriter, "ItemsToProcess", sourceModel.ItemsToProcess);
					XmlWriterExtensions.WriteElement<ulong>(this.StatusWriter, "ItemsProcessed", sourceModel.ItemsProcessed);
					XmlWriterExtensions.WriteElement<ulong>(this.StatusWriter, "ItemsRemaining", sourceModel.ItemsRemaining);
					XmlWriterExtensions.WriteElement<string>(this.StatusWriter, "StartTime", sourceModel.StartTime);
					XmlWriterExtensions.WriteElement<int>(this.StatusWriter, "ProgressValue", sourceModel.Progress);
					XmlWriterExtensions.WriteElement<string>(this.StatusWriter, "Name", sourceModel.Name);
					XmlWriterExtensions.WriteElement<int>(this.StatusWriter, "JobId", sourceModel.JobId);
					this.StatusWriter.WriteEndElement();
					this.StatusWriter.Flush();
					this.StatusWriter.Close();
					this.Streams.ProcessStatusStream.Position = (long)0;
					this.BroadcastCallback.OnNotificationSend(this.Streams.ProcessStatusStream);
				}
				catch (Exception exception)
				{
					ErrorLogHost.ErrorLogger.Current().WriteEntry("DataCollectorBase", "SendProcessStatus", new string[]
					{
						exception.Message,
						exception.StackTrace,
						exception.InnerException != null ? exception.InnerException.ToString() : ""
					});
				}
			}
		}

		/// <summary>
		/// Status for a target-side action, carrying the destination URL and the action's own and
		/// overall percentages as strings.
		/// </summary>
		protected virtual void SendProcessStatus(Progress.ActionProgress targetModel)
		{
			if (this.BroadcastCallback != null)
			{
				try
				{
					if (BririVan.Models.Product.IsEvalPeriodExpired)
					{
						return;
					}
					this.Streams.ProcessStatusStream = new MemoryStream();
					XmlWriterSettings xmlWriterSetting = new XmlWriterSettings();
					this.StatusWriter = XmlWriter.Create(this.Streams.ProcessStatusStream, xmlWriterSetting);
					this.StatusWriter.WriteStartElement("Data");
					XmlWriterExtensions.WriteElement<string>(this.StatusWriter, "Scope", "Status");
					XmlWriterExtensions.WriteElement<string>(this.StatusWriter, "Position", targetModel.ActionName);
					XmlWriterExtensions.WriteElement<string>(this.StatusWriter, "JobId", targetModel.JobId);
					XmlWriterExtensions.WriteElement<string>(this.StatusWriter, "TargetUrl", targetModel.DestinationUrl);
					XmlWriterExtensions.WriteElement<string>(this.StatusWriter, "Percentage", targetModel.Percentage);
					XmlWriterExtensions.WriteElement<string>(this.StatusWriter, "OverallPercentage", targetModel.OverAllPercentage);
					this.StatusWriter.WriteEndElement();
					this.StatusWriter.Flush();
					this.StatusWriter.Close();
					this.Streams.ProcessStatusStream.Position = (long)0;
					this.BroadcastCallback.OnNotificationSend(this.Streams.ProcessStatusStream);
				}
				catch (Exception exception)
				{
					ErrorLogHost.ErrorLogger.Current().WriteEntry("DataCollectorBase", "SendProcessStatus", new string[]
					{
						exception.Message
					});
				}
			}
		}

		/// <summary>
		/// Writes to the source or target status log depending on the manager's IsSource, keyed by
		/// this collector's JobId and the requested site URL.
		/// </summary>
		protected void LogStatus(params string[] messages)
		{
			if (this.manager.IsSource)
			{
				this.manager.SourceWriter.WriteEntry(this.JobId.ToString(), this.manager.RequestSiteUrl, messages);
				return;
			}
			this.manager.TargetWriter.WriteEntry(this.JobId.ToString(), this.manager.RequestSiteUrl, messages);
		}

		/// <summary>
		/// Depth-first walk over a web collection. For each web it sends progress, points
		/// ActiveWebId at the web and runs a SiteReportCollector, collects lists when the settings
		/// contain "Full" or "Lists and Libraries", and recurses into subwebs. The result is that
		/// of the last collector or recursive call, not an aggregate; an exception ends the walk
		/// for this collection and returns the flag reached so far.
		/// </summary>
		public bool GetSubsiteDetails(Microsoft.SharePoint.SPWebCollection webs)
		{
			bool flag = false;
			try
			{
				foreach (Microsoft.SharePoint.SPWeb web in webs)
				{
					// Example: processedCount 5 of TotalCount 20 gives 25.
					this.manager.progressPercent = (double)this.manager.processedCount / (double)this.TotalCount * 100;
					using (Progress.SiteProgress progressVar = new Progress.SiteProgress())
					{
						progressVar.SiteStatus = string.Concat("Collecting ", web.Url);
						progressVar.WebsProcessed = this.manager.websProcessed;
						// Remaining counts are unsigned differences, e.g. 10 webs in total with 4
						// processed leaves 6.
						progressVar.WebsRemaining = this.TotalWebCount - this.manager.websProcessed;
						progressVar.ListsProcessed = this.manager.listsProcessed;
						progressVar.ListsRemaining = this.TotalListCount - this.manager.listsProcessed;
						progressVar.ListItemsProcessed = this.manager.listItemsProcessed;
						progressVar.ListItemsRemaining = this.TotalListItemsCount - this.manager.listItemsProcessed;
						this.SendProgressStatus(progressVar);
					}
					// Set before creating the collector, which is handed the same manager.
					this.manager.ActiveWebId = web.ID;
					SiteReportCollector siteCollector = new SiteReportCollector(this.manager);
					flag = siteCollector.CollectData();
					if (this.manager.RequestSettings.Contains("Full") || this.manager.RequestSettings.Contains("Lists and Libraries"))
					{
						if (web.Lists.Count > 0)
						{
							this.GetListandListItemDetails(web.Lists, web.Url);
						}
					}
					if (web.Webs.Count > 0)
					{
						flag = this.GetSubsiteDetails(web.Webs);
					}
					// Counters advance after the subtree is done, so a parent web counts as
					// processed only once all its subwebs have been walked.
					this.manager.processedCount++;
					this.manager.websProcessed++;
					web.Dispose();
				}
				// A final progress message reports the counts after the whole collection is done.
				this.manager.progressPercent = (double)this.manager.processedCount / (double)this.TotalCount * 100;
				using (Progress.SiteProgress progressVar1 = new Progress.SiteProgress())
				{
					progressVar1.SiteStatus = "Collecting web details completed ";
					progressVar1.WebsProcessed = this.manager.websProcessed;
					progressVar1.WebsRemaining = this.TotalWebCount - this.manager.websProcessed;
					progressVar1.ListsProcessed = this.manager.listsProcessed;
					progressVar1.ListsRemaining = this.TotalListCount - this.manager.listsProcessed;
					progressVar1.ListItemsProcessed = this.manager.listItemsProcessed;
					progressVar1.ListItemsRemaining = this.TotalListItemsCount - this.manager.listItemsProcessed;
					this.SendProgressStatus(progressVar1);
				}
			}
			catch (Exception exception)
			{
				ErrorLogHost.ErrorLogger.Current().WriteEntry("WebBaseDataCollector", "GetWeb", new string[]
				{
					exception.Message
				});
			}
			return flag;
		}

		/// <summary>
		/// Same pattern for the lists of one web: a progress message, CurrentListId set, a
		/// ListReportCollector run, and item metadata collected through ListItemMetadataCollector
		/// when the settings contain "Full" or "List Content With Metadata" and the list has items.
		/// Url only labels the progress text. Returns the last collector's result; an exception
		/// stops the loop and is logged.
		/// </summary>
		public bool GetListandListItemDetails(Microsoft.SharePoint.SPListCollection listCollection, string Url)
		{
			bool flag = false;
			try
			{
				foreach (Microsoft.SharePoint.SPList list in listCollection)
				{
					this.manager.progressPercent = (double)this.manager.processedCount / (double)this.TotalCount * 100;
					using (Progress.SiteProgress progressVar = new Progress.SiteProgress())
					{
						progressVar.SiteStatus = string.Concat("Collecting ", list.Title, " from ", Url);
						progressVar.WebsProcessed = this.manager.websProcessed;
						progressVar.WebsRemaining = this.TotalWebCount - this.manager.websProcessed;
						progressVar.ListsProcessed = this.manager.listsProcessed;
						progressVar.ListsRemaining = this.TotalListCount - this.manager.listsProcessed;
						progressVar.ListItemsProcessed = this.manager.listItemsProcessed;
						progressVar.ListItemsRemaining = this.TotalListItemsCount - this.manager.listItemsProcessed;
						this.SendProgressStatus(progressVar);
					}
					this.manager.CurrentListId = list.ID;
					ListReportCollector listCollector = new ListReportCollector(this.manager);
					flag = listCollector.CollectData();
					if (this.manager.RequestSettings.Contains("Full") || this.manager.RequestSettings.Contains("List Content With Metadata"))
					{
						if (list.ItemCount > 0)
						{
							ListItemMetadataCollector itemCollector = new ListItemMetadataCollector(this.manager);
							flag = itemCollector.CollectData();
						}
					}
					// Each list adds one to processedCount and listsProcessed after its items are
					// collected.
					this.manager.processedCount++;
					this.manager.listsProcessed++;
				}
				this.manager.progressPercent = (double)this.manager.processedCount / (double)this.TotalCount * 100;
				using (Progress.SiteProgress progressVar1 = new Progress.SiteProgress())
				{
					progressVar1.SiteStatus = "Collecting  Lists Completed ";
					progressVar1.WebsProcessed = this.manager.websProcessed;
					progressVar1.WebsRemaining = this.TotalWebCount - this.manager.websProcessed;
					progressVar1.ListsProcessed = this.manager.listsProcessed;
					progressVar1.ListsRemaining = this.TotalListCount - this.manager.listsProcessed;
					progressVar1.ListItemsProcessed = this.manager.listItemsProcessed;
					progressVar1.ListItemsRemaining = this.TotalListItemsCount - this.manager.listItemsProcessed;
					this.SendProgressStatus(progressVar1);
				}
			}
			catch (Exception exception)
			{
				ErrorLogHost.ErrorLogger.Current().WriteEntry("WebBaseDataCollector", "GetListDetails", new string[]
				{
					exception.Message
				});
			}
			return flag;
		}
	}
}
