/*
 * Gathers SharePoint inventory in fixed stages: farm, web applications, site collections, webs,
 * lists, then list items. Each stage runs only when ProjectInfo contains "Full" or that stage's
 * own keyword. Every stage walks the content web applications plus the local administration
 * application. Before each CollectData call, it writes the current target (site URL, web or list
 * ID, sometimes the user ID, and progress) into the options object kept from the constructor, so
 * those writes must come first. GetWeb, GetLists and GetListItems carry the last three stages
 * below each root web. The run ends by writing a completion element and rewinding the message
 * stream.
 */
namespace BuiltInCollectors
{
    using System;
    using System.Collections.Generic;
    using Microsoft.SharePoint;
    using System.DirectoryServices;
    using Microsoft.SharePoint.Administration;
    using __nb3f9fd98a41616727d318d9b;
    using yVY51;

    partial class AllScopeDataCollector : CollectorBase
    {
        /// <summary>
        /// Passes the collector name and options to the base and keeps the same options object,
        /// which OnCollect mutates and hands to every sub-collector it creates.
        /// </summary>
        internal AllScopeDataCollector(CollectionOptions dl)
            : base("AllScopeDataCollector", dl)
        {
            _dl = dl;
        }

        /// <summary>
        /// Each stage overwrites status, so the return value is only the result of the last
        /// CollectData call made. A failure inside one site is logged and skipped. Any other
        /// exception ends the remaining stages but still runs the finally block.
        /// </summary>
        protected override bool OnCollect()
        {
            bool status = false;

            // Copies the content web applications into a list and appends the local administration
            // web application, so every stage walks both.
            List<SPWebApplication> webApplications = new List<SPWebApplication>();
            webApplications.AddRange(SPWebService.ContentService.WebApplications);
            webApplications.Add(SPAdministrationWebApplication.Local);
            try
            {
                // Splits the incoming Percent into five equal shares. For example, Percent 50
                // gives basePercent 10, and each stage that advances progress adds one share.
                float basePercent = (float)(_dl.Percent / (float)5);
                float percentage = 0;

                SendProcessStatus("Collecting Farm Details...", "10", percentage.ToString(), _dl.RunIdValue);
                if (_dl.ProjectInfo.Contains("Full") || _dl.ProjectInfo.Contains("Farm"))
                {
                    percentage = percentage + basePercent;
                    // From here Percent holds the running total rather than the incoming value;
                    // with the example above it is 10 after the farm stage.
                    _dl.Percent = percentage;
                    FarmDataCollector farmDetailsCollector = new FarmDataCollector(_dl);
                    status = farmDetailsCollector.CollectData();
                    SendProcessStatus("Collecting Farm Details Completed...", "100", percentage.ToString(), _dl.RunIdValue);
                }

                if (_dl.ProjectInfo.Contains("Full") || _dl.ProjectInfo.Contains("WebApplication"))
                {
                    SendProcessStatus("Collecting WebApplication Details...", "10", percentage.ToString(), _dl.RunIdValue);
                    percentage = percentage + basePercent;

                    float webApplicationPercent = 0;
                    // Guards the division: with no web applications the per-application slice
                    // stays 0.
                    if (webApplications.Count > 0)
                    {
                        webApplicationPercent = (float)basePercent / webApplications.Count;
                    }
                    foreach (SPWebApplication webApplication in webApplications)
                    {
                        // Each application adds an equal slice of one share before its collector
                        // runs. With basePercent 10 and four applications, Percent rises by 2.5
                        // each time, from 10 to 20.
                        _dl.Percent = _dl.Percent + webApplicationPercent;
                        // In this stage WebId receives the web application's Id; later stages
                        // reuse the same field for web IDs.
                        _dl.WebId = webApplication.Id;
                        WebApplicationDataCollector webApplicationDetailsCollector = new WebApplicationDataCollector(_dl);
                        status = webApplicationDetailsCollector.CollectData();
                    }
                    SendProcessStatus("Collecting WebApplication Details Completed...", "100", percentage.ToString(), _dl.RunIdValue);
                }

                if (_dl.ProjectInfo.Contains("Full") || _dl.ProjectInfo.Contains("SiteCollection"))
                {
                    SendProcessStatus("Collecting SiteCollection Details...", "10", percentage.ToString(), _dl.RunIdValue);
                    // The share is split first across applications and then across their site
                    // collections. With basePercent 10 and four applications each gets 2.5, and an
                    // application with five sites adds 0.5 per site.
                    float siteColletionpercent = 0;
                    if (webApplications.Count > 0)
                    {
                        siteColletionpercent = (float)basePercent / webApplications.Count;
                    }
                    foreach (SPWebApplication webApplication in webApplications)
                    {
                        float percent=0;
                        if (webApplication.Sites.Count > 0)
                        {
                             percent = (float)siteColletionpercent/webApplication.Sites.Count;
                        }
                        else
                        {
                            // An application with no sites adds its whole slice at once, so
                            // Percent still rises by one full share over the stage.
                            _dl.Percent = _dl.Percent + siteColletionpercent;
                        }
                        foreach (SPSite site in webApplication.Sites)
                        {
                            // Each site has its own try, so a failing site collection is logged
                            // and the loop moves on to the next one.
                            try
                            {
                                _dl.SPSiteUrl = site.Url;
                                // Stores the string form of the root web's current user ID.
                                // SiteCollectionBaseDataCollector parses such a value back with
                                // Convert.ToInt32.
                                _dl.UserId = Convert.ToString(site.RootWeb.CurrentUser.ID);
                                _dl.Percent = _dl.Percent + percent;
                                SiteCollectionDataCollector siteCollectionDetailsCollector = new SiteCollectionDataCollector(_dl);
                                status = siteCollectionDetailsCollector.CollectData();         
                            }
                            catch (Exception ex)
                            {
                                LogManager.Instance().LogDebugMsgWarning("AllScopeDataCollector", "OnCollect", new string[] { ex.Message });
                            }
                            finally
                            {
                                // Each SPSite taken from the Sites collection is disposed after
                                // use, whether or not collection succeeded.
                                if (site != null)
                                {
                                    site.Dispose();
                                }

                            }
                        }
                    }
                    SendProcessStatus("Collecting SiteCollection Details Completed...", "100", percentage.ToString(), _dl.RunIdValue);
                }

                if (_dl.ProjectInfo.Contains("Full") || _dl.ProjectInfo.Contains("Sites"))
                {
                    SendProcessStatus("Collecting Web Details...", "10", percentage.ToString(), _dl.RunIdValue);
                    percentage = percentage + basePercent;
                    // Splits the share across applications and their sites the same way as the
                    // site collection stage.
                    float webPercent = 0;
                    if (webApplications.Count > 0)
                    {
                        webPercent = (float)basePercent / webApplications.Count;
                    }
                    foreach (SPWebApplication webApplication in webApplications)
                    {
                        float percent = 0;
                        if (webApplication.Sites.Count > 0)
                        {
                            percent = (float)webPercent / webApplication.Sites.Count;
                        }
                        else
                        {
                            _dl.Percent = _dl.Percent + webPercent;
                        }

                        foreach (SPSite site in webApplication.Sites)
                        {
                            try
                            {
                                _dl.SPSiteUrl = site.Url;
                                _dl.Percent = _dl.Percent + percent;
                                // The root web is collected directly; GetWeb then descends through
                                // all of its child webs.
                                SPWeb rootweb = site.OpenWeb();
                                _dl.WebId = rootweb.ID;
                                WebDataCollector webCollector = new WebDataCollector(_dl);
                                status = webCollector.CollectData();

                                // Status now takes the result of the recursive walk, replacing the
                                // root web collector's result.
                                status = GetWeb(rootweb.Webs);
                            }
                            catch (Exception ex)
                            {
                                LogManager.Instance().LogDebugMsgWarning("AllScopeDataCollector", "OnCollect Web details", new string[] { ex.Message });
                            }
                            finally
                            {
                                if (site != null)
                                {
                                    site.Dispose();
                                }

                            }
                        }
                    }
                    SendProcessStatus("Collecting Web Details Completed...", "100", percentage.ToString(), _dl.RunIdValue);
                }

                if (_dl.ProjectInfo.Contains("Full") || _dl.ProjectInfo.Contains("Lists"))
                {
                    SendProcessStatus("Collecting List Details...", "10", percentage.ToString(), _dl.RunIdValue);
                    percentage = percentage + basePercent;
                    foreach (SPWebApplication webApplication in webApplications)
                    {
                        foreach (SPSite site in webApplication.Sites)
                        {
                            try
                            {
                                _dl.SPSiteUrl = site.Url;
                                // Percent is pinned to the stage's running total for every site,
                                // so list collection reports one fixed value instead of advancing
                                // per site.
                                _dl.Percent = percentage;
                                SPWeb rootweb = site.OpenWeb();
                                _dl.WebId = rootweb.ID;
                                // Collects the root web's lists here; GetLists repeats the same
                                // step for every descendant web.
                                foreach (SPList list in rootweb.Lists)
                                {
                                    _dl.ListId = list.ID;
                                    ListDataCollector listCollector = new ListDataCollector(_dl);
                                    status = listCollector.CollectData();
                                }
                                status = GetLists(rootweb.Webs);
                            }
                            catch (Exception ex)
                            {
                                LogManager.Instance().LogDebugMsgWarning("AllScopeDataCollector", "OnCollect List details", new string[] { ex.Message });
                            }
                            finally
                            {
                                if (site != null)
                                {
                                    site.Dispose();
                                }

                            }
                        }
                    }
                    SendProcessStatus("Collecting List Completed...", "100", percentage.ToString(), _dl.RunIdValue);
                }

                if (_dl.ProjectInfo.Contains("Full") || _dl.ProjectInfo.Contains("ListContentWithMetadata"))
                {
                    SendProcessStatus("Collecting List Content With Metadata Details...", "10", percentage.ToString(), _dl.RunIdValue);
                    percentage = percentage + basePercent;
                    foreach (SPWebApplication webApplication in webApplications)
                    {
                        foreach (SPSite site in webApplication.Sites)
                        {
                            try
                            {
                                _dl.SPSiteUrl = site.Url;
                                // Unlike the list stage, this one also records the root web's
                                // current user ID before item collection.
                                _dl.UserId = Convert.ToString(site.RootWeb.CurrentUser.ID);
                                _dl.Percent = percentage;
                                SPWeb rootweb = site.OpenWeb();
                                _dl.WebId = rootweb.ID;
                                foreach (SPList list in rootweb.Lists)
                                {
                                    _dl.ListId = list.ID;
                                    ListItemDataCollector listItemsCollector = new ListItemDataCollector(_dl);
                                    status = listItemsCollector.CollectData();
                                }

                                status = GetListItems(rootweb.Webs);
                            }
                            catch (Exception ex)
                            {
                                LogManager.Instance().LogDebugMsgWarning("AllScopeDataCollector", "OnCollect ListItem details", new string[] { ex.Message });
                            }
                            finally
                            {
                                if (site != null)
                                {
                                    site.Dispose();
                                }

                            }
                        }
                    }
                    SendProcessStatus("Collecting ListItem Completed...", "100", percentage.ToString(), _dl.RunIdValue);
                }
            }
            catch (Exception ex)
            {
                LogManager.Instance().LogDebugMsgWarning("AllScopeDataCollector", "OnCollect", new string[] { ex.Message });
            }
            finally
            {
                // Runs on success and on failure. It appends a Data element marking the scope
                // Completed with the job ID, then closes the writer. It rewinds the message stream
                // to position 0 so the stream is read from its start.
                _writer.WriteStartElement("Data");
                XmlHelper.WriteElement(_writer, "Scope", "Completed");
                XmlHelper.WriteElement(_writer, "JobId", _dl.RunIdValue);
                _writer.WriteEndElement();
                _writer.Flush();

                _writer.Close();
                _MemoryDataTransferModel.MessageStream.Position = 0;
            }
            return status;
        }

