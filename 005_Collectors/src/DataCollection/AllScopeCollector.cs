/*
 * Runs SharePoint data collectors over every content web application in the farm and the central
 * administration application. It picks its sections from the job's scope list, and "Full" turns on
 * all six. The sections run in a fixed order: farm, web applications, site collections, webs,
 * lists, list items. For each unit of work the shared manager's fields (webId, siteCollectionUrl,
 * listId, userid, percentageWorkCompleted) are assigned first, and then a new collector is built
 * on that same manager and run. Three recursive helpers walk subwebs depth-first for the webs,
 * lists and list-items sections. Whatever happens, a closing Data element marking the job
 * completed is written and the message stream is rewound.
 */
namespace DataCollection {
	using System;
	using System.Collections.Generic;
	using Microsoft.SharePoint;
	using Microsoft.SharePoint.Administration;
    using AgentCore;
    internal class AllScopeCollector : DataCollectorBase {
        /// <summary>
        /// Same manager that is passed to the base constructor; kept here so every nested collector
        /// and the recursive helpers share one instance and see the fields assigned just before
        /// they are built.
        /// </summary>
        private ReportRequestManager m_manager;
        internal AllScopeCollector(ReportRequestManager inManager)
            : base("AllScopeDataCollector", inManager) {
            m_manager = inManager;
        }

