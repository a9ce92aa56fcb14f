/*
 * Collects the web selected by WebId within one site collection, in this order: site settings, the
 * web, its lists with their items, then sub-sites. Each step is gated by ProjectInfo keywords. The
 * user named by UserId is resolved first, and the site is reopened with that user's token for all
 * further reads. Progress counters on the shared options object (Webs, Lists, Items, OldPercent)
 * feed CollectionProgress snapshots. GetWeb, GetLists and GetListItems send ProcessStatus records
 * only when Scope is "SiteCollection". The finally block closes the XML output and, for
 * site-collection or snapshot runs, hands the activity log file to an ActivityLog listener.
 */
namespace BuiltInCollectors
{
    using __nb3f9fd98a41616727d318d9b;
    using f;
    using yVY51;
    using Microsoft.SharePoint;
    using Microsoft.SharePoint.Administration;
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Security;
    using System.Security.Principal;
    using System.ServiceModel;
    using System.Web;
    using System.Web.Configuration;
    using System.Runtime.ConstrainedExecution;
    using Microsoft.SharePoint.WebPartPages;
    using System.Linq;

    internal partial class SiteCollectionBaseDataCollector : CollectorBase
    {
        /// <summary>
        /// Starts with an empty information-center string and keeps the options object, which
        /// OnCollect both reads and updates as it goes.
        /// </summary>
        internal SiteCollectionBaseDataCollector(CollectionOptions dl)
            : base("SiteCollectionBaseDataCollector", dl)
        {
            _informationCenter = "";
            _dl = dl;
        }

