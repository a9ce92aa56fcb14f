/*
 * Chooses a policy report collector by the exact, case-sensitive ReportName and runs it through
 * ReportScopeExecutor. An unknown name runs nothing but still produces a completion message.
 * SendCompletedMessage writes the "Completed" element, closes the writer, rewinds the stream and,
 * when a saved report exists, sends its file to the activity log.
 */
namespace Collectors
{
	using System;
	using Infrastructure;
	using Reporting;
		
	internal sealed class PolicyDataCollector : DataCollectorBase
	{
		#region Constructor
		public PolicyDataCollector(CollectorSettings manager) : base("PolicyDataCollectorManager", manager)
		{
		}
		#endregion
		#region Instance Methods

		/// <summary>
		/// collected becomes true only after the chosen collector returns normally. If Execute
		/// throws, the catch sends the completion message once and the method returns false. If
		/// SendCompletedMessage throws after collected is set, it is not sent again and the method
		/// returns true.
		/// </summary>
		protected override bool OnCollect()
		{
			bool collected = false;
			try
			{
				string reportName = base.Manager.ReportName;
				switch (reportName)
				{
				case "Blocked File Types":
					new ReportScopeExecutor(base.Manager).Execute(new BlockedFileTypesDataCollector(base.Manager));
					break;
				case "Regional Settings":
					new ReportScopeExecutor(base.Manager).Execute(new RegionalSettingsDataCollector(base.Manager));
					break;
				case "Resource Throttling Settings":
					new ReportScopeExecutor(base.Manager).Execute(new ResourceThrottlingSettingsDataCollector(base.Manager));
					break;
				case "Self Service Site Management":
					new ReportScopeExecutor(base.Manager).Execute(new SelfServiceSiteManagementDataCollector(base.Manager));
					break;
				case "SharePoint Designer Settings - Site Collection Level":
					new ReportScopeExecutor(base.Manager).Execute(new SharePointDesignerSettingsSiteCollectionLevelDataCollector(base.Manager));
					break;
				case "SharePoint Designer Settings - Web Application Level":
					new ReportScopeExecutor(base.Manager).Execute(new SharePointDesignerSettingsWebApplicationLevelDataCollector(base.Manager));
					break;
				case "Site Collection Quotas and Locks":
					new ReportScopeExecutor(base.Manager).Execute(new SiteCollectionQuotasAndLocksDataCollector(base.Manager));
					break;
				case "Web Application Use Confirmation and Deletion":
					new ReportScopeExecutor(base.Manager).Execute(new WebApplicationUseConfirmationAndDeletionDataCollector(base.Manager));
					break;
				}
				collected = true;
				this.SendCompletedMessage();
			}
			catch (Exception)
			{
				if (!collected)
				{
					this.SendCompletedMessage();
				}
			}
			return collected;
		}

		/// <summary>
		/// Writing the element is guarded separately, so the finally block still flushes, closes
		/// and rewinds after a write error. The writer is unusable after this call, so it must run
		/// only once.
		/// </summary>
		private void SendCompletedMessage()
		{
			try
			{
				this.XmlWriter.WriteStartElement("Data");
				XmlElementWriter.WriteElement<string>(this.XmlWriter, "Scope", "Completed");
				XmlElementWriter.WriteElement<string>(this.XmlWriter, "JobId", this.collectionState.JobID);
				XmlElementWriter.WriteElement<string>(this.XmlWriter, "ReportName", this.collectionState.ReportName);
				this.XmlWriter.WriteEndElement();
			}
			catch (Exception)
			{
			}
			finally
			{
				this.XmlWriter.Flush();
				this.XmlWriter.Close();
				this.message.MessageStream.Position = 0L;
				if (this.collectionState.SavedReport != null)
				{
					// The file path is read before the saved report is disposed. The file is then
					// reopened by name.
					string fileName = this.collectionState.SavedReport.GetFilePath();
					if (this.collectionState.SavedReport != null)
					{
						this.collectionState.SavedReport.Dispose();
					}
					// FileMode.Open throws if the file is missing. Because this runs inside
					// finally, the exception propagates to OnCollect's catch.
					System.IO.FileStream exportStream = new System.IO.FileStream(fileName, System.IO.FileMode.Open);
					if (this.messaging != null)
					{
						this.messaging.OnActivityLog(exportStream);
					}
				}
			}
		}
		#endregion
	}
}
