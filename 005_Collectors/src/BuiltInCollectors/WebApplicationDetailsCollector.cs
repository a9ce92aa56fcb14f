/*
 * Walks one SharePoint web application and runs a chain of scope-specific collectors over it,
 * chosen by the words found in SPType. OnCollect resolves the web application once from WebURL,
 * then runs up to five phases in a fixed order: web application, site collections, webs, lists and
 * list items. Before creating each collector, it writes the current URL, user, web id or list id
 * onto the shared WebApplicationBaseDataCollectorManager. GetWeb, GetLists and GetListItems repeat
 * the web, list and list item work depth-first through the subwebs. Progress messages go out
 * between phases, and a completion element is written in the finally block.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using yVY51;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint.Administration.Claims;
using System.Security.Principal;
using __nb3f9fd98a41616727d318d9b;
namespace BuiltInCollectors
{
    internal class WebApplicationDetailsCollector : CollectorBase
    {
        /// <summary>
        /// The same options object is kept as WebApplicationBaseDataCollectorManager; later steps
        /// change its fields and pass it to each collector they create.
        /// </summary>
        internal WebApplicationDetailsCollector(yVY51.CollectionOptions manager)
            : base("WebApplicationBaseDataCollector", manager)
        {
            base.WebApplicationBaseDataCollectorManager = manager;
        }

        protected override bool OnCollect()
        {
            bool returnResult = false;

            // Resolved once, before WebURL is overwritten with site collection URLs in the loops
            // below. It sits outside the try, so an exception here reaches the caller and the
            // completion element in the finally block is not written.
            SPWebApplication objWebApp = SPWebApplication.Lookup(new Uri(WebApplicationBaseDataCollectorManager.WebURL));

            try
            {

                // Progress moves in steps of a fifth of TotalMaxCount. With TotalMaxCount 100 and
                // SPType "Full", the messages report 0 then 20 for the web application, 20 for
                // site collections, 20 then 40 for webs, 40 then 60 for lists, and 60 then 80 for
                // list items. The site collection phase does not advance the count.
                float ProgssBarValue = WebApplicationBaseDataCollectorManager.TotalMaxCount / 5;
                float TotalRunningCount = 0;
                // Contains is a substring test, so one SPType value can enable several phases, and
                // "Full" enables all five. The phases still run in the order written here.
                if (WebApplicationBaseDataCollectorManager.SPType.Contains("Full") || WebApplicationBaseDataCollectorManager.SPType.Contains("WebApplication"))
                {
                    SendProcessStatus("Collecting WebApplication Details...", "0", TotalRunningCount.ToString(), WebApplicationBaseDataCollectorManager.JobID);
                    TotalRunningCount = TotalRunningCount + ProgssBarValue;
                    float TotalMaxCount = 0;
                    WebApplicationBaseDataCollectorManager.TotalMaxCount = WebApplicationBaseDataCollectorManager.TotalMaxCount + TotalMaxCount;
                    WebApplicationBaseDataCollectorManager.SPWID = objWebApp.Id;
                    WebApplicationDataCollector oWebApplicationBaseDataCollector = new WebApplicationDataCollector(WebApplicationBaseDataCollectorManager);
                    // returnResult holds only the outcome of the most recent collector call. Later
                    // phases overwrite it, so the method returns whatever the last call reported.
                    returnResult = oWebApplicationBaseDataCollector.CollectData();
                    SendProcessStatus("Collecting WebApplication Details Completed...", "0", TotalRunningCount.ToString(), WebApplicationBaseDataCollectorManager.JobID);
                }

                if (WebApplicationBaseDataCollectorManager.SPType.Contains("Full") || WebApplicationBaseDataCollectorManager.SPType.Contains("SiteCollection"))
                {
                    SendProcessStatus("Collecting SiteCollection Details...", "0", TotalRunningCount.ToString(), WebApplicationBaseDataCollectorManager.JobID);
                    // Each site collection gets its own try, so a failing site is logged and the
                    // loop moves on to the next. The finally disposes the SPSite handed out by the
                    // enumeration.
                    foreach (SPSite SiteColl in objWebApp.Sites)
                    {

                        try
                        {
                            // URL and user id are written before the collector is created from the
                            // shared options. They stay set after the loop, so later phases start
                            // with the last site collection's values until they overwrite them.
                            WebApplicationBaseDataCollectorManager.WebURL = SiteColl.Url;
                            WebApplicationBaseDataCollectorManager.UserID = System.Convert.ToString(SiteColl.RootWeb.CurrentUser.ID);
                            SiteCollectionDataCollector oSiteCollectionDataCollector = new SiteCollectionDataCollector(WebApplicationBaseDataCollectorManager);
                            returnResult = oSiteCollectionDataCollector.CollectData();
                        }
                        catch (Exception exp)
                        {
                            LogManager.GetLoggingService().OnExceptionLog("WebApplicationBaseDataCollector", "OnCollect", new string[] { exp.Message });
                        }
                        finally
                        {
                            if (SiteColl != null)
                            {
                                SiteColl.Dispose();
                            }
                        }
                        
                    }
                    SendProcessStatus("Collecting SiteCollection Details Completed...", "0", TotalRunningCount.ToString(), WebApplicationBaseDataCollectorManager.JobID);
                }
                

                // "SiteCollection" does not contain "Sites", so enabling the site collection phase
                // alone does not enable this one.
                if (WebApplicationBaseDataCollectorManager.SPType.Contains("Full") || WebApplicationBaseDataCollectorManager.SPType.Contains("Sites"))
                {
                    SendProcessStatus("Collecting Web Details...", "0", TotalRunningCount.ToString(), WebApplicationBaseDataCollectorManager.JobID);
                    TotalRunningCount = TotalRunningCount + ProgssBarValue;
                    foreach (SPSite oSiteColl in objWebApp.Sites)
                    {
                        try
                        {
                            WebApplicationBaseDataCollectorManager.WebURL = oSiteColl.Url;
                            // The root web is collected first, then GetWeb descends into its
                            // subwebs. SPWID is set to each web's id right before its collector is
                            // created.
                            SPWeb RootWeb = oSiteColl.OpenWeb();
                            WebApplicationBaseDataCollectorManager.SPWID = RootWeb.ID;
                            WebDataCollector oWebDataCollector = new WebDataCollector(WebApplicationBaseDataCollectorManager);
                            returnResult = oWebDataCollector.CollectData();
                            returnResult = GetWeb(RootWeb.Webs);
                        }
                        catch (Exception exp)
                        {
                            LogManager.GetLoggingService().OnExceptionLog("WebApplicationBaseDataCollector", "OnCollect Web details", new string[] { exp.Message });
                        }
                        finally
                        {
                            if (oSiteColl != null)
                            {
                                oSiteColl.Dispose();
                            }
                        }
                        
                    }
                    SendProcessStatus("Collecting Web Details Completed...", "0", TotalRunningCount.ToString(), WebApplicationBaseDataCollectorManager.JobID);
                }

                if (WebApplicationBaseDataCollectorManager.SPType.Contains("Full") || WebApplicationBaseDataCollectorManager.SPType.Contains("Lists"))
                {
                    SendProcessStatus("Collecting List Details...", "0", TotalRunningCount.ToString(), WebApplicationBaseDataCollectorManager.JobID);
                    TotalRunningCount = TotalRunningCount + ProgssBarValue;

                    foreach (SPSite oSiteColl in objWebApp.Sites)
                    {
                        try
                        {
                            WebApplicationBaseDataCollectorManager.WebURL = oSiteColl.Url;
                            // TotalMaxCount on the shared options is replaced by the running
                            // progress count here: 60 in the example above, and 80 in the list
                            // item phase.
                            WebApplicationBaseDataCollectorManager.TotalMaxCount = TotalRunningCount;
                            SPWeb RootWeb = oSiteColl.OpenWeb();
                            WebApplicationBaseDataCollectorManager.SPWID = RootWeb.ID;
                            // Only the root web's lists are handled here; lists in subwebs are
                            // reached through GetLists. SPLID changes per list while SPWID stays
                            // on the root web.
                            foreach (SPList oList in RootWeb.Lists)
                            {
                                WebApplicationBaseDataCollectorManager.SPLID = oList.ID;
                                ListDataCollector oListDataCollector = new ListDataCollector(WebApplicationBaseDataCollectorManager);
                                returnResult = oListDataCollector.CollectData();
                            }
                            returnResult = GetLists(RootWeb.Webs);
                        }
                        catch (Exception exp)
                        {
                            LogManager.GetLoggingService().OnExceptionLog("WebApplicationBaseDataCollector", "OnCollect List details", new string[] { exp.Message });
                        }
                        finally
                        {
                            if (oSiteColl != null)
                            {
                                oSiteColl.Dispose();
                            }
                        }
                        
                    }
                    SendProcessStatus("Collecting List Completed...", "0", TotalRunningCount.ToString(), WebApplicationBaseDataCollectorManager.JobID);
                }
                if (WebApplicationBaseDataCollectorManager.SPType.Contains("Full") || WebApplicationBaseDataCollectorManager.SPType.Contains("ListContentWithMetadata"))
                {
                    SendProcessStatus("Collecting ListItem Details...", "10", TotalRunningCount.ToString(), WebApplicationBaseDataCollectorManager.JobID);
                    TotalRunningCount = TotalRunningCount + ProgssBarValue;
                    foreach (SPSite oSiteColl in objWebApp.Sites)
                    {
                        try
                        {
                            WebApplicationBaseDataCollectorManager.WebURL = oSiteColl.Url;
                            // Like the site collection phase, this phase refreshes UserID from the
                            // site collection's root web. The web and list phases leave it
                            // unchanged.
                            WebApplicationBaseDataCollectorManager.UserID = System.Convert.ToString(oSiteColl.RootWeb.CurrentUser.ID);
                            WebApplicationBaseDataCollectorManager.TotalMaxCount = TotalRunningCount;
                            SPWeb RootWeb = oSiteColl.OpenWeb();
                            WebApplicationBaseDataCollectorManager.SPWID = RootWeb.ID;
                            foreach (SPList oList in RootWeb.Lists)
                            {
                                WebApplicationBaseDataCollectorManager.SPLID = oList.ID;
                                ListItemDataCollector oListItemDataCollector = new ListItemDataCollector(WebApplicationBaseDataCollectorManager);
                                returnResult = oListItemDataCollector.CollectData();
                            }
                            returnResult = GetListItems(RootWeb.Webs);

                        }
                        catch (Exception exp)
                        {
                            LogManager.GetLoggingService().OnExceptionLog("AllScopeDataCollector", "OnCollect ListItem details", new string[] { exp.Message });
                        }
                        finally
                        {
                            if (oSiteColl != null)
                            {
                                oSiteColl.Dispose();
                            }
                        }
                        
                    }
                    SendProcessStatus("Collecting ListItem Completed...", "20", TotalRunningCount.ToString(), WebApplicationBaseDataCollectorManager.JobID);
                }
             }
            catch (Exception Exp)
            {
                LogManager.GetLoggingService().OnExceptionLog("WebApplicationBaseDataCollector", "OnCollect", new string[] { Exp.Message });
            }
            finally
            {
                // Runs after every phase outcome, including an exception caught above. It writes a
                // Data element with Scope "Completed" and the job id, closes the writer, and
                // rewinds MessageStream to 0 so it is read from the start.
                writer.WriteStartElement("Data");
                XmlHelper.WriteElement<string>(writer, "Scope", "Completed");
                XmlHelper.WriteElement<string>(writer, "JobId", WebApplicationBaseDataCollectorManager.JobID);
                writer.WriteEndElement();
                writer.Flush();
                writer.Close();
                ActivityBuffer.MessageStream.Position = 0;
            }

            return returnResult;
        }

        /// <summary>
        /// Walks depth-first: each web's collector runs before its subwebs, and a subweb's whole
        /// subtree is finished before its next sibling. The try wraps the whole loop, so an
        /// exception stops the remaining webs at this level. Each recursive call has its own try,
        /// so a failure deep in the tree is logged there and the parent level carries on. Returns
        /// the last collector or recursive result, or false for an empty collection.
        /// </summary>
        private bool GetWeb(SPWebCollection webColl)
        {
            bool returnResult = false;
            try
            {                
                foreach (SPWeb objWeb in webColl)
                {                    
                    WebApplicationBaseDataCollectorManager.SPWID = objWeb.ID;                    
                    WebDataCollector oWebDataCollector = new WebDataCollector(WebApplicationBaseDataCollectorManager);
                    returnResult = oWebDataCollector.CollectData();
                    // The Count check skips a recursive call that would have no webs to visit.
                    if (objWeb.Webs.Count > 0)
                    {
                        returnResult = GetWeb(objWeb.Webs);
                    }
                }
            }
            catch (Exception Exp)
            {
                LogManager.GetLoggingService().OnExceptionLog("AllScopeDataDataCollector", "GetWeb", new string[] { Exp.Message });
            }

            return returnResult;
      }
                 
      /// <summary>
      /// Follows the same depth-first walk as GetWeb. For each web it sets SPWID, then runs one
      /// ListDataCollector per list, updating SPLID each time, before recursing into the subwebs.
      /// An exception ends only the current level, and an empty collection yields false.
      /// </summary>
      private bool GetLists(SPWebCollection webColl)
      {
            bool returnResult = false;
            try
            {
                foreach (SPWeb objWeb in webColl)
                {
                    WebApplicationBaseDataCollectorManager.SPWID = objWeb.ID;
                    foreach (SPList oList in objWeb.Lists)
                    {
                        WebApplicationBaseDataCollectorManager.SPLID = oList.ID;
                        ListDataCollector oListDataCollector = new ListDataCollector(WebApplicationBaseDataCollectorManager);
                        returnResult = oListDataCollector.CollectData();
                    }
                    if (objWeb.Webs.Count > 0)
                    {
                        returnResult = GetLists(objWeb.Webs);
                    }
                }
            }            
            catch (Exception Exp)
            {
                LogManager.GetLoggingService().OnExceptionLog("AllScopeDataDataCollector", "GetLists", new string[] { Exp.Message });
            }

            return returnResult;
      }

      /// <summary>
      /// Mirrors GetLists, using ListItemDataCollector. UserID and TotalMaxCount keep the values
      /// the caller set for the enclosing site collection.
      /// </summary>
      private bool GetListItems(SPWebCollection webColl)
        {
            bool returnResult = false;
            try
            {
                foreach (SPWeb objWeb in webColl)
                {
                    WebApplicationBaseDataCollectorManager.SPWID = objWeb.ID;
                    foreach (SPList oList in objWeb.Lists)
                    {
                        WebApplicationBaseDataCollectorManager.SPLID = oList.ID;
                        ListItemDataCollector oListDataCollector = new ListItemDataCollector(WebApplicationBaseDataCollectorManager);
                        returnResult = oListDataCollector.CollectData();
                    }
                    if (objWeb.Webs.Count > 0)
                    {
                        returnResult = GetListItems(objWeb.Webs);
                    }
                }
            }
            catch (Exception Exp)
            {
                LogManager.GetLoggingService().OnExceptionLog("AllScopeDataDataCollector", "GetListItems", new string[] { Exp.Message });
            }

            return returnResult;  
      }

    }
}