        /// <summary>
        /// Returns the last CollectData result. Any exception, such as a non-numeric UserId or a
        /// failed user lookup, is logged, and the finally block still completes the output.
        /// </summary>
        protected override bool OnCollect()
        {
            bool status = false;

            var msg =
                      TotalWebCount + " Webs, "
                      + TotalListCount + " Lists, "
                      + TotalListItemsCount + " Items";
            try
            {
                _informationCenter = System.DateTime.Now.ToString("MM/dd/yy hh:mm:ss");
                // Opens the site under the process identity only to look the user up by numeric ID
                // in AllUsers. The using blocks dispose this SPSite and SPWeb before later use.
                using (SPSite selectedSite = new SPSite(_dl.SPSiteUrl))
                {
                    _site = selectedSite;
                    using (SPWeb web = selectedSite.OpenWeb())
                    {
                        _user = web.AllUsers.GetByID(Convert.ToInt32(_dl.UserId));
                    }
                }
                // Reopens the site with the user's token, so every later read through _site and
                // _web runs with that user's rights. This instance is the one the finally block
                // disposes.
                _site = new SPSite(_dl.SPSiteUrl, _user.UserToken);
                // Opens the web whose ID the caller placed in WebId, which is not necessarily the
                // root web.
                _web = _site.OpenWeb(_dl.WebId);
                if (_dl.ProjectInfo.Contains("Full") || _dl.ProjectInfo.Contains("Site Collection Settings"))
                {
                    SiteCollectionDataCollector scheduleCollector = new SiteCollectionDataCollector(_dl);
                    status = scheduleCollector.CollectData();
                }

                if (_dl.ProjectInfo.Contains("Full") || _dl.ProjectInfo.Contains("Sites"))
                {
                    _informationCenter = System.DateTime.Now.ToString("MM/dd/yy hh:mm:ss");
                    // Divides the completed units in OldPercent by TotalCount and scales by 100.
                    // OldPercent rises once per list and once per web below.
                    _dl.ProgressPercent = _dl.OldPercent / (TotalCount) * 100;
                    _dl.WebId = _web.ID;
                    CollectionProgress overviewObj = new CollectionProgress();
                    try
                    {
                        overviewObj.SiteStatus = "Collecting " + _web.Url + " ...";
                        overviewObj.WebsProcessed = _dl.Webs;
                        // Each remaining count is the total minus the processed count; for
                        // example, TotalWebCount 10 with 4 webs done reports 6 remaining.
                        overviewObj.WebsRemaining = TotalWebCount - _dl.Webs;
                        overviewObj.ListsProcessed = _dl.Lists;
                        overviewObj.ListsRemaining = TotalListCount - _dl.Lists;
                        overviewObj.ListItemsProcessed = _dl.Items;
                        overviewObj.ListItemsRemaining = TotalListItemsCount - _dl.Items;
                        SendProgressStatus(overviewObj);
                    }
                    finally
                    {
                        // Each snapshot is disposed through IDisposable right after it is sent.
                        if (overviewObj != null)
                        {
                            ((IDisposable)overviewObj).Dispose();
                        }
                    }
                    // WebId was just set to the opened web's ID, so the web collector is built on
                    // options that point at this web.
                    WebDataCollector webCollector = new WebDataCollector(_dl);
                    status = webCollector.CollectData();

                    if (_dl.ProjectInfo.Contains("Full") || _dl.ProjectInfo.Contains("Lists and Libraries"))
                    {
                        // Lists are walked only under "Full" or "Lists and Libraries", and the
                        // Webs counter advances only inside this branch.
                        foreach (SPList list in _web.Lists)
                        {
                            _dl.ProgressPercent = _dl.OldPercent / TotalCount * 100;

                            CollectionProgress overview = new CollectionProgress();
                            try
                            {
                                overview.SiteStatus = "Collecting " + list.Title + " from " + _web.Url;
                                overview.WebsProcessed = _dl.Webs;
                                overview.WebsRemaining = TotalWebCount - _dl.Webs;
                                overview.ListsProcessed = _dl.Lists;
                                overview.ListsRemaining = TotalListCount - _dl.Lists;
                                overview.ListItemsProcessed = _dl.Items;
                                overview.ListItemsRemaining = TotalListItemsCount - _dl.Items;
                                SendProgressStatus(overview);
                            }
                            finally
                            {
                                if (overview != null)
                                {
                                    ((IDisposable)overview).Dispose();
                                }
                            }

                            // ListId is written before both the list collector and the item
                            // collector are constructed on the same options object.
                            _dl.ListId = list.ID;

                            ListDataCollector listCollector = new ListDataCollector(_dl);
                            status = listCollector.CollectData();
                            if (_dl.ProjectInfo.Contains("Full") || _dl.ProjectInfo.Contains("List Content With Metadata"))
                            {
                                // Items are collected only for lists that report at least one
                                // item.
                                if (list.ItemCount > 0)
                                {
                                    ListItemDataCollector listItemsCollectorWithMetadata = new ListItemDataCollector(_dl);
                                    status = listItemsCollectorWithMetadata.CollectData();
                                }
                            }
                            // After each list, the Lists counter and the completed-unit count each
                            // rise by one.
                            _dl.Lists++;
                            _dl.OldPercent++;
                        }
                        // Once all its lists are done, the web counts as one more unit, and a
                        // final snapshot shows the finished web.
                        _dl.OldPercent++;
                        _dl.Webs++;
                        _dl.ProgressPercent = _dl.OldPercent / TotalCount * 100;
                        CollectionProgress overviewObj1 = new CollectionProgress();
                        try
                        {
                            overviewObj1.SiteStatus = "Collecting " + _web.Url + " ...";
                            overviewObj1.WebsProcessed = _dl.Webs;
                            overviewObj1.WebsRemaining = TotalWebCount - _dl.Webs;
                            overviewObj1.ListsProcessed = _dl.Lists;
                            overviewObj1.ListsRemaining = TotalListCount - _dl.Lists;
                            overviewObj1.ListItemsProcessed = _dl.Items;
                            overviewObj1.ListItemsRemaining = TotalListItemsCount - _dl.Items;
                            SendProgressStatus(overviewObj1);
                        }
                        finally
                        {
                            if (overviewObj1 != null)
                            {
                                ((IDisposable)overviewObj1).Dispose();
                            }
                        }
                    }

                    if (_dl.ProjectInfo.Contains("Full") || _dl.ProjectInfo.Contains("Sub Sites"))
                    {
                        status = GetSubsiteDetails(_web.Webs);
                    }


                }
            }
            catch (Exception ex)
            {
                LogManager.Instance().LogDebugMsgWarning("SiteCollectionBaseDataCollector", "OnCollect", new string[] { ex.Message });
            }
            finally
            {
                // Always writes the completion element and disposes the impersonated site, which
                // is still null if the user lookup failed. Only then does it close the writer and
                // rewind the stream to position 0.
                _writer.WriteStartElement("Data");
                XmlHelper.WriteElement(_writer, "Scope", "Completed");
                XmlHelper.WriteElement(_writer, "JobId", _dl.RunIdValue);
                _writer.WriteEndElement();
                if (_site != null)
                {
                    _site.Dispose();
                }
                _writer.Flush();
                _writer.Close();
                _MemoryDataTransferModel.MessageStream.Position = 0;
                try
                {
                    // Hands over the activity log only for the SiteCollection and SnapShot-Web
                    // scopes. Verbose selects outputFile; otherwise outputMinFile is used.
                    if (_dl.Scope == "SiteCollection" || _dl.Scope == "SnapShot-Web")
                    {
                        if (_dl.Verbose)
                        {
                            if (_dl.outputFile != null)
                            {
                                // Reads the temp path before disposing the output object, then
                                // reopens the file from that path as a new stream.
                                string fileLocation = _dl.outputFile.TempFilePath();
                                _dl.outputFile.Dispose();
                                FileStream activityLog = new FileStream(fileLocation, FileMode.Open);
                                if (ActivityLog != null)
                                {
                                    // OnActivityLog is called only when an ActivityLog handler is
                                    // present; errors anywhere in this handover are swallowed by
                                    // the empty catch.
                                    ActivityLog.OnActivityLog(activityLog);
                                }
                            }
                        }
                        else
                        {
                            if (_dl.outputMinFile != null)
                            {
                                string fileLocation = _dl.outputMinFile.TempFilePath();
                                _dl.outputMinFile.Dispose();
                                FileStream activityLog = new FileStream(fileLocation, FileMode.Open);
                                if (ActivityLog != null)
                                {
                                    ActivityLog.OnActivityLog(activityLog);
                                }
                            }
                        }
                    }
                }
                catch (System.Exception)
                { }
            }
            return status;
        }