        /// <summary>
        /// Returns whatever the last CollectData or helper call returned, or false if no section
        /// ran. Earlier results are overwritten rather than combined, so a true return says nothing
        /// about the units processed before the last one.
        /// </summary>
        protected override bool OnCollect() {
            bool result = false;
            // The list holds the content web applications plus the local central administration
            // application. Because of the unconditional Add, its Count is at least one, so the
            // guarded divisions by appColl.Count below never divide by zero.
            List<SPWebApplication> appColl = new List<SPWebApplication>();
            appColl.AddRange(SPWebService.ContentService.WebApplications);
            appColl.Add(SPAdministrationWebApplication.Local);
            try {
                // Each section gets a fixed slice equal to the incoming percentage divided by
                // five. For example, an incoming 100 gives a slice of 20, so after the farm
                // section workPlaced is 20, and after the web-application section it is 40.
                float allWorkCompleted = m_manager.percentageWorkCompleted / 5;
                float workPlaced = (float)0;               
                SendProcessStatus("Collecting Farm Details...", "10", workPlaced.ToString(),m_manager.iJobID);
                // Farm section: workPlaced advances by one slice before the collector runs, and
                // the manager's percentage is set to that absolute value rather than incremented.
                if (m_manager.m_jobScopeArray.Contains("Full") || m_manager.m_jobScopeArray.Contains("Farm")) {
                    workPlaced = workPlaced + (float)allWorkCompleted;
                    m_manager.percentageWorkCompleted = workPlaced;
                    FarmDataCollector farmObjDataCollector = new FarmDataCollector(m_manager);
                    result = farmObjDataCollector.CollectData();                    
                    SendProcessStatus("Collecting Farm Details Completed...", "100", workPlaced.ToString(), m_manager.iJobID);
                }
                if (m_manager.m_jobScopeArray.Contains("Full") || m_manager.m_jobScopeArray.Contains("WebApplication")) {
                    SendProcessStatus("Collecting WebApplication Details...", "10", workPlaced.ToString(),m_manager.iJobID);
                    // The manager's percentage climbs per application by slice / app count. With a
                    // slice of 20 and four applications it rises by 5 each time, while workPlaced
                    // has already jumped the full 20 for the status messages.
                    workPlaced = workPlaced + (float)allWorkCompleted;
                    float workapp = (float)0;
                    if (appColl.Count > 0) {
                        workapp = (float)allWorkCompleted / appColl.Count;
                    }
                    foreach (SPWebApplication spWebApp in appColl) {
                        m_manager.percentageWorkCompleted = m_manager.percentageWorkCompleted + (float)workapp;
                        // webId must be set before the collector is constructed, because the
                        // collector only receives the manager and reads the target from it.
                        m_manager.webId = spWebApp.Id;
                        WebApplicationDataCollector WebObjDataCollector = new WebApplicationDataCollector(m_manager);
                        result = WebObjDataCollector.CollectData();
                    }
                    SendProcessStatus("Collecting WebApplication Details Completed...", "100", workPlaced.ToString(),m_manager.iJobID);
                }
                if (m_manager.m_jobScopeArray.Contains("Full") || m_manager.m_jobScopeArray.Contains("SiteCollection")) {
                    SendProcessStatus("Collecting SiteCollection Details...", "10", workPlaced.ToString(),m_manager.iJobID);
                    // This section never advances workPlaced, so its status messages repeat the
                    // value from the previous section, although the manager's percentage still
                    // moves per site.
                    float workSite = (float)0;
                    if (appColl.Count > 0) {
                        workSite = (float)allWorkCompleted / appColl.Count;
                    }
                    foreach (SPWebApplication spWebApp in appColl) {
                        float workSiteColl = (float)0;
                        // The per-application share is split across its site collections. For
                        // example, a share of 5 over 4 sites adds 1.25 per site. An application
                        // with no sites adds its whole share at once, so every application
                        // contributes the same total.
                        if (spWebApp.Sites.Count > 0) {                          
                            workSiteColl = (float)workSite / spWebApp.Sites.Count;
                        }
                        else {
                            m_manager.percentageWorkCompleted = m_manager.percentageWorkCompleted + (float)workSite;
                        }
                        foreach (SPSite spSite in spWebApp.Sites) {
                            // The per-site try keeps one failing site from stopping the loop: the
                            // exception is traced and enumeration moves to the next site. The
                            // finally disposes each SPSite the Sites enumeration produced.
                            try {
                                m_manager.siteCollectionUrl = spSite.Url;
                                // userid is refreshed per site from the root web's current user
                                // ID, as a string, before the site-collection collector is built.
                                m_manager.userid = Convert.ToString(spSite.RootWeb.CurrentUser.ID);
                                m_manager.percentageWorkCompleted = m_manager.percentageWorkCompleted + workSiteColl;
                                SiteCollectionDataCollector siteObjDataCollector = new SiteCollectionDataCollector(m_manager);
                                result = siteObjDataCollector.CollectData();
                            }
                            catch (Exception ex) {
                                ErrorLogHost.ErrorLogger.GetManager().WriteTraceLog("AllScopeDataCollector", "OnCollect", new string[] { ex.Message });
                            }
                            finally {
                                if (spSite != null) {
                                    spSite.Dispose();
                                }
                            }
                        }
                    }
                    SendProcessStatus("Collecting SiteCollection Details Completed...", "100", workPlaced.ToString(),m_manager.iJobID);
                }
                if (m_manager.m_jobScopeArray.Contains("Full") || m_manager.m_jobScopeArray.Contains("Sites")) {
                    SendProcessStatus("Collecting Web Details...", "10", workPlaced.ToString(),m_manager.iJobID);
                    workPlaced = workPlaced + (float)allWorkCompleted;
                    float workSite = (float)0;
                    if (appColl.Count > 0) {
                        workSite = (float)allWorkCompleted / appColl.Count;
                    }
                    foreach (SPWebApplication spWebApp in appColl) {
                        float workSiteColl = (float)0;
                        if (spWebApp.Sites.Count > 0) {                            
                            workSiteColl = (float)workSite / spWebApp.Sites.Count;
                        }
                        else {
                            m_manager.percentageWorkCompleted = m_manager.percentageWorkCompleted + (float)workSite;
                        }
                        foreach (SPSite spSite in spWebApp.Sites) {
                            try {
                                m_manager.siteCollectionUrl = spSite.Url;
                                m_manager.percentageWorkCompleted = m_manager.percentageWorkCompleted + (float)workSiteColl;
                                
                                // The site's top web is reported here, and GetWeb then handles
                                // only its subwebs. Because result is overwritten by GetWeb, a
                                // site with no subwebs ends with result false.
                                SPWeb rootWeb1 = spSite.OpenWeb();
                                m_manager.webId = rootWeb1.ID;
                                SiteReportCollector WebObjDataCollector = new SiteReportCollector(m_manager);
                                result = WebObjDataCollector.CollectData();                                
                                result = GetWeb(rootWeb1.Webs);
                            }
                            catch (Exception ex) {
                                ErrorLogHost.ErrorLogger.GetManager().WriteTraceLog("AllScopeDataCollector", "OnCollect Web details", new string[] { ex.Message });
                            }
                            finally {
                                if (spSite != null) {
                                    spSite.Dispose();
                                }
                            }
                        }
                    }
                    SendProcessStatus("Collecting Web Details Completed...", "100", workPlaced.ToString(),m_manager.iJobID);
                }

                if (m_manager.m_jobScopeArray.Contains("Full") || m_manager.m_jobScopeArray.Contains("Lists")) {
                    SendProcessStatus("Collecting List Details...", "10", workPlaced.ToString(),m_manager.iJobID);
                    // From this section on, the manager's percentage is set to the absolute
                    // workPlaced value once per site instead of growing per item.
                    workPlaced = workPlaced + (float)allWorkCompleted;
                    foreach (SPWebApplication spWebApp in appColl) {
                        foreach (SPSite spSite in spWebApp.Sites) {
                            try {
                                m_manager.siteCollectionUrl = spSite.Url;
                                m_manager.percentageWorkCompleted = workPlaced;
                                SPWeb rootWeb = spSite.OpenWeb();
                                m_manager.webId = rootWeb.ID;
                                // Lists of the top web are collected first, then GetAllList
                                // recurses through the subwebs. listId is reassigned for each list
                                // before its collector is built.
                                foreach (SPList list in rootWeb.Lists) {
                                    m_manager.listId = list.ID;
                                    ListReportCollector listObjDataCollector = new ListReportCollector(m_manager);
                                    result = listObjDataCollector.CollectData();
                                }
                                result = GetAllList(rootWeb.Webs);
                            }
                            catch (Exception ex) {
                                ErrorLogHost.ErrorLogger.GetManager().WriteTraceLog("AllScopeDataCollector", "OnCollect List details", new string[] { ex.Message });
                            }
                            finally {
                                if (spSite != null) {
                                    spSite.Dispose();
                                }
                            }
                        }
                    }
                    SendProcessStatus("Collecting List Completed...", "100", workPlaced.ToString(),m_manager.iJobID);
                }

                if(m_manager.m_jobScopeArray.Contains("Full") || m_manager.m_jobScopeArray.Contains("ListContentWithMetadata")) {
                    SendProcessStatus("Collecting List Content With Metadata Details...", "10", workPlaced.ToString(),m_manager.iJobID);
                    workPlaced = workPlaced + (float)allWorkCompleted;
                    foreach (SPWebApplication spWebApp in appColl) {
                        foreach (SPSite spSite in spWebApp.Sites) {
                            try {
                                m_manager.siteCollectionUrl = spSite.Url;
                                // Unlike the Lists section, this one refreshes userid per site
                                // before collecting list item metadata.
                                m_manager.userid = Convert.ToString(spSite.RootWeb.CurrentUser.ID);
                                m_manager.percentageWorkCompleted = workPlaced;
                                SPWeb rootWeb = spSite.OpenWeb();
                                m_manager.webId = rootWeb.ID;
                                foreach (SPList list in rootWeb.Lists) {
                                    m_manager.listId = list.ID;
                                    ListItemMetadataCollector listObjDataCollector = new ListItemMetadataCollector(m_manager);
                                    result = listObjDataCollector.CollectData();
                                }
                                result = GetAllListItems(rootWeb.Webs);
                            }
                            catch (Exception ex) {
                                ErrorLogHost.ErrorLogger.GetManager().WriteTraceLog("AllScopeDataCollector", "OnCollect ListItem details", new string[] { ex.Message });
                            }
                            finally {
                                if (spSite != null) {
                                    spSite.Dispose();
                                }
                            }
                        }
                    }
                    SendProcessStatus("Collecting ListItem Completed...", "100", workPlaced.ToString(),m_manager.iJobID);
                }
            }
            catch (Exception ex) {
                // This catch is reached by failures outside the per-site try blocks, such as in
                // the farm or web-application collectors or while enumerating Sites. It skips all
                // remaining sections, but the finally still writes the completion element.
                ErrorLogHost.ErrorLogger.GetManager().WriteTraceLog("AllScopeDataCollector", "OnCollect", new string[] { ex.Message });
            }
            finally {
                // The completion element carries only the scope marker and the job ID. Closing the
                // writer and resetting the stream position to zero leaves the stream ready to be
                // read from its start.
                MessageWriter.WriteStartElement("Data");
                MessageWriter.WriteElement("Scope", "Completed");
                MessageWriter.WriteElement("JobId", m_manager.iJobID);
                MessageWriter.WriteEndElement();
                MessageWriter.Flush();
                MessageWriter.Close();
                Streams.MessageStream.Position = 0;
            }
            return result;
        }

