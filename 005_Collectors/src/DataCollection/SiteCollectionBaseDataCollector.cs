/*
 * Runs one scan of a SharePoint web for a report request. It looks up the manager user, reopens
 * the site collection under that user's token, and then hands the web, its lists and their items
 * to separate collectors, choosing which ones run from the keywords found in the request's
 * Fullscan text. All collectors are built on one shared ReportRequestManager, and this class moves
 * its WebId, ListId and scanned counters forward between steps while pushing progress snapshots.
 * Whatever happens, the finally block writes a completion record, closes the message stream and,
 * for some scan types, hands an activity-log file to the broadcast callback. Recursive helpers
 * walk nested web collections in the same way.
 */
using AgentCore;
using Progress;
using Microsoft.SharePoint;
using System;
using System.Collections.Generic;
using System.IO;
namespace DataCollection
{
    /// <summary>
    /// Collector for one web of a site collection; the base class supplies MessageWriter, Streams,
    /// BroadcastCallback, the total counts and the progress senders used below.
    /// </summary>
    class SiteCollectionBaseDataCollector : DataCollectorBase
    {
        /// <summary>
        /// Shared request state; this class and every collector it creates read and write the same
        /// instance, so assignments to WebId or ListId here are visible to the next collector built
        /// on it.
        /// </summary>
        private ReportRequestManager ScopeParamters;
        /// <summary>
        /// Last status object sent by the recursive helpers; it is replaced for every web or list
        /// reported.
        /// </summary>
        private SiteJob currentJobStatus;
        /// <summary>
        /// Site opened under the manager user's token in OnCollect; the finally block disposes it.
        /// </summary>
        private SPSite referenceSite;
        private SPWeb web;
        private SPUser clientUser;
        /// <summary>
        /// Holds only a start timestamp string in MM/dd/yy hh:mm:ss form; it is overwritten at the
        /// start of OnCollect and again before the site phase.
        /// </summary>
        private string sbReport;
        