        /// <summary>
        /// Walks child webs depth-first and spreads BasePercent evenly across this level. With
        /// BasePercent 20 and four webs each web adds 5, so statuses report ProgressPercent plus 5,
        /// 10, 15 and 20. Nested calls start their own index and share from the unchanged
        /// ProgressPercent. For an empty collection the float division gives a non-finite share,
        /// but the loop body never runs.
        /// </summary>
        bool GetWeb(SPWebCollection spwebCollection)
        {
            bool status = false;
            try
            {
                int index = 0;
                float count = 0;
                float percentage = _dl.BasePercent;


                percentage = (float)(_dl.BasePercent) / spwebCollection.Count;
                foreach (SPWeb web in spwebCollection)
                using (web)
                {
                    count = count + percentage;
                    // Status records go out only for the SiteCollection scope. They carry this
                    // level's web count, the number of webs finished so far and the remainder.
                    if (_dl.Scope == "SiteCollection")
                    {
                        if (_dl.Verbose)
                            ProcessStatusInfo = new ProcessStatus(_dl.Verbose, _dl.SPSiteUrl, "Collecting " + web.Url + " from " + _dl.SPSiteUrl, (ulong)spwebCollection.Count, (ulong)index, (ulong)(spwebCollection.Count - index), System.DateTime.Now.ToString("MM/dd/yy hh:mm:ss"), Convert.ToInt32(_dl.ProgressPercent + count), Convert.ToInt32(_dl.RunIdValue), " Web");
                        else
                            ProcessStatusInfo = new ProcessStatus(_dl.Verbose, _dl.SPSiteUrl, "Collecting  " + web.Url + " from " + _dl.SPSiteUrl, (ulong)spwebCollection.Count, (ulong)index, (ulong)(spwebCollection.Count - index), System.DateTime.Now.ToString("MM/dd/yy hh:mm:ss"), Convert.ToInt32(_dl.ProgressPercent + count), Convert.ToInt32(_dl.RunIdValue), " Web");
                        SendProcessStatus(ProcessStatusInfo);

                    }
                    _dl.WebId = web.ID;

                    WebDataCollector webCollector = new WebDataCollector(_dl);
                    status = webCollector.CollectData();

                    // index counts the webs finished at this level, so the first status reports 0
                    // done and the full count remaining.
                    index = index + 1;

                    // Children are walked before the using block disposes their parent web.
                    if (web.Webs.Count > 0)
                    {
                        status = GetWeb(web.Webs);
                    }
                }
            }
            catch (Exception ex)
            {
                LogManager.Instance().LogDebugMsgWarning("SiteCollectionBaseDataCollector", "GetWeb", new string[] { ex.Message });
            }
            return status;
        }

