/*
 * Collects data for one site collection, choosing the kinds of data by the strings in
 * CollectionScope. OnCollect resolves SiteUserId to a user, reopens the site with that user's
 * token and opens web WebId. It then runs SiteDataCollector, WebDataCollector, a ListDataCollector
 * per list, a ListItemDataCollector per non-empty list, and GetSubsiteDetails, as the scope
 * allows. The collectors share state through _manager: WebId and ListId are set just before each
 * collector is built, and the processed counters stored there feed the ProgressStatus updates.
 * GetWebs, GetLists and GetListItems each walk a web collection depth first for one kind of data,
 * reporting ProcessStatusInfo for SiteCollection jobs.
 */
namespace Collectors
{
    #region Namespaces

    using DiagnosticsHost;
    using f;
    using Infrastructure;
    using Microsoft.SharePoint;
    using System;
    #endregion

    internal partial class SiteCollectionDataCollector : DataCollectorBase
    {
        #region Internal Constructors

        /// <summary>
        /// _traceServiceTimeLog starts empty and is set to the current time when OnCollect begins a
        /// step.
        /// </summary>
        internal SiteCollectionDataCollector(CollectorSettings manager)
            : base("SiteCollectionBaseDataCollector", manager)
        {
            _traceServiceTimeLog = "";
            _manager = manager;
        }

        #endregion

        #region Protected Methods