        /// <summary>
        /// The fixed name string is handed to the base class, and the request is kept for the scan.
        /// </summary>
        internal SiteCollectionBaseDataCollector(ReportRequestManager scope) : base("SiteCollectionBaseDataCollector", scope)
        {
            sbReport = "";
            ScopeParamters = scope;
        }
        /// <summary>
        /// Returns the result of the last collector that ran, or false if no scope keyword matched
        /// or an exception stopped the scan before any collector finished.
        /// </summary>
        protected override bool OnCollect()
        {            
            bool retVal = false;
            string Reports;
            Reports = TotalWebCount + " Webs, " + TotalListCount + " Lists, " + TotalListItemsCount + " Items";
            try
            {                
                 sbReport = System.DateTime.Now.ToString("MM/dd/yy hh:mm:ss");

                // The first site is opened without impersonation only to look up the manager user,
                // and it is disposed before the real work starts.
                using (SPSite clientSite = new SPSite(ScopeParamters.FarmName))
                {
                    referenceSite = clientSite;                               
                    using (SPWeb tempWeb = clientSite.OpenWeb())
                    {
                        // MgrUserId is converted to an int, so a non-numeric value throws here;
                        // like any lookup failure, it lands in the catch below, is logged, and no
                        // collection runs.
                        clientUser = tempWeb.AllUsers.GetByID(Convert.ToInt32(ScopeParamters.MgrUserId));
                    }
                }
                // Opening the site again with the user's token makes every later read run with
                // that user's permissions instead of the process identity.
                referenceSite = new SPSite(ScopeParamters.FarmName, clientUser.UserToken);
                web = referenceSite.OpenWeb(ScopeParamters.WebId);

                // Contains is a substring test, so a Fullscan value holding "Full" turns on every
                // phase, and several named scopes can be combined in one string.
                if (ScopeParamters.Fullscan.Contains("Full") || ScopeParamters.Fullscan.Contains("Site Collection Settings"))
                {
                    SiteCollectionDataCollector retLoadEl = new SiteCollectionDataCollector(ScopeParamters);                    
                    retVal = retLoadEl.CollectData();                    
                }

                // The list, item and sub-site phases are all nested inside this block, so they
                // only run when "Sites" or "Full" is present, even if their own keyword appears.
                if (ScopeParamters.Fullscan.Contains("Full") || ScopeParamters.Fullscan.Contains("Sites"))
                {
                    sbReport = System.DateTime.Now.ToString("MM/dd/yy hh:mm:ss");
                    // Progress is recomputed from the shared processed count before each snapshot
                    // so the percentage keeps pace with lists and webs already done.
                    ScopeParamters.ProgressPercent = ScopeParamters.ProcessedCount / TotalCount * 100d;
                    // Puts the opened web's ID back into the shared request before
                    // SiteReportCollector is built on it.
                    ScopeParamters.WebId = web.ID;
                    using (SiteProgress progStatus = new SiteProgress())
                    {
                        progStatus.SiteStatus = "Collecting " + web.Url + " ...";

                        progStatus.WebsProcessed = ScopeParamters.websScannedCount;

                        // Remaining counts are totals minus scanned counts; for example,
                        // TotalWebCount 12 with websScannedCount 3 reports 9 webs remaining.
                        progStatus.WebsRemaining = TotalWebCount - ScopeParamters.websScannedCount;

                        progStatus.ListsProcessed = ScopeParamters.ListsScannedCount;

                        progStatus.ListsRemaining = TotalListCount - ScopeParamters.ListsScannedCount;

                        progStatus.ListItemsProcessed = ScopeParamters.ListItemsScannedCount;

                        progStatus.ListItemsRemaining = TotalListItemsCount - ScopeParamters.ListItemsScannedCount;

                        SendProgressStatus(progStatus);
                    }
                    SiteReportCollector listDataCollector = new SiteReportCollector(ScopeParamters);
                    retVal = listDataCollector.CollectData();
                    if (ScopeParamters.Fullscan.Contains("Full") || ScopeParamters.Fullscan.Contains("Lists and Libraries"))
                    {
                        // Each list goes through the same sequence: send a progress snapshot, set
                        // ListId, run the list report, optionally run the item metadata collector,
                        // then advance the counters.
                        foreach (SPList list in web.Lists)
                        {
                            ScopeParamters.ProgressPercent = ScopeParamters.ProcessedCount / TotalCount * 100d;
                            using (SiteProgress progStatus = new SiteProgress())
                            {
                                progStatus.SiteStatus = "Collecting " + list.Title + " from " + web.Url;

                                progStatus.WebsProcessed = ScopeParamters.websScannedCount;

                                progStatus.WebsRemaining = TotalWebCount - ScopeParamters.websScannedCount;

                                progStatus.ListsProcessed = ScopeParamters.ListsScannedCount;

                                progStatus.ListsRemaining = TotalListCount - ScopeParamters.ListsScannedCount;

                                progStatus.ListItemsProcessed = ScopeParamters.ListItemsScannedCount;

                                progStatus.ListItemsRemaining = TotalListItemsCount - ScopeParamters.ListItemsScannedCount;

                                SendProgressStatus(progStatus);
                            }
                            // ListId has to be set before the collector is constructed on the
                            // shared request, since that request is how the current list is passed
                            // along.
                            ScopeParamters.ListId = list.ID;
                            ListReportCollector listItemEventReceiversCollector = new ListReportCollector(ScopeParamters);
                            retVal = listItemEventReceiversCollector.CollectData();
                            if (ScopeParamters.Fullscan.Contains("Full") || ScopeParamters.Fullscan.Contains("List Content With Metadata"))
                            {
                                // Lists with no items are skipped for metadata collection, but
                                // they are still counted as scanned below.
                                if (list.ItemCount > 0)
                                {
                                    ListItemMetadataCollector allScopeDataDataCollector = new ListItemMetadataCollector(ScopeParamters);                                    
                                    retVal = allScopeDataDataCollector.CollectData();
                                }
                            }
                            // ProcessedCount rises once per list here and once more per web after
                            // the loop, so it counts lists and webs together.
                            ScopeParamters.ListsScannedCount++;
                            ScopeParamters.ProcessedCount++;

                            }
                        // The web is counted as scanned only after all its lists are done, and
                        // then a final snapshot for the web is sent.
                        ScopeParamters.ProcessedCount++;
                        ScopeParamters.websScannedCount++;
                        ScopeParamters.ProgressPercent = ScopeParamters.ProcessedCount / TotalCount * 100d;
                        using (SiteProgress progStatus = new SiteProgress())
                        {
                            progStatus.SiteStatus = "Collecting " + web.Url + " ...";

                            progStatus.WebsProcessed = ScopeParamters.websScannedCount;

                            progStatus.WebsRemaining = TotalWebCount - ScopeParamters.websScannedCount;

                            progStatus.ListsProcessed = ScopeParamters.ListsScannedCount;

                            progStatus.ListsRemaining = TotalListCount - ScopeParamters.ListsScannedCount;

                            progStatus.ListItemsProcessed = ScopeParamters.ListItemsScannedCount;

                            progStatus.ListItemsRemaining = TotalListItemsCount - ScopeParamters.ListItemsScannedCount;

                            SendProgressStatus(progStatus);
                        }                       
                    }
                    if (ScopeParamters.Fullscan.Contains("Full") || ScopeParamters.Fullscan.Contains("Sub Sites"))
                    {                        
                        // Direct child webs are handed off for sub-site collection, and its result
                        // replaces retVal.
                        retVal = GetSubsiteDetails(web.Webs);
                    }
                }

            }
            catch (Exception ex)
            {
                // Any failure in the steps above is logged with the exception message only; the
                // method then goes on to the finally block and returns the retVal it had reached.
                ErrorLogHost.ErrorLogger.GetInstance().SendError("SiteCollectionBaseDataCollector", "OnCollect", new string[] { ex.Message });
            }
            finally
            {
                // Because this runs in finally, a completion record with the job ID is written
                // even after an error, so a reader of the stream always gets an end marker.
                MessageWriter.WriteStartElement("Data");
                MessageWriter.WriteElement("Scope", "Completed");
                MessageWriter.WriteElement("JobId", ScopeParamters.JobID);
                MessageWriter.WriteEndElement();
                // This is the impersonated site from the second open, or the first site if an
                // exception came before that reassignment.
                if (referenceSite != null)
                {
                    referenceSite.Dispose();
                }
                MessageWriter.Flush();
                MessageWriter.Close();

                // Once the writer is closed, the underlying stream is rewound so that whatever
                // reads it next starts from the first byte.
                Streams.MessageStream.Position = 0;

                try
                {
                    // Results are passed on only for SiteCollection and SnapShot-Web scans.
                    // IsDateMiner picks SourceWriter, otherwise TargetWriter is used.
                    if (ScopeParamters.MgrScanType == "SiteCollection" || ScopeParamters.MgrScanType == "SnapShot-Web")
                    {
                        if (ScopeParamters.IsDateMiner == true)
                        {
                            if (ScopeParamters.SourceWriter != null)
                            {
                                // ToFile is called before Dispose so the file is produced while
                                // the writer is still usable; the opened stream is then given to
                                // the callback and is not closed in this method.
                                var file = ScopeParamters.SourceWriter.ToFile();
                                ScopeParamters.SourceWriter.Dispose();
                                FileStream fs = new FileStream(file, FileMode.Open);
                                // With no callback registered, the file is still produced and the
                                // writer is still disposed, but nothing receives the stream.
                                if (BroadcastCallback != null)
                                {
                                    BroadcastCallback.OnActivityLog(fs);
                                }                                
                            }
                        }
                        else
                        {
                            if (ScopeParamters.TargetWriter != null)
                            {
                                var file = ScopeParamters.TargetWriter.ToFile();
                                ScopeParamters.TargetWriter.Dispose();
                                FileStream fs = new FileStream(file, FileMode.Open);
                                if (BroadcastCallback != null)
                                {
                                    BroadcastCallback.OnActivityLog(fs);
                                }
                            }
                        }
                    }
                }
                catch (Exception Ex)
                {

                }
            }
            // retVal holds only the outcome of the last collector that ran, not a combined result
            // of all of them.
            var retOne = retVal;
            return retOne;
        }

       

