/*
 * Walks one SharePoint web application and runs up to five collection passes, one each for the
 * application itself, its site collections, all webs, all lists and all list item metadata, chosen
 * by substrings of the scope type. Every pass reuses the single shared request manager, setting
 * its URL, parent ID, list ID or user ID before it builds the per-object collector, so each
 * collector gets its target from that shared state and not from arguments. Sub-webs are reached
 * through three recursive helpers, one per web, list and item pass. Progress messages go out
 * around the passes, and the finally block writes a completion element and rewinds the message
 * stream.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint;

using ReportCollection;


namespace Collectors
{
    internal class WebApplicationTreeCollector : CollectorBase
    {
        /// <summary>
        /// Passes the log name "WebApplicationBaseDataCollector" to the base and keeps the manager
        /// that every pass below mutates.
        /// </summary>
        internal WebApplicationTreeCollector(ReportRequestManager s) : base("WebApplicationBaseDataCollector", s) { _scopeManager = s; }

        protected override bool OnCollect()
        {
            String details = "" + TotalWebCount + " Webs, " + TotalListCount + " Lists, " + TotalListItemsCount + " Items";
            bool ret = false;

            // Resolved before the try and before any pass, because the passes later overwrite
            // WebAppURL with site URLs; an exception here leaves OnCollect before the finally
            // block runs.
            SPWebApplication app = SPWebApplication.Lookup(new Uri(_scopeManager.WebAppURL));
            try
            {
                // Progress moves in fifths of the manager's TotalJobScopeCount: a count of 50
                // gives steps of 10, and a Full run reaches 40, because the site-collection pass
                // adds no step.
                float fAct = _scopeManager.TotalJobScopeCount / 5f;
                float fStatus = 0.0f;
                float fBefore = 0.0f;

                //Collection values from Web Application to Items . Full
                if (_scopeManager.ScopeType.Contains("Full") || _scopeManager.ScopeType.Contains("WebApplication"))
                {
                    SendProcessStatus("Collecting WebApplication Details...", "0", fStatus.ToString(), _scopeManager.JobIdentifier);
                    fStatus += fAct;

                    fBefore = 0.0f;
                    _scopeManager.TotalJobScopeCount += fBefore;

                    // ParentID is set to the application's ID before the collector is built, since
                    // the collector receives the whole manager and not the ID.
                    _scopeManager.ParentID = app.Id;

                    WebApplicationDataCollector webappcollector = new WebApplicationDataCollector(_scopeManager); ret = webappcollector.CollectData();
                    SendProcessStatus("Collecting WebApplication Details Completed...", "0", fStatus.ToString(), _scopeManager.JobIdentifier);
                }

                // Contains matches substrings, so a scope type holding "Full" enables every pass;
                // "SiteCollection" does not contain "Sites", so it does not trigger the web pass.
                if (_scopeManager.ScopeType.Contains("Full") || _scopeManager.ScopeType.Contains("SiteCollection"))
                {
                    SendProcessStatus("Collecting SiteCollection Details...", "0", fStatus.ToString(), _scopeManager.JobIdentifier);

                    // Each SPSite is disposed in its own finally, and a failure in one site is
                    // logged while the loop goes on to the next; ret keeps only the last site's
                    // result.
                    foreach (SPSite site in app.Sites)
                    {
                        try
                        {
                            // After this loop WebAppURL still holds the last site's URL, which is
                            // why later passes take their sites from app and not from the manager.
                            _scopeManager.WebAppURL = site.Url;
                            // The user ID is read from the root web's current user and stored as a
                            // string for the site collector.
                            _scopeManager.CurrentUserID = Convert.ToString(site.RootWeb.CurrentUser.ID);
                            SiteCollectionDataCollector2 sitecollector = new SiteCollectionDataCollector2(_scopeManager);
                            ret = sitecollector.CollectData();
                        }
                        catch (Exception ex)
                        {
                            ErrorLogHost.ErrorLogger.GetLogger().LogError("WebApplicationBaseDataCollector", "OnCollect", ex.Message);
                        }
                        finally
                        {
                            if (site != null) { site.Dispose(); }
                        }
                    }

                    SendProcessStatus("Collecting SiteCollection Details Completed...", "0", fStatus.ToString(), _scopeManager.JobIdentifier);
                }

                //Collection values from Web Application to Items. Full, Sites
                if (_scopeManager.ScopeType.Contains("Full") || _scopeManager.ScopeType.Contains("Sites"))
                {
                    SendProcessStatus("Collecting Web Details...", "0", fStatus.ToString(), _scopeManager.JobIdentifier);

                    fStatus += fAct;

                    foreach (SPSite site in app.Sites)
                    {
                        try
                        {
                            _scopeManager.WebAppURL = site.Url;
                            // The web returned here is collected directly, and processWebs is then
                            // given only its child webs, so it is not collected twice.
                            SPWeb web = site.OpenWeb();

                            _scopeManager.ParentID = web.ID;
                            WebDataCollector webcollector = new WebDataCollector(_scopeManager);
                            ret = webcollector.CollectData();

                            ret = processWebs(web.Webs);
                        }
                        catch (Exception ex)
                        {
                            ErrorLogHost.ErrorLogger.GetLogger().LogError("WebApplicationBaseDataCollector", "OnCollect Web details", ex.Message);
                        }
                        finally
                        {
                            if (site != null) { site.Dispose(); }
                        }
                    }

                    SendProcessStatus("Collecting Web Details Completed...", "0", fStatus.ToString(), _scopeManager.JobIdentifier);
                }

                //Collection values from Web Application to Items. Full, Lists
                if (_scopeManager.ScopeType.Contains("Full") || _scopeManager.ScopeType.Contains("Lists"))
                {
                    SendProcessStatus("Collecting List Details...", "0", fStatus.ToString(), _scopeManager.JobIdentifier);

                    fStatus += fAct;

                    foreach (SPSite site in app.Sites)
                    {
                        try
                        {
                            // TotalJobScopeCount is replaced with the running progress value for
                            // each site before its lists are collected.
                            _scopeManager.WebAppURL = site.Url; _scopeManager.TotalJobScopeCount = fStatus;
                            SPWeb web = site.OpenWeb();
                            _scopeManager.ParentID = web.ID;

                            // Lists of the top web are handled here, and processLists handles the
                            // lists of every sub-web below it.
                            foreach (SPList list in web.Lists)
                            {
                                _scopeManager.ListID = list.ID;
                                ListDataCollector listcollector = new ListDataCollector(_scopeManager);
                                ret = listcollector.CollectData();
                            }

                            ret = processLists(web.Webs);
                        }
                        catch (Exception ex)
                        {
                            ErrorLogHost.ErrorLogger.GetLogger().LogError("WebApplicationBaseDataCollector", "OnCollect List details", ex.Message);
                        }
                        finally
                        {
                            if (site != null) { site.Dispose(); }
                        }
                    }
                }

                // Sits outside the list pass's if, so this message is sent even when that pass did
                // not run.
                SendProcessStatus("Collecting List Completed...", "0", fStatus.ToString(), _scopeManager.JobIdentifier);

                //Collection values from Web Application to Items. Full, ListContentWithMetadata
                if (_scopeManager.ScopeType.Contains("Full") || _scopeManager.ScopeType.Contains("ListContentWithMetadata"))
                {
                    SendProcessStatus("Collecting ListItem Details...", "10", fStatus.ToString(), _scopeManager.JobIdentifier);

                    fStatus += fAct;

                    foreach (SPSite site in app.Sites)
                    {
                        try
                        {
                            // The current user ID and progress value are refreshed for each site,
                            // as in the site-collection and list passes.
                            _scopeManager.WebAppURL = site.Url; _scopeManager.CurrentUserID = Convert.ToString(site.RootWeb.CurrentUser.ID); _scopeManager.TotalJobScopeCount = fStatus;
                            SPWeb web = site.OpenWeb(); _scopeManager.ParentID = web.ID;
                            foreach (SPList list in web.Lists)
                            {
                                _scopeManager.ListID = list.ID;
                                ListItemMetaDataCollector listitemscollector = new ListItemMetaDataCollector(_scopeManager);
                                ret = listitemscollector.CollectData();
                            }

                            ret = processListItems(web.Webs);

                        }
                        catch (Exception ex)
                        {
                            ErrorLogHost.ErrorLogger.GetLogger().LogError("AllScopeDataCollector", "OnCollect ListItem details", ex.Message);
                        }
                        finally
                        {
                            if (site != null) { site.Dispose(); }
                        }
                    }

                    SendProcessStatus("Collecting ListItem Completed...", "20", fStatus.ToString(), _scopeManager.JobIdentifier);

                }
            }
            catch (Exception ex)
            {
                // Catches failures outside the per-site try blocks, such as while enumerating
                // app.Sites, and skips any passes not yet started.
                ErrorLogHost.ErrorLogger.GetLogger().LogError("WebApplicationBaseDataCollector", "OnCollect", ex.Message);
            }
            finally
            {
                //Message that tells that all details of this web application have been collected
                XmlWriter2.WriteStartElement("Data");
                // The Data element carries the scope value "Completed" and the job identifier once
                // all passes have ended.
                XmlWriterHelper.WriteElement(XmlWriter2, "Scope", "Completed");
                XmlWriterHelper.WriteElement(XmlWriter2, "JobId", _scopeManager.JobIdentifier);
                // The writer is closed here, so nothing more can be written to it after OnCollect.
                XmlWriter2.WriteEndElement(); XmlWriter2.Flush(); XmlWriter2.Close();
                // Rewinding to position 0 lets the next reader of the message stream start at its
                // beginning.
                MessageLog.MessageStream.Position = 0;
            }

            // Returns the result of the last collector or helper run, or false if no pass ran.
            return ret;
        }

        /// <summary>
        /// Works depth-first: it sets ParentID to each web's ID, runs a WebDataCollector, then
        /// recurses only when the web has children. The catch sits outside the loop, so an
        /// exception ends the rest of this level, but a nested call's failure is caught in that
        /// call and the caller carries on. An empty collection returns false.
        /// </summary>
        private bool processWebs(SPWebCollection webs)
        {
            bool ret = false;
            try
            {
                //Collection values for Web from Web Application to Items
                foreach (SPWeb web in webs)
                {
                    _scopeManager.ParentID = web.ID;
                    WebDataCollector webcollector = new WebDataCollector(_scopeManager);
                    ret = webcollector.CollectData();
                    //if there any sub webs exist then recursive to process sub webs
                    if (web.Webs.Count > 0) { ret = processWebs(web.Webs); }
                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.GetLogger().LogError("AllScopeDataDataCollector", "GetWeb", ex.Message);
            }

            return ret;
        }

        /// <summary>
        /// Same shape as processWebs, but it runs a ListDataCollector for each list, with ListID
        /// set and ParentID held at the owning web's ID for all that web's lists.
        /// </summary>
        private bool processLists(SPWebCollection webs)
        {
            bool ret = false;
            try
            {
                //Collection values for All Lists from Web Application to Items
                foreach (SPWeb web in webs)
                {

                    _scopeManager.ParentID = web.ID;

                    foreach (SPList list in web.Lists)
                    {
                        _scopeManager.ListID = list.ID;
                        ListDataCollector listcollector = new ListDataCollector(_scopeManager);
                        ret = listcollector.CollectData();
                    }

                    //if there any sub webs exist then recursive to process sub lists
                    if (web.Webs.Count > 0) { ret = processLists(web.Webs); }
                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.GetLogger().LogError("AllScopeDataDataCollector", "GetLists", ex.Message);
            }

            return ret;
        }

        /// <summary>
        /// Mirrors processLists, running a ListItemMetaDataCollector for each list of each web at
        /// every depth.
        /// </summary>
        private bool processListItems(SPWebCollection webs)
        {
            bool ret = false;
            try
            {
                //Collection values for All List Items from Web Application to Items
                foreach (SPWeb web in webs)
                {
                    _scopeManager.ParentID = web.ID;

                    foreach (SPList list in web.Lists)
                    {
                        _scopeManager.ListID = list.ID;
                        ListItemMetaDataCollector listitemscollector = new ListItemMetaDataCollector(_scopeManager);
                        ret = listitemscollector.CollectData();
                    }

                    //if there any sub webs exist then recursive to process sub list items
                    if (web.Webs.Count > 0) { ret = processListItems(web.Webs); }

                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.GetLogger().LogError("AllScopeDataDataCollector", "GetListItems", ex.Message);
            }

            return ret;
        }

    }
}
