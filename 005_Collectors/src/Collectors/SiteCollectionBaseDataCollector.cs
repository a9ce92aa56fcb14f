/*
 * Collects web data for a site collection under the owner's identity. It first opens the site to
 * find the user whose id is OwnerId, then reopens the site with that user's token. It collects the
 * root web, unless CollectionAction is "Webs", and then every subweb through GetWeb. Before each
 * WebDataCollector is created, the web id goes into FetchedWebID. Status messages mark the start
 * and end of the work, and the finally block always closes the writer with a "Completed" element.
 */
namespace Collectors
{
	using System;
	using Microsoft.SharePoint;
	using Infrastructure;
		
	internal partial class SiteCollectionBaseDataCollector : DataCollectorBase
	{
		#region Constructor
		internal SiteCollectionBaseDataCollector(CollectorSettings manager) : base("SiteCollectionBaseDataCollector", manager)
		{
			this.m_Manager = manager;
		}
		#endregion
		#region Instance Methods
		
		protected override bool OnCollect()
		{
			bool result = false;
			try
			{
				// This is float division by three. For TotalCounter 30 it gives 10, so the first
				// status reports 0 and the closing status reports 10.
				float intForOnedata = this.m_Manager.TotalCounter / 3f;
				float PercentageCompleted = 0f;
				string processMessage = "Collecting Web Details...";
				using (var webApp = new SPSite(this.m_Manager.SiteUrl))
				{
					mParentSite = webApp;
					using (var rootWeb = webApp.OpenWeb())
					{
						// Convert.ToInt32 throws on a non-numeric OwnerId. That exception is
						// caught below and logged, and no webs are collected.
						userInfo = rootWeb.AllUsers.GetByID(Convert.ToInt32(this.m_Manager.OwnerId));
					}
				}
				mParentSite = new SPSite(this.m_Manager.SiteUrl, userInfo.UserToken);
				{
					this.SendProcessStatus(processMessage, "0", PercentageCompleted.ToString(), this.m_Manager.JobID);
					PercentageCompleted += intForOnedata;
					using (SPWeb RootWeb = mParentSite.OpenWeb())
					{
					this.m_Manager.FetchedWebID = RootWeb.ID;
					// When CollectionAction is exactly "Webs", only the root web's own data is
					// skipped; its subwebs are still walked.
					if (this.m_Manager.CollectionAction != "Webs")
					{
						WebDataCollector objWebs = new WebDataCollector(this.m_Manager);
						result = objWebs.CollectData();
					}
					if (RootWeb.Webs.Count > 0)
					{
						result = this.GetWeb(RootWeb.Webs);
					}
					}
					this.SendProcessStatus("Collecting Web Details Completed...", "0", PercentageCompleted.ToString(), this.m_Manager.JobID);
				}
			}
			catch (Exception ex)
			{
				c.LogWriterHost.ActiveLogWriter.WriteLine("BuiltInSiteReport", "OnCollect", new string[]
				{
					ex.Message
				});
			}
			finally
			{
				// This runs after success or failure alike, so a "Completed" element is always
				// written and the writer is closed.
				this.XmlWriter.WriteStartElement("Data");
				XmlElementWriter.WriteElement<string>(this.XmlWriter, "Scope", "Completed");
				XmlElementWriter.WriteElement<string>(this.XmlWriter, "JobId", this.m_Manager.JobID);
				this.XmlWriter.WriteEndElement();
				this.XmlWriter.Flush();
				this.XmlWriter.Close();
				this.message.MessageStream.Position = 0L;
			}
			return result;
		}
		#endregion

		#region Private Methods
		
		/// <summary>
		/// Depth-first walk in which each enumerated web is disposed after its whole subtree is
		/// done. The result comes from the last call only. An exception is logged at the level
		/// where it occurs, and the caller carries on with its own remaining webs.
		/// </summary>
		private bool GetWeb(SPWebCollection webCollection)
		{
			bool result = false;
			try
			{
				foreach (SPWeb web in webCollection)
				using (web)
				{
					this.m_Manager.FetchedWebID = web.ID;
					WebDataCollector objWebs = new WebDataCollector(this.m_Manager);
					result = objWebs.CollectData();
					if (web.Webs.Count > 0)
					{
						result = this.GetWeb(web.Webs);
					}
				}
			}
			catch (Exception ex)
			{
				c.LogWriterHost.ActiveLogWriter.WriteLine("BuiltInSiteReport", "GetWeb", new string[]
				{
					ex.Message
				});
			}
			return result;
		}
		#endregion
	}
}