        /// <summary>
        /// Walks a web collection depth-first, running SiteReportCollector for each web and
        /// recursing into its children; it returns the last collector result, including one from a
        /// nested call.
        /// </summary>
        private bool GetWeb(SPWebCollection webs)
        {
            bool retVal = false;
            try
            {
                int counterItems = 0;
                float counter = ScopeParamters.ProgressStep;
                float counter1 = 0;
                // Splits the progress step evenly across the webs at this level; for example, a
                // step of 10 over 5 webs adds 2 per web, so the reported offsets are 2, 4, 6, 8
                // and 10 on top of ProgressPercent.
                counter = ScopeParamters.ProgressStep / webs.Count;
                foreach (SPWeb webOne in webs)
                {
                    counter1 = counter1 + counter;
                    // Status messages are sent only for SiteCollection scans; other scan types
                    // still collect but report nothing here.
                    if (ScopeParamters.MgrScanType == "SiteCollection")
                    {
                        if (ScopeParamters.IsDateMiner == true)
                        {
                            currentJobStatus = new SiteJob(ScopeParamters.IsDateMiner, ScopeParamters.FarmName, "Collecting " + webOne.Url + " from " + ScopeParamters.FarmName, Convert.ToUInt64(webs.Count), Convert.ToUInt64(counterItems), Convert.ToUInt64(webs.Count - counterItems), DateTime.Now.ToString("MM/dd/yy hh:mm:ss"), Convert.ToInt32(ScopeParamters.ProgressPercent + counter1), Convert.ToInt32(ScopeParamters.JobID), " Web");

                            SendProcessStatus(currentJobStatus);


                        }
                        else
                        {
                            currentJobStatus = new SiteJob(ScopeParamters.IsDateMiner, ScopeParamters.FarmName, "Collecting  " + webOne.Url + " from " + ScopeParamters.FarmName, Convert.ToUInt64(webs.Count), Convert.ToUInt64(counterItems), Convert.ToUInt64(webs.Count - counterItems), DateTime.Now.ToString("MM/dd/yy hh:mm:ss"), Convert.ToInt32(ScopeParamters.ProgressPercent + counter1), Convert.ToInt32(ScopeParamters.JobID), " Web");

                            SendProcessStatus(currentJobStatus);
                        }
                    }
                    // WebId is moved to the current web before the collector is built on the
                    // shared request.
                    ScopeParamters.WebId = webOne.ID;
                    SiteReportCollector listDataCollector = new SiteReportCollector(ScopeParamters);
                    retVal = listDataCollector.CollectData();
                    // counterItems is local to each call, so processed and remaining counts
                    // describe only the current level of webs.
                    counterItems++;
                    if (webOne.Webs.Count > 0)
                    {
                        retVal = GetWeb(webOne.Webs);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.GetInstance().SendError("SiteCollectionBaseDataCollector", "GetWeb", new string[] { ex.Message });
            }
            return retVal;
        }
        /// <summary>
        /// Recursively visits every list of every web in the collection, setting WebId and then
        /// ListId on the shared request before running ListReportCollector for each list.
        /// </summary>
        private bool GetLists(SPWebCollection webs)
        {
            bool retVal = false;
            try
            {
                // This counter is declared once per call and keeps rising across all webs at this
                // level; it is not reset for each web.
                int counterItems = 0;
                foreach (SPWeb webOne in webs)
                {
                    ScopeParamters.WebId = webOne.ID;
                    foreach (SPList list in webOne.Lists)
                    {
                        if (ScopeParamters.MgrScanType == "SiteCollection")
                        {
                            if (ScopeParamters.IsDateMiner == true)
                            {
                                currentJobStatus = new SiteJob(ScopeParamters.IsDateMiner, ScopeParamters.FarmName, "Collecting " + list.Title + " from " + webOne.Url, Convert.ToUInt64(webOne.Lists.Count), Convert.ToUInt64(counterItems), Convert.ToUInt64(webOne.Lists.Count - counterItems), DateTime.Now.ToString("MM/dd/yy hh:mm:ss"), Convert.ToInt32(ScopeParamters.ProgressPercent), Convert.ToInt32(ScopeParamters.JobID), " List");

                                SendProcessStatus(currentJobStatus);


                            }
                            else
                            {
                                currentJobStatus = new SiteJob(ScopeParamters.IsDateMiner, ScopeParamters.FarmName, "Collecting " + list.Title + " from " + webOne.Url, Convert.ToUInt64(webOne.Lists.Count), Convert.ToUInt64(counterItems), Convert.ToUInt64(webOne.Lists.Count - counterItems), DateTime.Now.ToString("MM/dd/yy hh:mm:ss"), Convert.ToInt32(ScopeParamters.ProgressPercent), Convert.ToInt32(ScopeParamters.JobID), " List");

                                SendProcessStatus(currentJobStatus);
                            }
                        }
                        ScopeParamters.ListId = list.ID;
                        ListReportCollector allScopeDataDataCollector = new ListReportCollector(ScopeParamters);
                        retVal = allScopeDataDataCollector.CollectData();
                        counterItems++;
                    }
                    // Child webs are handled only after all lists of the current web, so the lists
                    // of a parent are reported before those of its sub-sites.
                    if (webOne.Webs.Count > 0)
                    {
                        retVal = GetLists(webOne.Webs);
                    }

                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.GetInstance().SendError("SiteCollectionBaseDataCollector", "GetLists", new string[] { ex.Message });
            }
            return retVal;
        }
        /// <summary>
        /// Recursively runs ListItemMetadataCollector for each list that has items, across the
        /// collection and its descendants.
        /// </summary>
        private bool GetListItems(SPWebCollection webs)
        {
            bool retVal = false;
            try
            {
                foreach (SPWeb webOne in webs)
                {
                    ScopeParamters.WebId = webOne.ID;
                    foreach (SPList list in webOne.Lists)
                    {
                        if (list.ItemCount > 0)
                        {
                            if (ScopeParamters.MgrScanType == "SiteCollection")
                            {
                                if (ScopeParamters.IsDateMiner == true)
                                {
                                    // Item-level status carries zero counts, so only the message
                                    // text and the overall ProgressPercent change as lists go by.
                                    currentJobStatus = new SiteJob(ScopeParamters.IsDateMiner, ScopeParamters.FarmName, "Collecting List Content Metadata from " + list.Title, Convert.ToUInt64(0), Convert.ToUInt64(0), Convert.ToUInt64(0), DateTime.Now.ToString("MM/dd/yy hh:mm:ss"), Convert.ToInt32(ScopeParamters.ProgressPercent), Convert.ToInt32(ScopeParamters.JobID), " List Content Metadata");

                                    SendProcessStatus(currentJobStatus);


                                }
                                else
                                {
                                    currentJobStatus = new SiteJob(ScopeParamters.IsDateMiner, ScopeParamters.FarmName, "Collecting List Content Metadata from " + list.Title, Convert.ToUInt64(0), Convert.ToUInt64(0), Convert.ToUInt64(0), DateTime.Now.ToString("MM/dd/yy hh:mm:ss"), Convert.ToInt32(ScopeParamters.ProgressPercent), Convert.ToInt32(ScopeParamters.JobID), " List Content Metadata");

                                    SendProcessStatus(currentJobStatus);
                                }
                            }
                            // ListId is set only for lists that pass the item-count check, so
                            // empty lists leave the previous ListId in place.
                            ScopeParamters.ListId = list.ID;
                            ListItemMetadataCollector allScopeDataDataCollector = new ListItemMetadataCollector(ScopeParamters);
                            retVal = allScopeDataDataCollector.CollectData();
                        }
                    }
                    if (webOne.Webs.Count > 0)
                    {
                        retVal = GetListItems(webOne.Webs);
                    }
                }
            }
            catch (Exception ex)
            {
                // The error is logged under a different class name than the one used by the other
                // methods here, which matters when searching the logs for this method.
                ErrorLogHost.ErrorLogger.GetInstance().SendError("AllScopeDataDataCollector", "GetListItems", new string[] { ex.Message });
            }
            return retVal;
        }

    }
}
