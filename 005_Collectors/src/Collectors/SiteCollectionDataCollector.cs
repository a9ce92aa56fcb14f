/*
 * Collects report data for one site collection, running sub-collectors according to which scope
 * names fo.ba contains. OnCollect first opens the site collection on fo.bd to look up a user by
 * the id in fo.be. It then reopens the site collection with that user's token and opens web fo.bc,
 * so later collectors run as that user. Every collector is built from the same fo object, and this
 * class sets fo.bc or fo.CurrentListId before each call to pick the web or list, so that order
 * matters. The private Get* methods walk a web collection recursively and descend into each web's
 * sub webs after handling it.
 */
using System;
using System.Collections;
using System.IO;
using d;
using __nb3f9fd98a41616727d318d9b;
using Microsoft.SharePoint;
using ReportCollection;

namespace Collectors
{
	/// <summary>
	/// Members used here but not declared, such as XmlWriter2, MessageLog, TotalCount and the
	/// Send*Status methods, come from CollectorBase.
	/// </summary>
	internal class SiteCollectionDataCollector : CollectorBase
	{
		/// <summary>
		/// Holds the status most recently built by a Get* method; each new status replaces it
		/// before it is sent.
		/// </summary>
		private ProgressStatus processStatus;
		/// <summary>
		/// Points briefly at the default-credential site during the user lookup, then at the
		/// user-token site, which the finally block disposes.
		/// </summary>
		private SPSite site;
		private SPUser user;
		private SPWeb web;
		private string collectionStartTime = "";
		internal SiteCollectionDataCollector(ReportRequestManager s) : base("SiteCollectionBaseDataCollector", s)
		{
			// The base constructor also receives s; keeping it in fo gives this class and the
			// sub-collectors it builds the same object.
			this.fo = s;
		}
		protected override bool OnCollect()
		{
			// Each sub-collector overwrites this, so OnCollect returns only the last collector's
			// result, or false if none ran.
			bool result = false;
			try
			{
				this.collectionStartTime = DateTime.Now.ToString("MM/dd/yy hh:mm:ss");
				// This first SPSite serves only to resolve the user and is disposed when the using
				// block ends.
				using (SPSite sPSite = new SPSite(this.fo.bd))
				{
					this.site = sPSite;
					using (SPWeb sPWeb = sPSite.OpenWeb())
					{
						// Convert.ToInt32 throws if fo.be is not numeric; the outer catch logs
						// that and skips every section, but the finally block still runs.
						this.user = sPWeb.AllUsers.GetByID(Convert.ToInt32(this.fo.be));
					}
				}
				// Reopening with the user's token makes the rest of the collection run with that
				// user's permissions; this instance stays open until the finally block.
				this.site = new SPSite(this.fo.bd, this.user.UserToken);
				this.web = this.site.OpenWeb(this.fo.bc);
				// Scopes are matched by substring, so "Full" turns on every section below.
				if (this.fo.ba.Contains("Full") || this.fo.ba.Contains("Site Collection Settings"))
				{
					SiteCollectionDataCollector2 settingsCollector = new SiteCollectionDataCollector2(this.fo);
					result = settingsCollector.CollectData();
				}
				if (this.fo.ba.Contains("Full") || this.fo.ba.Contains("Sites"))
				{
					this.collectionStartTime = DateTime.Now.ToString("MM/dd/yy hh:mm:ss");
					// Progress percent is processedCount over TotalCount, times 100. It is recomputed
					// before each report so the figure reflects the counters at that moment.
					this.fo.progressPercent = this.fo.processedCount / this.TotalCount * 100.0;
					// WebDataCollector reads fo.bc, so it must point at this web before the
					// collector is built.
					this.fo.bc = this.web.ID;
					using (ProgressStatus2 progress = new ProgressStatus2())
					{
						progress.SiteStatus = "Collecting " + this.web.Url + " ...";
						progress.WebsProcessed = this.fo.websProcessed;
						// Remaining counts are the totals minus the processed counters, cast to
						// int.
						progress.WebsRemaining = (int)(this.TotalWebCount - this.fo.websProcessed);
						progress.ListsProcessed = this.fo.listsProcessed;
						progress.ListsRemaining = (int)(this.TotalListCount - this.fo.listsProcessed);
						progress.ListItemsProcessed = this.fo.bw;
						progress.ListItemsRemaining = (int)(this.TotalListItemsCount - this.fo.bw);
						this.SendProgressStatus(progress);
					}
					WebDataCollector webCollector = new WebDataCollector(this.fo);
					result = webCollector.CollectData();
					if (this.fo.ba.Contains("Full") || this.fo.ba.Contains("Lists and Libraries"))
					{
						foreach (SPList sPList in this.web.Lists)
						{
							this.fo.progressPercent = this.fo.processedCount / this.TotalCount * 100.0;
							using (ProgressStatus2 listProgress = new ProgressStatus2())
							{
								listProgress.SiteStatus = "Collecting " + sPList.Title + " from " + this.web.Url;
								listProgress.WebsProcessed = this.fo.websProcessed;
								listProgress.WebsRemaining = (int)(this.TotalWebCount - this.fo.websProcessed);
								listProgress.ListsProcessed = this.fo.listsProcessed;
								listProgress.ListsRemaining = (int)(this.TotalListCount - this.fo.listsProcessed);
								listProgress.ListItemsProcessed = this.fo.bw;
								listProgress.ListItemsRemaining = (int)(this.TotalListItemsCount - this.fo.bw);
								this.SendProgressStatus(listProgress);
							}
							// Both ListDataCollector and ListItemMetaDataCollector read
							// CurrentListId, so it is set once per list before either is built.
							this.fo.CurrentListId = sPList.ID;
							ListDataCollector listCollector = new ListDataCollector(this.fo);
							result = listCollector.CollectData();
							if (this.fo.ba.Contains("Full") || this.fo.ba.Contains("List Content With Metadata"))
							{
								// Lists with no items skip metadata collection but still count as
								// processed below.
								if (sPList.ItemCount > 0)
								{
									ListItemMetaDataCollector itemCollector = new ListItemMetaDataCollector(this.fo);
									result = itemCollector.CollectData();
								}
							}
							// A list advances both the list count and processedCount by one.
							this.fo.listsProcessed++;
							this.fo.processedCount += 1L;
						}
						// The web adds one more to processedCount after its lists, so a web with 4 lists
						// adds 5 in all.
						this.fo.processedCount += 1L;
						this.fo.websProcessed++;
						this.fo.progressPercent = this.fo.processedCount / this.TotalCount * 100.0;
						using (ProgressStatus2 webProgress = new ProgressStatus2())
						{
							webProgress.SiteStatus = "Collecting " + this.web.Url + " ...";
							webProgress.WebsProcessed = this.fo.websProcessed;
							webProgress.WebsRemaining = (int)(this.TotalWebCount - this.fo.websProcessed);
							webProgress.ListsProcessed = this.fo.listsProcessed;
							webProgress.ListsRemaining = (int)(this.TotalListCount - this.fo.listsProcessed);
							webProgress.ListItemsProcessed = this.fo.bw;
							webProgress.ListItemsRemaining = (int)(this.TotalListItemsCount - this.fo.bw);
							this.SendProgressStatus(webProgress);
						}
					}
					// Sub sites are collected only inside the Sites section, after this web's own
					// lists.
					if (this.fo.ba.Contains("Full") || this.fo.ba.Contains("Sub Sites"))
					{
						result = this.GetSubsiteDetails(this.web.Webs);
					}
				}
			}
			catch (Exception ex)
			{
				// Any exception ends the remaining sections; only its message is logged.
				ErrorLogger.Current().WriteEntry("SiteCollectionBaseDataCollector", "OnCollect", new string[]
				{
					ex.Message
				});
			}
			finally
			{
				// The closing Data element with Scope "Completed" and JobId fo.bb is written
				// whether collection succeeded or failed.
				this.XmlWriter2.WriteStartElement("Data");
				XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "Scope", "Completed");
				XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "JobId", this.fo.bb);
				this.XmlWriter2.WriteEndElement();
				if (this.site != null)
				{
					this.site.Dispose();
				}
				this.XmlWriter2.Flush();
				this.XmlWriter2.Close();
				// The stream is rewound after the writer is closed so the next reader starts at
				// the beginning.
				this.MessageLog.MessageStream.Position = 0L;
				try
				{
					// The activity log is passed on only in these two modes. fo.br chooses whether
					// it comes from SourceWriter or bs.
					if (this.fo.bm == "SiteCollection" || this.fo.bm == "SnapShot-Web")
					{
						if (this.fo.br)
						{
							if (this.fo.SourceWriter != null)
							{
								// The log path is read before the writer is disposed, and the file
								// is opened only after disposal.
								string logFilePath = this.fo.SourceWriter.GetLogFilePath();
								((IDisposable)this.fo.SourceWriter).Dispose();
								// FileMode.Open throws if the file is missing; the surrounding
								// empty catch ignores that and any other failure here.
								FileStream dataStream = new FileStream(logFilePath, FileMode.Open);
								if (this.db != null)
								{
									this.db.OnActivityLog(dataStream);
								}
							}
						}
						else if (this.fo.bs != null)
						{
							string logFilePath2 = this.fo.bs.GetLogFilePath();
							((IDisposable)this.fo.bs).Dispose();
							FileStream dataStream2 = new FileStream(logFilePath2, FileMode.Open);
							if (this.db != null)
							{
								this.db.OnActivityLog(dataStream2);
							}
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
		/// Recursively runs WebDataCollector for each web in s and its sub webs, reporting progress
		/// only when fo.bm is "SiteCollection".
		/// </summary>
		private bool GetWebs(SPWebCollection s)
		{
			bool result = false;
			try
			{
				int num = 0;
				float num2 = this.fo.bf;
				float num3 = 0f;
				// The share fo.bf is split evenly across the webs at this level. For example, with
				// bf = 60 and 4 webs each step adds 15, so the third web reports progressPercent + 45.
				num2 = this.fo.bf / (float)s.Count;
				IEnumerator enumerator = s.GetEnumerator();
				try
				{
					while (enumerator.MoveNext())
					using (SPWeb sPWeb = (SPWeb)enumerator.Current)
					{
						// The share is added before reporting, so the first web already reports
						// one share above fo.progressPercent.
						num3 += num2;
						if (this.fo.bm == "SiteCollection")
						{
							if (this.fo.br)
							{
								// Convert.ToInt32 on the float sum rounds to the nearest integer,
								// with halves going to the even value.
								this.processStatus = new ProgressStatus(this.fo.br, this.fo.bd, "Collecting " + sPWeb.Url + " from " + this.fo.bd, (ulong)s.Count, (ulong)((long)num), (ulong)(s.Count - (long)num), DateTime.Now.ToString("MM/dd/yy hh:mm:ss"), Convert.ToInt32(this.fo.progressPercent + num3), Convert.ToInt32(this.fo.bb), " Web");
								this.SendProcessStatus(this.processStatus);
							}
							else
							{
								this.processStatus = new ProgressStatus(this.fo.br, this.fo.bd, "Collecting  " + sPWeb.Url + " from " + this.fo.bd, (ulong)s.Count, (ulong)((long)num), (ulong)(s.Count - (long)num), DateTime.Now.ToString("MM/dd/yy hh:mm:ss"), Convert.ToInt32(this.fo.progressPercent + num3), Convert.ToInt32(this.fo.bb), " Web");
								this.SendProcessStatus(this.processStatus);
							}
						}
						this.fo.bc = sPWeb.ID;
						WebDataCollector webCollector = new WebDataCollector(this.fo);
						result = webCollector.CollectData();
						// num counts only webs finished at this level. With 4 webs, the second one
						// reports 1 processed and 3 remaining.
						num++;
						if (sPWeb.Webs.Count > 0)
						{
							// The recursive call splits the full fo.bf again across the sub webs
							// rather than a part of this web's share.
							result = this.GetWebs(sPWeb.Webs);
						}
					}
				}
				finally
				{
					// This matches what foreach does: the enumerator is disposed if it supports
					// IDisposable.
					IDisposable disposable = enumerator as IDisposable;
					if (disposable != null)
					{
						disposable.Dispose();
					}
				}
			}
			catch (Exception ex)
			{
				// A failure ends the loop at this level only; a failure inside a recursive call is
				// caught there, so the parent goes on with its next web.
				ErrorLogger.Current().WriteEntry("SiteCollectionBaseDataCollector", "GetWeb", new string[]
				{
					ex.Message
				});
			}
			return result;
		}
		/// <summary>
		/// Recursively runs ListDataCollector for every list of every web under s; it reports
		/// progress but never changes fo.progressPercent.
		/// </summary>
		private bool GetLists(SPWebCollection s)
		{
			bool result = false;
			try
			{
				int num = 0;
				IEnumerator enumerator = s.GetEnumerator();
				try
				{
					while (enumerator.MoveNext())
					using (SPWeb sPWeb = (SPWeb)enumerator.Current)
					{
						// fo.bc is set per web, so the list collectors see the web that owns
						// CurrentListId.
						this.fo.bc = sPWeb.ID;
						num = 0;
						IEnumerator enumerator2 = sPWeb.Lists.GetEnumerator();
						try
						{
							while (enumerator2.MoveNext())
							{
								SPList sPList = (SPList)enumerator2.Current;
								if (this.fo.bm == "SiteCollection")
								{
									if (this.fo.br)
									{
										// Lists processed and remaining are per web, from num and
										// this web's list count.
										this.processStatus = new ProgressStatus(this.fo.br, this.fo.bd, "Collecting " + sPList.Title + " from " + sPWeb.Url, (ulong)sPWeb.Lists.Count, (ulong)((long)num), (ulong)(sPWeb.Lists.Count - (long)num), DateTime.Now.ToString("MM/dd/yy hh:mm:ss"), Convert.ToInt32(this.fo.progressPercent), Convert.ToInt32(this.fo.bb), " List");
										this.SendProcessStatus(this.processStatus);
									}
									else
									{
										this.processStatus = new ProgressStatus(this.fo.br, this.fo.bd, "Collecting " + sPList.Title + " from " + sPWeb.Url, (ulong)sPWeb.Lists.Count, (ulong)((long)num), (ulong)(sPWeb.Lists.Count - (long)num), DateTime.Now.ToString("MM/dd/yy hh:mm:ss"), Convert.ToInt32(this.fo.progressPercent), Convert.ToInt32(this.fo.bb), " List");
										this.SendProcessStatus(this.processStatus);
									}
								}
								this.fo.CurrentListId = sPList.ID;
								ListDataCollector listCollector = new ListDataCollector(this.fo);
								result = listCollector.CollectData();
								// num is reset per web, so it counts only this web's lists.
								num++;
							}
						}
						finally
						{
							IDisposable disposable = enumerator2 as IDisposable;
							if (disposable != null)
							{
								disposable.Dispose();
							}
						}
						if (sPWeb.Webs.Count > 0)
						{
							// Recursion starts after this web's lists are done, so a parent's
							// lists come before its sub webs' lists.
							result = this.GetLists(sPWeb.Webs);
						}
					}
				}
				finally
				{
					IDisposable disposable2 = enumerator as IDisposable;
					if (disposable2 != null)
					{
						disposable2.Dispose();
					}
				}
			}
			catch (Exception ex)
			{
				ErrorLogger.Current().WriteEntry("SiteCollectionBaseDataCollector", "GetLists", new string[]
				{
					ex.Message
				});
			}
			return result;
		}
		/// <summary>
		/// Recursively runs ListItemMetaDataCollector for each list with items in every web under
		/// s.
		/// </summary>
		private bool GetListItems(SPWebCollection s)
		{
			bool result = false;
			try
			{
				IEnumerator enumerator = s.GetEnumerator();
				try
				{
					while (enumerator.MoveNext())
					using (SPWeb sPWeb = (SPWeb)enumerator.Current)
					{
						this.fo.bc = sPWeb.ID;
						foreach (SPList sPList in sPWeb.Lists)
						{
							if (sPList.ItemCount > 0)
							{
								if (this.fo.bm == "SiteCollection")
								{
									if (this.fo.br)
									{
										// Metadata status always carries zero counts, so only the
										// message and percent tell progress.
										this.processStatus = new ProgressStatus(this.fo.br, this.fo.bd, "Collecting List Content Metadata from " + sPList.Title, 0uL, 0uL, 0uL, DateTime.Now.ToString("MM/dd/yy hh:mm:ss"), Convert.ToInt32(this.fo.progressPercent), Convert.ToInt32(this.fo.bb), " List Content Metadata");
										this.SendProcessStatus(this.processStatus);
									}
									else
									{
										this.processStatus = new ProgressStatus(this.fo.br, this.fo.bd, "Collecting List Content Metadata from " + sPList.Title, 0uL, 0uL, 0uL, DateTime.Now.ToString("MM/dd/yy hh:mm:ss"), Convert.ToInt32(this.fo.progressPercent), Convert.ToInt32(this.fo.bb), " List Content Metadata");
										this.SendProcessStatus(this.processStatus);
									}
								}
								this.fo.CurrentListId = sPList.ID;
								ListItemMetaDataCollector itemCollector = new ListItemMetaDataCollector(this.fo);
								result = itemCollector.CollectData();
							}
						}
						if (sPWeb.Webs.Count > 0)
						{
							result = this.GetListItems(sPWeb.Webs);
						}
					}
				}
				finally
				{
					IDisposable disposable = enumerator as IDisposable;
					if (disposable != null)
					{
						disposable.Dispose();
					}
				}
			}
			catch (Exception ex)
			{
				// Errors here are logged under the name "AllScopeDataDataCollector".
				ErrorLogger.Current().WriteEntry("AllScopeDataDataCollector", "GetListItems", new string[]
				{
					ex.Message
				});
			}
			return result;
		}
	}
}