        /// <summary>
        /// Walks the collection depth-first in pre-order. A web is reported, then its children,
        /// before its next sibling. For root children B and C, where B has child D, the order is B,
        /// D, C. Each child web is disposed in the finally after its subtree is done. A collector
        /// exception escapes the inner try, is traced by the outer catch, and skips the rest of
        /// this collection only; the caller's loop continues. Returns the last result, or false for
        /// an empty collection.
        /// </summary>
        private bool GetWeb(SPWebCollection WebCollOrg) {
            bool result = false;
            try {
                foreach (SPWeb childWeb in WebCollOrg) {
                    try {
                        m_manager.webId = childWeb.ID;
                        SiteReportCollector WebObjDataCollectChild = new SiteReportCollector(m_manager);
                        result = WebObjDataCollectChild.CollectData();                    
                        if (childWeb.Webs.Count > 0) {
                            result = GetWeb(childWeb.Webs);
                        }
                    }
                    finally {
                        childWeb.Dispose();
                    }
                }
            }
            catch (Exception ex) {
                ErrorLogHost.ErrorLogger.GetManager().WriteTraceLog("AllScopeDataDataCollector", "GetWeb", new string[] { ex.Message });
            }
            return result;
        }

        /// <summary>
        /// Same traversal as GetWeb, but for every web it sets webId and then runs a list report
        /// for each list in it. The web is disposed after its lists and subtree are processed, and
        /// a failure abandons only the remaining webs in this collection.
        /// </summary>
        private bool GetAllList(SPWebCollection WebCollection) {
            bool result = false;
            try {
                foreach (SPWeb childWeb in WebCollection) {
                    m_manager.webId = childWeb.ID;
                    try {
                        foreach (SPList list in childWeb.Lists) {
                            m_manager.listId = list.ID;
                            ListReportCollector listObjDataCollector = new ListReportCollector(m_manager);
                            result = listObjDataCollector.CollectData();
                        }
                        if (childWeb.Webs.Count > 0) {
                            result = GetAllList(childWeb.Webs);
                        }
                    }
                    finally {
                        childWeb.Dispose();
                    }
                }
            }
            catch (Exception ex) {
                ErrorLogHost.ErrorLogger.GetManager().WriteTraceLog("AllScopeDataDataCollector", "GetLists", new string[] { ex.Message });
            }
            return result;
        }

        /// <summary>
        /// Same traversal as GetAllList, running the list item metadata collector for each list.
        /// webId is assigned before the inner try, so it is already set if enumerating Lists
        /// throws.
        /// </summary>
        private bool GetAllListItems(SPWebCollection WebCollection) {
            bool result = false;
            try {
                foreach (SPWeb childWeb in WebCollection) {
                    m_manager.webId = childWeb.ID;
                    try {
                        foreach (SPList list in childWeb.Lists) {
                            m_manager.listId = list.ID;
                            ListItemMetadataCollector listItemObjDataCollector = new ListItemMetadataCollector(m_manager);
                            result = listItemObjDataCollector.CollectData();
                        }
                        // The Count check avoids a recursive call for leaf webs; that call would
                        // only return false and overwrite result.
                        if (childWeb.Webs.Count > 0) {
                            result = GetAllListItems(childWeb.Webs);
                        }
                    }
                    finally {
                        childWeb.Dispose();
                    }
                }
            }
            catch (Exception ex) {
                ErrorLogHost.ErrorLogger.GetManager().WriteTraceLog("AllScopeDataDataCollector", "GetListItems", new string[] { ex.Message });
            }
            return result;
        }
    }
}