        /// <summary>
        /// Runs each scoped step in order and returns the result of the last collector that ran.
        /// Every step overwrites result, so an earlier false is lost if a later step returns true.
        /// If the scope names none of the known parts, nothing is collected and false is returned,
        /// but the Completed element is still written.
        /// </summary>
        protected override bool OnCollect()
        {
            bool result = false;

            SPSite _spSite;
            SPWeb _spWeb;

            try
            {
                _traceServiceTimeLog = DateTime.Now.ToString("MM/dd/yy hh:mm:ss");

                // This first site only resolves SiteUserId into a user and is disposed when the
                // using block ends. _spCurrentSite points at it briefly and is then replaced by
                // the site opened with that user's token.
                using (_spSite = new SPSite(_manager.SiteUrl))
                {
                    _spCurrentSite = _spSite;

                    using (_spWeb = _spSite.OpenWeb())
                    {
                        _spUser = _spWeb.AllUsers.GetByID(Convert.ToInt32(_manager.SiteUserId));
                    }
                }

                // Reopening with the user's token makes the reads that follow run as that user.
                _spCurrentSite = new SPSite(_manager.SiteUrl, _spUser.UserToken);
                _spCurrentWeb = _spCurrentSite.OpenWeb(_manager.WebId);


                // "Full" enables every step; otherwise a step runs only when its own scope string
                // is present.
                if (_manager.CollectionScope.Contains("Full") || _manager.CollectionScope.Contains("Site Collection Settings"))
                {
                    SiteDataCollector _objBaseDataCollect = new SiteDataCollector(_manager);
                    result = _objBaseDataCollect.CollectData();
                }

                // Lists, list items and sub sites are all nested inside this step, so they run
                // only when "Full" or "Sites" is also in the scope.
                if (_manager.CollectionScope.Contains("Full") || _manager.CollectionScope.Contains("Sites"))
                {
                    _traceServiceTimeLog = DateTime.Now.ToString("MM/dd/yy hh:mm:ss");

                    _manager.ProgressPercentage = _manager.ProcessedCount / TotalCount * 100;

                    // WebId is pointed at the current web before WebDataCollector is created from
                    // the shared settings.
                    _manager.WebId = _spCurrentWeb.ID;
                    using (ProgressStatus _objProgressBarStatus = new ProgressStatus())
                    {
                        _objProgressBarStatus.SiteStatus = "Collecting " + _spCurrentWeb.Url + " ...";
                        _objProgressBarStatus.WebsProcessed = _manager.WebsProcessed;
                        // Each remaining count is its total minus what has been processed so far.
                        _objProgressBarStatus.WebsRemaining = TotalWebCount - _manager.WebsProcessed;
                        _objProgressBarStatus.ListsProcessed = _manager.ListsProcessed;
                        _objProgressBarStatus.ListsRemaining = TotalListCount - _manager.ListsProcessed;
                        _objProgressBarStatus.ListItemsProcessed = _manager.ListItemsProcessed;
                        _objProgressBarStatus.ListItemsRemaining = TotalListItemsCount - _manager.ListItemsProcessed;
                        SendProgressStatus(_objProgressBarStatus);
                    }

                    WebDataCollector _objWebDetailsData = new WebDataCollector(_manager);
                    result = _objWebDetailsData.CollectData();

                    #region Lists


                    if (_manager.CollectionScope.Contains("Full") || _manager.CollectionScope.Contains("Lists and Libraries"))
                    {
                        foreach (SPList spList in _spCurrentWeb.Lists)
                        {
                            _manager.ProgressPercentage = _manager.ProcessedCount / TotalCount * 100;

                            using (ProgressStatus _objProgressBarStatus = new ProgressStatus())
                            {
                                _objProgressBarStatus.SiteStatus = "Collecting " + spList.Title + " from " + _spCurrentWeb.Url;
                                _objProgressBarStatus.WebsProcessed = _manager.WebsProcessed;
                                _objProgressBarStatus.WebsRemaining = TotalWebCount - _manager.WebsProcessed;
                                _objProgressBarStatus.ListsProcessed = _manager.ListsProcessed;
                                _objProgressBarStatus.ListsRemaining = TotalListCount - _manager.ListsProcessed;
                                _objProgressBarStatus.ListItemsProcessed = _manager.ListItemsProcessed;
                                _objProgressBarStatus.ListItemsRemaining = TotalListItemsCount - _manager.ListItemsProcessed;
                                SendProgressStatus(_objProgressBarStatus);
                            }

                            // ListId is set before the list collectors are built, because they are
                            // constructed from the same shared settings.
                            _manager.ListId = spList.ID;

                            ListDataCollector _objListDetailsData = new ListDataCollector(_manager);
                            result = _objListDetailsData.CollectData();

                            if (_manager.CollectionScope.Contains("Full") || _manager.CollectionScope.Contains("List Content With Metadata"))
                            {
                                // Empty lists skip item collection but are still counted below.
                                if (spList.ItemCount > 0)
                                {
                                    ListItemDataCollector _objListContentMetaData = new ListItemDataCollector(_manager);
                                    result = _objListContentMetaData.CollectData();
                                }
                            }

                            // Each list adds one to both ListsProcessed and ProcessedCount, and
                            // after the loop the web itself adds one more to ProcessedCount and
                            // WebsProcessed. A web with three lists therefore raises
                            // ProcessedCount by four and WebsProcessed by one. The web counters
                            // move only when the list step runs.
                            _manager.ListsProcessed = _manager.ListsProcessed + 1;
                            _manager.ProcessedCount = _manager.ProcessedCount + 1;
                        }

                        _manager.ProcessedCount = _manager.ProcessedCount + 1;
                        _manager.WebsProcessed = _manager.WebsProcessed + 1;

                        // Recomputed after the counters move, so the status sent next reflects the
                        // finished web.
                        _manager.ProgressPercentage = _manager.ProcessedCount / TotalCount * 100;

                        using (ProgressStatus _objProgressBarStatus = new ProgressStatus())
                        {
                            _objProgressBarStatus.SiteStatus = "Collecting " + _spCurrentWeb.Url + " ...";
                            _objProgressBarStatus.WebsProcessed = _manager.WebsProcessed;
                            _objProgressBarStatus.WebsRemaining = TotalWebCount - _manager.WebsProcessed;
                            _objProgressBarStatus.ListsProcessed = _manager.ListsProcessed;
                            _objProgressBarStatus.ListsRemaining = TotalListCount - _manager.ListsProcessed;
                            _objProgressBarStatus.ListItemsProcessed = _manager.ListItemsProcessed;
                            _objProgressBarStatus.ListItemsRemaining = TotalListItemsCount - _manager.ListItemsProcessed;
                            SendProgressStatus(_objProgressBarStatus);
                        }
                    }
                    #endregion

                    // Runs after the current web's own lists, so sub sites are reached only once
                    // this web is done.
                    if (_manager.CollectionScope.Contains("Full") || _manager.CollectionScope.Contains("Sub Sites"))
                        result = GetSubsiteDetails(_spCurrentWeb.Webs);
                }
            }
            catch (Exception ex)
            {
                // Any exception ends the remaining steps. Only its message is logged, and result
                // keeps the value from the last step that finished.
                ErrorLogHost.getErrorTracer().WriteApplicationToFile("SiteCollectionBaseDataCollector", "OnCollect", new string[] { ex.Message });
            }
            finally
            {
                // Written whether or not collection succeeded, so every run ends with a Completed
                // element carrying the job ID.
                legacyXmlWriter.WriteStartElement("Data");
                XmlElementWriter.WriteElement<string>(legacyXmlWriter, "Scope", "Completed");
                XmlElementWriter.WriteElement<string>(legacyXmlWriter, "JobId", _manager.JobId);
                legacyXmlWriter.WriteEndElement();

                if (_spCurrentSite != null)
                {
                    _spCurrentSite.Dispose();
                }
                // The writer is closed and the message stream rewound to position zero so it is
                // read from the start.
                legacyXmlWriter.Flush();
                legacyXmlWriter.Close();
                legacyMemoryStream.MessageStream.Position = 0L;

                // Failures while handing over the log are swallowed, so an exception here cannot
                // escape the finally block and replace the method's result.
                try
                {
                    // The activity log is handed over only for SiteCollection and SnapShot-Web
                    // jobs. Scheduled runs use ScheduledActivityLog and other runs use
                    // ActivityLog. In both cases the path is read before the log is disposed, and
                    // the file is then reopened by path for the handler.
                    if (_manager.JobType == "SiteCollection" || _manager.JobType == "SnapShot-Web")
                    {
                        if (_manager.IsScheduled == true)
                        {
                            if (_manager.ScheduledActivityLog != null)
                            {
                                string path = "";
                                path = _manager.ScheduledActivityLog.GetLogFilePath();
                                _manager.ScheduledActivityLog.Dispose();


                                System.IO.FileStream sdata = new System.IO.FileStream(path, System.IO.FileMode.Open);
                                if (_handleActivityLog != null)
                                {
                                    _handleActivityLog.OnActivityLog(sdata);
                                }
                            }
                        }
                        else
                        {
                            if (_manager.ActivityLog != null)
                            {
                                string path = "";
                                path = _manager.ActivityLog.GetLogFilePath();
                                _manager.ActivityLog.Dispose();


                                System.IO.FileStream sdata = new System.IO.FileStream(path, System.IO.FileMode.Open);
                                if (_handleActivityLog != null)
                                {
                                    _handleActivityLog.OnActivityLog(sdata);
                                }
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
        #endregion

        #region Private Methods

        /// <summary>
        /// Collects web data for each web in the collection and, recursively, for its sub webs,
        /// depth first, so a web's whole subtree is done before its next sibling. Each level splits
        /// WebProgressShare evenly over its own webs and adds the running share to
        /// ProgressPercentage for the status. With a share of 20 and four webs, the webs report
        /// ProgressPercentage plus 5, 10, 15 and 20. A nested call starts its running share from
        /// zero again.
        /// </summary>
        private bool GetWebs(SPWebCollection spWebs)
        {
            bool result = false;

            try
            {
                int intWebCount = 0;
                float floatChild;
                floatChild = _manager.WebProgressShare;
                System.Single single = 0.0F;
                floatChild = (_manager.WebProgressShare / spWebs.Count);

                foreach (SPWeb web in spWebs)
                using (web)
                {
                    single = single + floatChild;


                    if (_manager.JobType == "SiteCollection")
                    {
                        if (_manager.IsScheduled == true)
                        {
                            // intWebCount counts the webs finished at this level before the
                            // current one, so the first web reports 0 done and Count remaining.
                            // Status is sent only for SiteCollection jobs, with IsScheduled passed
                            // through.
                            _processStatus = new ProcessStatusInfo(_manager.IsScheduled, _manager.SiteUrl, "Collecting " + web.Url + " from " + _manager.SiteUrl, Convert.ToUInt64(spWebs.Count), Convert.ToUInt64(intWebCount), Convert.ToUInt64(spWebs.Count - intWebCount), DateTime.Now.ToString("MM/dd/yy hh:mm:ss"), Convert.ToInt32(_manager.ProgressPercentage + single), Convert.ToInt32(_manager.JobId), " Web");
                            SendProcessStatus(_processStatus);
                        }
                        else
                        {
                            _processStatus = new ProcessStatusInfo(_manager.IsScheduled, _manager.SiteUrl, "Collecting  " + web.Url + " from " + _manager.SiteUrl, Convert.ToUInt64(spWebs.Count), Convert.ToUInt64(intWebCount), Convert.ToUInt64(spWebs.Count - intWebCount), DateTime.Now.ToString("MM/dd/yy hh:mm:ss"), Convert.ToInt32(_manager.ProgressPercentage + single), Convert.ToInt32(_manager.JobId), " Web");
                            SendProcessStatus(_processStatus);
                        }
                    }


                    _manager.WebId = web.ID;

                    WebDataCollector _objWebDetails = new WebDataCollector(_manager);
                    result = _objWebDetails.CollectData();
                    intWebCount = intWebCount + 1;
                    if (web.Webs.Count > 0)
                    {
                        // A nested call catches and logs its own errors, so a failing subtree does
                        // not stop this level. An exception at this level ends the rest of its
                        // loop.
                        result = GetWebs(web.Webs);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.getErrorTracer().WriteApplicationToFile("SiteCollectionBaseDataCollector", "GetWeb", new string[] { ex.Message });
            }
            return result;


        }

        /// <summary>
        /// Walks the web tree depth first and collects every list. intListCount restarts for
        /// each web, so the remaining count (lists minus intListCount) does not go below zero.
        /// </summary>
        private bool GetLists(SPWebCollection spWebs)
        {
            bool result = false;
            try
            {
                int intListCount = 0;
                foreach (SPWeb web in spWebs)
                using (web)
                {
                    // WebId is set per web so the ListDataCollectors built below read lists from
                    // this web.
                    _manager.WebId = web.ID;
                    intListCount = 0;
                    foreach (SPList spList in web.Lists)
                    {
                        if (_manager.JobType == "SiteCollection")
                        {
                            if (_manager.IsScheduled == true)
                            {
                                // The percentage is passed through unchanged; this walk does not
                                // advance ProgressPercentage.
                                _processStatus = new ProcessStatusInfo(_manager.IsScheduled, _manager.SiteUrl, "Collecting " + spList.Title + " from " + web.Url, Convert.ToUInt64(web.Lists.Count), Convert.ToUInt64(intListCount), Convert.ToUInt64(web.Lists.Count - intListCount), DateTime.Now.ToString("MM/dd/yy hh:mm:ss"), Convert.ToInt32(_manager.ProgressPercentage), Convert.ToInt32(_manager.JobId), " List");
                                SendProcessStatus(_processStatus);
                            }
                            else
                            {
                                _processStatus = new ProcessStatusInfo(_manager.IsScheduled, _manager.SiteUrl, "Collecting " + spList.Title + " from " + web.Url, Convert.ToUInt64(web.Lists.Count), Convert.ToUInt64(intListCount), Convert.ToUInt64(web.Lists.Count - intListCount), DateTime.Now.ToString("MM/dd/yy hh:mm:ss"), Convert.ToInt32(_manager.ProgressPercentage), Convert.ToInt32(_manager.JobId), " List");
                                SendProcessStatus(_processStatus);
                            }
                        }

                        _manager.ListId = spList.ID;
                        ListDataCollector _objListDetails = new ListDataCollector(_manager);
                        result = _objListDetails.CollectData();
                        intListCount = intListCount + 1;
                    }
                    if (web.Webs.Count > 0)
                    {
                        // Recursion follows this web's own lists, so a parent's lists are
                        // collected before its children's.
                        result = GetLists(web.Webs);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.getErrorTracer().WriteApplicationToFile("SiteCollectionBaseDataCollector", "GetLists", new string[] { ex.Message });
            }
            return result;
        }
        /// <summary>
        /// Collects item metadata for every non-empty list in each web and its sub webs, depth
        /// first. For SiteCollection jobs the status carries zero for the total, done and remaining
        /// counts, and the percentage is not advanced here.
        /// </summary>
        private bool GetListItems(SPWebCollection spWebs)
        {
            bool result = false;
            try
            {
                foreach (SPWeb web in spWebs)
                using (web)
                {
                    _manager.WebId = web.ID;
                    foreach (SPList spList in web.Lists)
                    {
                        if (spList.ItemCount > 0)
                        {
                            if (_manager.JobType == "SiteCollection")
                            {
                                if (_manager.IsScheduled == true)
                                {
                                    _processStatus = new ProcessStatusInfo(_manager.IsScheduled, _manager.SiteUrl, "Collecting List Content Metadata from " + spList.Title, Convert.ToUInt64(0), Convert.ToUInt64(0), Convert.ToUInt64(0), DateTime.Now.ToString("MM/dd/yy hh:mm:ss"), Convert.ToInt32(_manager.ProgressPercentage), Convert.ToInt32(_manager.JobId), " List Content Metadata");
                                    SendProcessStatus(_processStatus);
                                }
                                else
                                {
                                    _processStatus = new ProcessStatusInfo(_manager.IsScheduled, _manager.SiteUrl, "Collecting List Content Metadata from " + spList.Title, Convert.ToUInt64(0), Convert.ToUInt64(0), Convert.ToUInt64(0), DateTime.Now.ToString("MM/dd/yy hh:mm:ss"), Convert.ToInt32(_manager.ProgressPercentage), Convert.ToInt32(_manager.JobId), " List Content Metadata");
                                    SendProcessStatus(_processStatus);
                                }
                            }

                            // ListId is set before the collector is built from the shared
                            // settings, so it targets this list.
                            _manager.ListId = spList.ID;
                            ListItemDataCollector _objListContent = new ListItemDataCollector(_manager);
                            result = _objListContent.CollectData();
                        }
                    }
                    if (web.Webs.Count > 0)
                    {
                        result = GetListItems(web.Webs);
                    }
                }

            }
            catch (Exception ex)
            {
                // An exception ends this level's loop, while nested levels catch and log their
                // own.
                ErrorLogHost.getErrorTracer().WriteApplicationToFile("AllScopeDataDataCollector", "GetListItems", new string[] { ex.Message });
            }
            return result;
        }
        #endregion
    }
}
