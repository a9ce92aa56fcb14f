/*
 * Collects report data for one SharePoint web and, depending on words in the request's scope, for
 * its lists, list item metadata and subsites, handing each object to a separate collector. All
 * these collectors share one ReportRequestManager. This class sets its WebId and ListId before
 * creating each collector and advances its processed counters afterwards, and every progress
 * message is built from those counters. OnCollect is the entry point: it opens the site under the
 * requesting user's token, walks the current web's lists, then writes a closing Data record and
 * hands the activity log file to a listener. GetWebs, GetLists and GetListItems walk a web
 * collection recursively, depth first, each running one kind of collector on the webs or lists
 * beneath it.
 */
namespace Collectors
{
    using System;
    using System.IO;
    using Microsoft.SharePoint;
    using ReportCollection;

    internal class WebBaseDataCollector : CollectorBase
    {
        /// <summary>
        /// Last status built by GetLists or GetListItems; it is replaced for every list reported.
        /// </summary>
        private d.ProgressStatus progressStatus;
        private SPWeb currentWeb;
        private SPSite site;
        private SPUser siteUser;
        /// <summary>
        /// Progress share that GetWebs splits evenly among the webs of each collection it walks.
        /// </summary>
        private double subsiteProgressShare;
        private double listProgressShare;
        /// <summary>
        /// Sum of the web, list and list item totals, set at the start of OnCollect.
        /// </summary>
        private double totalItemCount;
        /// <summary>
        /// Registers with the base class under the name "WebBaseDataCollector" and keeps the
        /// request manager, which every collector created here also receives.
        /// </summary>
        internal WebBaseDataCollector(ReportRequestManager s)
            : base("WebBaseDataCollector", s)
        {
            this.RequestManager = s;
        }