        /// <summary>
        /// Walks depth-first: each child web is collected, then its own children, and only then
        /// disposed by the using block. A nested call catches its own errors, so an exception here
        /// stops only the remaining siblings at this level. The exception is logged and the last
        /// status set is returned.
        /// </summary>
        bool GetWeb(SPWebCollection spwebCollection)
        {
            bool status = false;
            try
            {
                foreach (SPWeb subWeb in spwebCollection)
                using (subWeb)
                {
                    // WebId is overwritten for every child, so after the walk it holds the last
                    // web visited.
                    _dl.WebId = subWeb.ID;
                    WebDataCollector webCollector = new WebDataCollector(_dl);
                    status = webCollector.CollectData();

                    // Recurses only into webs that have children. The deeper calls overwrite
                    // status, so the result is the last collector run in traversal order.
                    if (subWeb.Webs.Count > 0)
                    {
                        status = GetWeb(subWeb.Webs);
                    }
                }
            }
            catch (Exception ex)
            {
                LogManager.Instance().LogDebugMsgWarning("AllScopeDataDataCollector", "GetWeb", new string[] { ex.Message });
            }
            return status;
        }

        /// <summary>
        /// Uses the same depth-first order as GetWeb, but runs ListDataCollector for every list of
        /// a web before descending into its children.
        /// </summary>
        bool GetLists(SPWebCollection spwebCollection)
        {
            bool status = false;
            try
            {
                foreach (SPWeb subWeb in spwebCollection)
                using (subWeb)
                {
                    _dl.WebId = subWeb.ID;

                    foreach (SPList list in subWeb.Lists)
                    {
                        // ListId is written before each list collector is constructed on the
                        // shared options object.
                        _dl.ListId = list.ID;
                        ListDataCollector listCollector = new ListDataCollector(_dl);
                        status = listCollector.CollectData();

                    }

                    if (subWeb.Webs.Count > 0)
                    {
                        status = GetLists(subWeb.Webs);
                    }
                }
            }
            catch (Exception ex)
            {
                LogManager.Instance().LogDebugMsgWarning("AllScopeDataDataCollector", "GetLists", new string[] { ex.Message });
            }
            return status;
        }

        /// <summary>
        /// Mirrors GetLists with ListItemDataCollector and runs it for every list, including lists
        /// with no items.
        /// </summary>
        bool GetListItems(SPWebCollection spwebCollection)
        {
            bool status = false;
            try
            {
                foreach (SPWeb subWeb in spwebCollection)
                using (subWeb)
                {
                    _dl.WebId = subWeb.ID;

                    foreach (SPList list in subWeb.Lists)
                    {
                        _dl.ListId = list.ID;
                        ListItemDataCollector listItemsCollector = new ListItemDataCollector(_dl);
                        status = listItemsCollector.CollectData();
                    }
                    if (subWeb.Webs.Count > 0)
                    {
                        status = GetListItems(subWeb.Webs);
                    }
                }
            }
            catch (Exception ex)
            {
                LogManager.Instance().LogDebugMsgWarning("AllScopeDataDataCollector", "GetListItems", new string[] { ex.Message });
            }
            return status;
        }




    }
}
