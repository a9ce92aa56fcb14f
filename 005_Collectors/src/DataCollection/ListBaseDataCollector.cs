/*
 * Collects list data for one site collection, wrapped in progress updates and a closing record for
 * the job. OnCollect runs only for the "Full", "Lists and Libraries" or "Lists" scopes. It sends a
 * progress update, then either walks every web of the site collection or hands off to
 * ListReportCollector and, for metadata scopes, ListItemMetadataCollector. After that it counts
 * the list as processed and sends a second update. Its finally block always writes a Completed
 * record, closes the message stream, and for list job templates hands the saved report file to the
 * broadcast callback.
 */
namespace DataCollection
{
    using System;
    using AgentCore;
    using Progress;

    internal partial class ListBaseDataCollector : DataCollectorBase
    {
        private ReportRequestManager reportingSetting;
        /// <summary>
        /// Passed to ListItemMetadataCollector's own listStartTime member through the object
        /// initializer below.
        /// </summary>
        private string listStartTime;

        internal ListBaseDataCollector(ReportRequestManager _ReportingSetting) : base("ListBaseDataCollector", _ReportingSetting)
        {
            listStartTime = "";
            reportingSetting = _ReportingSetting;
        }

        /// <summary>
        /// Returns the result of the last collector that ran, so a metadata run overwrites the list
        /// report result. When the scope does not match, it returns false, but the Completed record
        /// is still written.
        /// </summary>
        protected override bool OnCollect()
        {
            bool success = false;
            try
            {
                if (reportingSetting.ScopeTypesToAudit.Contains("Full") || reportingSetting.ScopeTypesToAudit.Contains("Lists and Libraries") || reportingSetting.ScopeTypesToAudit.Contains("Lists"))
                {
                    StartTime = System.DateTime.Now.ToString("MM/dd/yy hh:mm:ss");
                    // Progress comes from the shared request counters, so it reflects all rows
                    // processed across collectors for this job, not just this call.
                    reportingSetting.SiteProgressCount = (reportingSetting.RowCount / TotalCount) * 100d;
                    using (SiteProgress dataSP = new SiteProgress())
                    {
                        dataSP.SiteStatus = "Collecting  List details...";
                        dataSP.WebsProcessed = reportingSetting.ProcessedWebCount;
                        // Remaining counts are totals minus the processed counters on the request.
                        dataSP.WebsRemaining = TotalWebCount - reportingSetting.ProcessedWebCount;
                        dataSP.ListsProcessed = reportingSetting.ProcessedListsCount;
                        dataSP.ListsRemaining = TotalListCount - reportingSetting.ProcessedListsCount;
                        dataSP.ListItemsProcessed = reportingSetting.ProcessedListItemsCount;
                        dataSP.ListItemsRemaining = TotalListItemsCount - reportingSetting.ProcessedListItemsCount;
                        SendProgressStatus(dataSP);
                    }

                    // Get-Lists (Exceptional "Lists") names the site collection only, no web or list:
                    // every list of each of its webs is collected, and the walk sends its own progress.
                    if (reportingSetting.SubSiteException == "Lists")
                    {
                        // This early return still runs the finally block, so the Completed record
                        // and report hand-off happen. The counter increments and the second
                        // progress update below are skipped. Success reflects only the last web,
                        // and it stays false when the site has no webs.
                        using (Microsoft.SharePoint.SPSite site = new Microsoft.SharePoint.SPSite(reportingSetting.SPSiteURL))
                            foreach (Microsoft.SharePoint.SPWeb web in site.AllWebs)
                            {
                                reportingSetting.WebId = web.ID;
                                // WebId is set before each call, so the per-web list collection
                                // reads the web currently being walked.
                                success = GetListandListItemDetails(web.Lists, web.Url);
                            }
                        return success;
                    }
                    ListReportCollector listDataCollector = new ListReportCollector(reportingSetting);
                    success = listDataCollector.CollectData();

                    if (reportingSetting.ScopeTypesToAudit.Contains("Full") || reportingSetting.ScopeTypesToAudit.Contains("ListContentWithMetadata") || reportingSetting.ScopeTypesToAudit.Contains("List Content With Metadata"))
                    {
                        ListItemMetadataCollector metaDataCollector = new ListItemMetadataCollector(reportingSetting)
                        {
                            listStartTime = listStartTime
                        };
                        success = metaDataCollector.CollectData();
                    }
                    // Counting happens after collection, so the second update shows this list as
                    // processed. With TotalListCount 10 and 3 processed before, the first update
                    // reports 3 done and 7 left, the second 4 and 6.
                    reportingSetting.RowCount++;
                    reportingSetting.ProcessedListsCount++;
                    StartTime = System.DateTime.Now.ToString("MM/dd/yy hh:mm:ss");

                    reportingSetting.SiteProgressCount = (reportingSetting.RowCount / TotalCount) * 100d;
                    using (SiteProgress dataSP = new SiteProgress())
                    {
                        dataSP.SiteStatus = "Collecting  List Completed...";
                        dataSP.WebsProcessed = reportingSetting.ProcessedWebCount;
                        dataSP.WebsRemaining = TotalWebCount - reportingSetting.ProcessedWebCount;
                        dataSP.ListsProcessed = reportingSetting.ProcessedListsCount;
                        dataSP.ListsRemaining = TotalListCount - reportingSetting.ProcessedListsCount;
                        dataSP.ListItemsProcessed = reportingSetting.ProcessedListItemsCount;
                        dataSP.ListItemsRemaining = TotalListItemsCount - reportingSetting.ProcessedListItemsCount;
                        SendProgressStatus(dataSP);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.GetLogInstance().Error("ListBaseDataCollector", "OnCollect", ex.Message);
            }
            finally
            {
                // Written even when collection failed or was skipped, so the reader always gets a
                // Completed marker with the JobId.
                MessageWriter.WriteStartElement("Data");
                XmlWriterExtensions.WriteElement(MessageWriter, "Scope", "Completed");
                XmlWriterExtensions.WriteElement(MessageWriter, "JobId", reportingSetting.JobId);
                MessageWriter.WriteEndElement();

                MessageWriter.Flush();
                MessageWriter.Close();
                // Rewinds the closed message stream so the next reader starts from its beginning.
                Streams.MessageStream.Position = 0;
                try
                {
                    if (reportingSetting.JobTemplate == "List" || reportingSetting.JobTemplate == "SnapShot-List")
                    {
                        string filePath = "";
                        if (reportingSetting.IsXmlWriter)
                        {
                            // The save path is read before Dispose, because the writer is unusable
                            // afterwards. Disposing first makes its contents final before the file
                            // is opened below.
                            filePath = reportingSetting.XmlReportWriter.StreamSavePath();
                            reportingSetting.XmlReportWriter.Dispose();
                        }
                        else
                        {
                            filePath = reportingSetting.TextReportWriter.StreamSavePath();
                            reportingSetting.TextReportWriter.Dispose();
                        }
                        // The opened file stream is passed to OnActivityLog only when a callback
                        // is registered.
                        System.IO.FileStream log = new System.IO.FileStream(filePath, System.IO.FileMode.Open);
                        if (BroadcastCallback != null)
                        {
                            BroadcastCallback.OnActivityLog(log);
                        }

                    }
                }
                catch (Exception)
                {
                }
            }
            return success;
        }
    }
}