        /// <summary>
        /// Walks child webs depth-first, collecting every list of a web before its sub-webs. Status
        /// records use ProgressPercent as it stands, because this method never changes it.
        /// </summary>
        bool GetLists(SPWebCollection spwebCollection)
        {
            bool status = false;
            try
            {
                // The index restarts for each web, so the remaining count (Lists.Count - index)
                // does not go negative.
                int index = 0;

                foreach (SPWeb web in spwebCollection)
                using (web)
                {
                    _dl.WebId = web.ID;
                    index = 0;

                    foreach (SPList list in web.Lists)
                    {
                        if (_dl.Scope == "SiteCollection")
                        {
                            if (_dl.Verbose)
                                ProcessStatusInfo = new ProcessStatus(_dl.Verbose, _dl.SPSiteUrl, "Collecting " + list.Title + " from " + web.Url, (ulong)web.Lists.Count, (ulong)index, (ulong)(web.Lists.Count - index), System.DateTime.Now.ToString("MM/dd/yy hh:mm:ss"), Convert.ToInt32(_dl.ProgressPercent), Convert.ToInt32(_dl.RunIdValue), " List");
                            else
                                ProcessStatusInfo = new ProcessStatus(_dl.Verbose, _dl.SPSiteUrl, "Collecting " + list.Title + " from " + web.Url, (ulong)web.Lists.Count, (ulong)index, (ulong)(web.Lists.Count - index), System.DateTime.Now.ToString("MM/dd/yy hh:mm:ss"), Convert.ToInt32(_dl.ProgressPercent), Convert.ToInt32(_dl.RunIdValue), " List");
                            SendProcessStatus(ProcessStatusInfo);
                        }
                        // ListId is written before each list collector is constructed on the
                        // shared options object.
                        _dl.ListId = list.ID;


                        ListDataCollector listCollector = new ListDataCollector(_dl);
                        status = listCollector.CollectData();

                        index = index + 1;

                    }

                    if (web.Webs.Count > 0)
                    {
                        // A nested call catches its own errors, so a failure deeper down stops
                        // only that subtree.
                        status = GetLists(web.Webs);
                    }
                }
            }
            catch (Exception ex)
            {
                LogManager.Instance().LogDebugMsgWarning("SiteCollectionBaseDataCollector", "GetLists", new string[] { ex.Message });
            }
            return status;
        }

        /// <summary>
        /// Runs depth-first like GetLists, but skips lists whose ItemCount is 0. Its status records
        /// pass zero for all three counts.
        /// </summary>
        bool GetListItems(SPWebCollection spwebCollection)
        {
            bool status = false;
            try
            {
                foreach (SPWeb web in spwebCollection)
                using (web)
                {
                    // WebId, and then each ListId, is written to the options object before each
                    // ListItemDataCollector is built.
                    _dl.WebId = web.ID;

                    foreach (SPList list in web.Lists)
                    {
                        if (list.ItemCount > 0)
                        {
                            if (_dl.Scope == "SiteCollection")
                            {
                                if (_dl.Verbose)
                                    ProcessStatusInfo = new ProcessStatus(_dl.Verbose, _dl.SPSiteUrl, "Collecting List Content Metadata from " + list.Title, 0, 0, 0, System.DateTime.Now.ToString("MM/dd/yy hh:mm:ss"), Convert.ToInt32(_dl.ProgressPercent), Convert.ToInt32(_dl.RunIdValue), " List Content Metadata");
                                else
                                    ProcessStatusInfo = new ProcessStatus(_dl.Verbose, _dl.SPSiteUrl, "Collecting List Content Metadata from " + list.Title, 0, 0, 0, System.DateTime.Now.ToString("MM/dd/yy hh:mm:ss"), Convert.ToInt32(_dl.ProgressPercent), Convert.ToInt32(_dl.RunIdValue), " List Content Metadata");
                                SendProcessStatus(ProcessStatusInfo);
                            }
                            _dl.ListId = list.ID;
                            ListItemDataCollector listItemsCollector = new ListItemDataCollector(_dl);
                            status = listItemsCollector.CollectData();
                        }
                    }

                    if (web.Webs.Count > 0)
                    {
                        status = GetListItems(web.Webs);
                    }
                }
            }
            catch (Exception ex)
            {
                // An exception in any web ends the walk of the remaining webs at this level; it is
                // logged and the last status set is returned.
                LogManager.Instance().LogDebugMsgWarning("AllScopeDataDataCollector", "GetListItems", new string[] { ex.Message });
            }
            return status;
        }
    }
}