        /// <summary>
        /// Returns the result of the most recent collector call only. An exception anywhere in the
        /// walk is reported through WriteError and the error log instead of propagating, and the
        /// method then returns whatever the last finished collector returned, or false.
        /// </summary>
        protected override bool OnCollect()
        {
            bool flag = false;
            d.ProgressStatus2 startStatus;
            WebDataCollector webCollector;
            d.ProgressStatus2 listStatus;
            ListDataCollector listCollector;
            ListItemMetaDataCollector listItemCollector;
            d.ProgressStatus2 completedStatus;
            string path;
            FileStream fileStream;
            string logPath;
            FileStream logStream;
            try
            {
                // This first opening only resolves the requesting user, and both this site and
                // this web are disposed before continuing. UserId goes through Convert.ToInt32, so
                // a non-numeric value throws into the catch below.
                using (SPSite sPSite = new SPSite(this.RequestManager.SiteUrl))
                {
                    this.site = sPSite;
                    using (SPWeb sPWeb = sPSite.OpenWeb())
                    {
                        this.siteUser = sPWeb.AllUsers.GetByID(Convert.ToInt32(this.RequestManager.UserId));
                    }
                }
                // Reopens the site with the user's token so that everything read from here on is
                // limited to what that user may see. If the user lookup failed, siteUser is null
                // and this line throws into the catch.
                this.site = new SPSite(this.RequestManager.SiteUrl, this.siteUser.UserToken);
                this.totalItemCount = (double)(this.TotalWebCount + this.TotalListCount + this.TotalListItemsCount);
                this.currentWeb = this.site.OpenWeb(this.RequestManager.WebId);
                // Scope tests are substring matches, so a scope such as "Sub Sites" also passes
                // the "Sites" test. Everything below, including lists and subsites, runs only when
                // this outer test passes.
                if (this.RequestManager.Scope.Contains("Full") || this.RequestManager.Scope.Contains("Sites"))
                {
                    // The "hh" pattern gives a 12-hour clock.
                    this.StartTime = DateTime.Now.ToString("MM/dd/yy hh:mm:ss");
                    // PercentComplete is recomputed from the shared counters before each status
                    // message, so the message reflects the work done so far.
                    this.RequestManager.PercentComplete = this.RequestManager.ProcessedCount / this.TotalCount * 100d;
                    this.RequestManager.WebId = this.currentWeb.ID;
                    // Snapshot of the shared counters, where each remaining count is the total
                    // minus the processed count: for example, 5 webs with 2 processed reports 3
                    // remaining. The status object is disposed even if building or sending it
                    // throws.
                    startStatus = new d.ProgressStatus2();
                    try
                    {
                        startStatus.SiteStatus = string.Concat("Collecting ", this.currentWeb.Url, " ...");
                        startStatus.WebsProcessed = this.RequestManager.WebsProcessed;
                        startStatus.WebsRemaining = this.TotalWebCount - this.RequestManager.WebsProcessed;
                        startStatus.ListsProcessed = this.RequestManager.ListsProcessed;
                        startStatus.ListsRemaining = this.TotalListCount - this.RequestManager.ListsProcessed;
                        startStatus.ListItemsProcessed = this.RequestManager.ListItemsProcessed;
                        startStatus.ListItemsRemaining = this.TotalListItemsCount - this.RequestManager.ListItemsProcessed;
                        this.SendProgressStatus(startStatus);
                    }
                    finally
                    {
                        if (startStatus != null)
                        {
                            ((IDisposable)startStatus).Dispose();
                        }
                    }
                    // Collectors receive only the request manager, so the WebId written above is
                    // how this one learns which web to read.
                    webCollector = new WebDataCollector(this.RequestManager);
                    flag = webCollector.CollectData();
                    if (this.RequestManager.Scope.Contains("Full") || this.RequestManager.Scope.Contains("Lists and Libraries"))
                    {
                        foreach (SPList sPList in this.currentWeb.Lists)
                        {
                            this.RequestManager.PercentComplete = this.RequestManager.ProcessedCount / this.TotalCount * 100d;
                            listStatus = new d.ProgressStatus2();
                            try
                            {
                                listStatus.SiteStatus = string.Concat("Collecting ", sPList.Title, " from ", this.currentWeb.Url);
                                listStatus.WebsProcessed = this.RequestManager.WebsProcessed;
                                listStatus.WebsRemaining = this.TotalWebCount - this.RequestManager.WebsProcessed;
                                listStatus.ListsProcessed = this.RequestManager.ListsProcessed;
                                listStatus.ListsRemaining = this.TotalListCount - this.RequestManager.ListsProcessed;
                                listStatus.ListItemsProcessed = this.RequestManager.ListItemsProcessed;
                                listStatus.ListItemsRemaining = this.TotalListItemsCount - this.RequestManager.ListItemsProcessed;
                                this.SendProgressStatus(listStatus);
                            }
                            finally
                            {
                                if (listStatus != null)
                                {
                                    ((IDisposable)listStatus).Dispose();
                                }
                            }
                            // ListId must be set before either list collector is created, because
                            // both read the target list from the shared request manager.
                            this.RequestManager.ListId = sPList.ID;
                            listCollector = new ListDataCollector(this.RequestManager);
                            flag = listCollector.CollectData();
                            if (this.RequestManager.Scope.Contains("Full") || this.RequestManager.Scope.Contains("List Content With Metadata"))
                            {
                                // Empty lists skip the item metadata collector.
                                if (sPList.ItemCount > 0)
                                {
                                    listItemCollector = new ListItemMetaDataCollector(this.RequestManager);
                                    flag = listItemCollector.CollectData();
                                }
                            }
                            // Each list advances both the list counter and the overall
                            // ProcessedCount that drives PercentComplete.
                            this.RequestManager.ListsProcessed++;
                            this.RequestManager.ProcessedCount++;
                        }
                        // After its lists, the web itself counts once toward ProcessedCount and
                        // WebsProcessed. These increments happen only when the lists branch runs;
                        // for example, a web with 3 lists adds 4 to ProcessedCount.
                        this.RequestManager.ProcessedCount++;
                        this.RequestManager.WebsProcessed++;
                        this.RequestManager.PercentComplete = this.RequestManager.ProcessedCount / this.TotalCount * 100d;
                        completedStatus = new d.ProgressStatus2();
                        try
                        {
                            completedStatus.SiteStatus = string.Concat("Collecting ", this.currentWeb.Url, " Completed...");
                            completedStatus.WebsProcessed = this.RequestManager.WebsProcessed;
                            completedStatus.WebsRemaining = this.TotalWebCount - this.RequestManager.WebsProcessed;
                            completedStatus.ListsProcessed = this.RequestManager.ListsProcessed;
                            completedStatus.ListsRemaining = this.TotalListCount - this.RequestManager.ListsProcessed;
                            completedStatus.ListItemsProcessed = this.RequestManager.ListItemsProcessed;
                            completedStatus.ListItemsRemaining = this.TotalListItemsCount - this.RequestManager.ListItemsProcessed;
                            this.SendProgressStatus(completedStatus);
                        }
                        finally
                        {
                            if (completedStatus != null)
                            {
                                ((IDisposable)completedStatus).Dispose();
                            }
                        }
                    }
                    if (this.RequestManager.Scope.Contains("Full") || this.RequestManager.Scope.Contains("Sub Sites"))
                    {
                        // The subsite walk runs after the current web and its lists, and its
                        // result replaces flag.
                        flag = this.GetSubsiteDetails(this.currentWeb.Webs);
                    }
                }
            }
            catch (Exception exception)
            {
                this.WriteError(new string[] { "WebBaseDataCollector", exception.Message });
                ErrorLogHost.ErrorLogger.GetInstance().LogError("WebBaseDataCollector", "OnCollect", new string[] { exception.Message });
            }
            finally
            {
                // Runs whether or not collection failed. It writes a closing Data element marked
                // Completed with the job id, then flushes and closes XmlWriter2, so nothing more
                // can be written to it afterwards.
                this.XmlWriter2.WriteStartElement("Data");
                XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "Scope", "Completed");
                XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "JobId", this.RequestManager.JobId);
                this.XmlWriter2.WriteEndElement();
                this.XmlWriter2.Flush();
                this.XmlWriter2.Close();
                // Rewinds the message stream so that the next reader starts at the beginning.
                this.MessageLog.MessageStream.Position = 0L;
                // Any failure while handing over the log is discarded, so the method still returns
                // flag.
                try
                {
                    // Only site-collection and web snapshot runs hand back an activity log, taken
                    // from the scheduled log or the interactive log depending on IsScheduled.
                    if (this.RequestManager.CollectionType == "SiteCollection" || this.RequestManager.CollectionType == "SnapShot-Web")
                    {
                        if (this.RequestManager.IsScheduled)
                        {
                            // The path is read before the log is disposed, and the file is
                            // reopened with FileMode.Open only after disposal. A missing file
                            // throws here.
                            path = this.RequestManager.ScheduledActivityLog.GetLogFilePath();
                            ((IDisposable)this.RequestManager.ScheduledActivityLog).Dispose();
                            // The open stream is passed to the listener and is not closed here.
                            fileStream = new FileStream(path, FileMode.Open);
                            if (this.ActivityLogListener != null)
                            {
                                this.ActivityLogListener.OnActivityLog(fileStream);
                            }
                        }
                        else
                        {
                            logPath = this.RequestManager.ActivityLog.GetLogFilePath();
                            ((IDisposable)this.RequestManager.ActivityLog).Dispose();
                            logStream = new FileStream(logPath, FileMode.Open);
                            if (this.ActivityLogListener != null)
                            {
                                this.ActivityLogListener.OnActivityLog(logStream);
                            }
                        }
                    }
                }
                catch (Exception)
                {
                }
            }
            return flag;
        }

        /// <summary>
        /// Walks a web collection depth first: each web is collected, then its subsites. Each web
        /// is disposed once it and all its descendants are done. An exception stops only the
        /// remaining webs of this collection, since each recursion level catches its own.
        /// </summary>
        private bool GetWebs(SPWebCollection s)
        {
            bool flag = false;
            try
            {
                double progress = 0d;
                int num = 0;
                int count = s.Count;
                // Even split of subsiteProgressShare: for example, 40 over 4 webs gives 10 per
                // web. With an empty collection the double division raises no exception and the
                // loop does nothing.
                double subsiteShare = this.subsiteProgressShare / (double)count;
                foreach (SPWeb sPWeb in s)
                using (sPWeb)
                {
                    progress = progress + subsiteShare;
                    // WebId must be set before the collector is built, since the collector reads
                    // it from the shared request manager.
                    this.RequestManager.WebId = sPWeb.ID;
                    WebDataCollector webCollector = new WebDataCollector(this.RequestManager);
                    flag = webCollector.CollectData();
                    num++;
                    if (sPWeb.Webs.Count > 0)
                    {
                        // The recursion happens inside the using block, so the parent web stays
                        // open until all its subsites are done.
                        flag = this.GetWebs(sPWeb.Webs);
                    }
                }
            }
            catch (Exception exception)
            {
                ErrorLogHost.ErrorLogger.GetInstance().LogError("WebBaseDataCollector", "GetWeb", new string[] { exception.Message });
            }
            return flag;
        }

        /// <summary>
        /// Runs the list collector for every list of every web in the collection and in their
        /// subsites, depth first. It sets WebId and ListId on the shared request manager before
        /// each collector, and sends status messages only for SiteCollection runs.
        /// </summary>
        private bool GetLists(SPWebCollection s)
        {
            bool flag = false;
            try
            {
                int num = 0;
                foreach (SPWeb sPWeb in s)
                {
                    this.RequestManager.WebId = sPWeb.ID;
                    foreach (SPList sPList in sPWeb.Lists)
                    {
                        if (this.RequestManager.CollectionType == "SiteCollection")
                        {
                            if (this.RequestManager.IsScheduled)
                            {
                                // Reports the web's list count, the lists handled so far in this
                                // call (num) and their difference, with PercentComplete rounded by
                                // Convert.ToInt32. A non-numeric JobId makes the conversion throw,
                                // which ends this level's walk in the catch.
                                this.progressStatus = new d.ProgressStatus(this.RequestManager.IsScheduled, this.RequestManager.SiteUrl, string.Concat("Collecting ", sPList.Title, " from ", sPWeb.Url), (ulong)sPWeb.Lists.Count, (ulong)num, (ulong)(sPWeb.Lists.Count - num), DateTime.Now.ToString("MM/dd/yy hh:mm:ss"), Convert.ToInt32(this.RequestManager.PercentComplete), Convert.ToInt32(this.RequestManager.JobId), " List");
                                this.SendProcessStatus(this.progressStatus);
                            }
                            else
                            {
                                this.progressStatus = new d.ProgressStatus(this.RequestManager.IsScheduled, this.RequestManager.SiteUrl, string.Concat("Collecting ", sPList.Title, " from ", sPWeb.Url), (ulong)sPWeb.Lists.Count, (ulong)num, (ulong)(sPWeb.Lists.Count - num), DateTime.Now.ToString("MM/dd/yy hh:mm:ss"), Convert.ToInt32(this.RequestManager.PercentComplete), Convert.ToInt32(this.RequestManager.JobId), " List");
                                this.SendProcessStatus(this.progressStatus);
                            }
                        }
                        this.RequestManager.ListId = sPList.ID;
                        ListDataCollector listCollector = new ListDataCollector(this.RequestManager);
                        flag = listCollector.CollectData();
                        num++;
                    }
                    // Subsites follow only after all lists of this web are done.
                    if (sPWeb.Webs.Count > 0)
                    {
                        flag = this.GetLists(sPWeb.Webs);
                    }
                }
            }
            catch (Exception exception)
            {
                ErrorLogHost.ErrorLogger.GetInstance().LogError("WebBaseDataCollector", "GetLists", new string[] { exception.Message });
            }
            return flag;
        }

        /// <summary>
        /// Same recursive walk as GetLists, but it runs the list item metadata collector. The
        /// ItemCount test gates only the status message, so the collector runs for every list,
        /// including empty ones. Failures are also written to the report under "ListItems".
        /// </summary>
        private bool GetListItems(SPWebCollection s)
        {
            bool flag = false;
            try
            {
                foreach (SPWeb sPWeb in s)
                {
                    this.RequestManager.WebId = sPWeb.ID;
                    foreach (SPList sPList in sPWeb.Lists)
                    {
                        if (sPList.ItemCount > 0 && this.RequestManager.CollectionType == "SiteCollection")
                        {
                            if (this.RequestManager.IsScheduled)
                            {
                                // This status carries zero counts; only the text, time, percent
                                // and job id vary.
                                this.progressStatus = new d.ProgressStatus(this.RequestManager.IsScheduled, this.RequestManager.SiteUrl, string.Concat("Collecting List Content Metadata from ", sPList.Title), 0UL, 0UL, 0UL, DateTime.Now.ToString("MM/dd/yy hh:mm:ss"), Convert.ToInt32(this.RequestManager.PercentComplete), Convert.ToInt32(this.RequestManager.JobId), " List Content Metadata");
                                this.SendProcessStatus(this.progressStatus);
                            }
                            else
                            {
                                this.progressStatus = new d.ProgressStatus(this.RequestManager.IsScheduled, this.RequestManager.SiteUrl, string.Concat("Collecting List Content Metadata from ", sPList.Title), 0UL, 0UL, 0UL, DateTime.Now.ToString("MM/dd/yy hh:mm:ss"), Convert.ToInt32(this.RequestManager.PercentComplete), Convert.ToInt32(this.RequestManager.JobId), " List Content Metadata");
                                this.SendProcessStatus(this.progressStatus);
                            }
                        }
                        this.RequestManager.ListId = sPList.ID;
                        ListItemMetaDataCollector listItemCollector = new ListItemMetaDataCollector(this.RequestManager);
                        flag = listItemCollector.CollectData();
                    }
                    if (sPWeb.Webs.Count > 0)
                    {
                        flag = this.GetListItems(sPWeb.Webs);
                    }
                }
            }
            catch (Exception exception)
            {
                this.WriteError(new string[] { "ListItems", exception.Message });
                ErrorLogHost.ErrorLogger.GetInstance().LogError("WebBaseDataCollector", "GetListItems", new string[] { exception.Message });
            }
            return flag;
        }
    }
}
