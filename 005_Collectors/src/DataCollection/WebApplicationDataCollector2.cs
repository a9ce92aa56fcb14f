/*
 * Gathers data about one SharePoint web application, found from the controller's current URL, in
 * up to five stages chosen by the controller's scope text: application details, site collections,
 * webs, lists and list item metadata. Each stage walks the application's site collections, and the
 * last three also walk every nested web depth first, handing each item to its own collector.
 * Context reaches those collectors through the shared controller, whose current URL, web id, list
 * id or login name is set just before each collector is built from it. Progress goes out through
 * SendProcessStatus, and after the stages a completion element is written and the message stream
 * rewound.
 */
namespace DataCollection
{
    using System;
    using AgentCore;
    using Microsoft.SharePoint;
    using Microsoft.SharePoint.Administration;

    class WebApplicationDataCollector2 : DataCollectorBase
    {
        /// <summary>
        /// Same controller given to the base class; its current* fields are rewritten throughout
        /// collection, so it carries the context for each collector built here.
        /// </summary>
        private ReportRequestManager controller;
        #region Constructors

        internal WebApplicationDataCollector2(ReportRequestManager serviceController)
            : base("WebApplicationBaseDataCollector", serviceController)
        {
            this.controller = serviceController;
        }

        #endregion

        #region Throws Event When Collecting Data

        /// <summary>
        /// Returns the result of the last CollectData call made, not a combination of all of them,
        /// so it is false when no stage's scope matches.
        /// </summary>
        protected override bool OnCollect()
        {
            string s = TotalWebCount + " Webs, " + TotalListCount + " Lists, " + TotalListItemsCount + " Items";

            bool isCollected = false;
            // Lookup sits outside the try, so a malformed URL or a missing application throws out
            // of the method and skips the completion element written in the finally below.
            SPWebApplication webApplication = SPWebApplication.Lookup(new Uri(controller.currentSPWebUrl));
            try
            {
                // Each stage's progress step, in float arithmetic: with currentPercentage at 100
                // the step is 20, and a Full run reports bases 0, 20, 20, 40, 60 as the stages
                // start.
                float currentStatus = controller.currentPercentage / 5;
                float currentBase = 0;

                // Contains is tested once per stage, so a scope naming several stages runs each of
                // them, and "Full" runs all five in this fixed order.
                if (controller.selectedscope.Contains("Full") || controller.selectedscope.Contains("WebApplication"))
                {
                    SendProcessStatus("Collecting WebApplication Details...", "0", currentBase.ToString(), controller.processId);
                    currentBase += currentStatus;

                    float myCurrentBase = 0;
                    controller.currentPercentage += myCurrentBase;
                    // The collector below is constructed after this assignment so it sees the
                    // application's id in the web id field.
                    controller.currentWebId = webApplication.Id;

                    WebApplicationDataCollector webApplicationData = new WebApplicationDataCollector(controller);
                    isCollected = webApplicationData.CollectData();

                    SendProcessStatus("Collecting WebApplication Details Completed...", "0", currentBase.ToString(), controller.processId);
                }
                if (controller.selectedscope.Contains("Full") || controller.selectedscope.Contains("SiteCollection"))
                {
                    SendProcessStatus("Collecting SiteCollection Details...", "0", currentBase.ToString(), controller.processId);
                    // Each SPSite from the enumeration is disposed in the finally; a failure on
                    // one site is logged and the loop moves on to the next.
                    foreach (SPSite site in webApplication.Sites)
                    {
                        try
                        {
                            // From here currentSPWebUrl holds the last site's URL, not the
                            // application URL; later stages keep working because they enumerate
                            // the already looked-up webApplication object.
                            controller.currentSPWebUrl = site.Url;
                            // The login name field receives the root web's current user ID,
                            // converted to a string.
                            controller.currentLoginName = Convert.ToString(site.RootWeb.CurrentUser.ID);

                            SiteCollectionDataCollector siteCollectionDataCollector = new SiteCollectionDataCollector(controller);
                            isCollected = siteCollectionDataCollector.CollectData();

                        }
                        catch (Exception ex)
                        {

                            ErrorLogHost.ErrorLogger.Instance().LogError("WebApplicationBaseDataCollector", "OnCollect", ex.Message);
                        }
                        finally
                        {
                            site.Dispose();
                        }

                    }
                    SendProcessStatus("Collecting SiteCollection Details Completed...", "0", currentBase.ToString(), controller.processId);
                }
                if(controller.selectedscope.Contains("Full") || controller.selectedscope.Contains("Sites"))
                {
                    SendProcessStatus("Collecting Web Details...", "0", currentBase.ToString(), controller.processId);
                    // Unlike the site collection stage, which adds no step, this stage advances
                    // the base before its completion message.
                    currentBase += currentStatus;
                    foreach (SPSite site in webApplication.Sites)
                    {
                        try
                        {
                            controller.currentSPWebUrl = site.Url;
                            // The opened web is reported first, then GetWeb walks its child webs
                            // recursively.
                            SPWeb spweb = site.OpenWeb();
                            controller.currentWebId = spweb.ID;

                            SiteReportCollector webDataCollector = new SiteReportCollector(controller);
                            isCollected = webDataCollector.CollectData();
                            // Overwrites the result from the collector above with the result of
                            // the recursive walk.
                            isCollected = GetWeb(spweb.Webs);
                        }
                        catch (Exception ex)
                        {

                            ErrorLogHost.ErrorLogger.Instance().LogError("WebApplicationBaseDataCollector", "OnCollect Web details", ex.Message);
                        }
                        finally
                        {
                            site.Dispose();
                        }

                    }
                    SendProcessStatus("Collecting Web Details Completed...", "0", currentBase.ToString(), controller.processId);
                }
                if(controller.selectedscope.Contains("Full") || controller.selectedscope.Contains("Lists"))
                {
                    
                    SendProcessStatus("Collecting List Details...", "0", currentBase.ToString(), controller.processId);
                    currentBase += currentStatus;
                    foreach (SPSite site in webApplication.Sites)
                    {
                        try
                        {
                            controller.currentSPWebUrl = site.Url;
                            // Resets the controller's percentage to this stage's base;
                            // currentStatus was computed once at the start and does not change.
                            controller.currentPercentage = currentBase;
                            SPWeb spweb = site.OpenWeb();
                            controller.currentWebId = spweb.ID;

                            // Lists of the opened web are handled here, and GetLists then repeats
                            // the same per-list work for every descendant web.
                            foreach (SPList spList in spweb.Lists)
                            {
                                controller.currentListId = spList.ID;

                                ListReportCollector listDataCollector = new ListReportCollector(controller);
                                isCollected = listDataCollector.CollectData();
                            }
                            isCollected = GetLists(spweb.Webs);
                        }
                        catch (Exception ex)
                        {

                            ErrorLogHost.ErrorLogger.Instance().LogError("WebApplicationBaseDataCollector", "OnCollect List details", ex.Message);
                        }
                        finally
                        {
                            site.Dispose();
                        }

                    }
                }
                
                // Sent whether or not the list stage ran, using currentBase as accumulated so far.
                SendProcessStatus("Collecting List Completed...", "0", currentBase.ToString(), controller.processId);
                if(controller.selectedscope.Contains("Full") || controller.selectedscope.Contains("ListContentWithMetadata"))
                {
                    
                    SendProcessStatus("Collecting ListItem Details...", "10", currentBase.ToString(), controller.processId);
                    currentBase += currentStatus;

                    foreach (SPSite site in webApplication.Sites)
                    {
                        try
                        {
                            controller.currentSPWebUrl = site.Url;
                            // As in the site collection stage, the login name is refreshed per
                            // site before its item collectors run.
                            controller.currentLoginName = Convert.ToString(site.RootWeb.CurrentUser.ID);
                            controller.currentPercentage = currentBase;
                            SPWeb spweb = site.OpenWeb();
                            controller.currentWebId = spweb.ID;

                            foreach (SPList spList in spweb.Lists)
                            {
                                controller.currentListId = spList.ID;
                                
                                ListItemMetadataCollector listItemDataCollector = new ListItemMetadataCollector(controller);
                                isCollected = listItemDataCollector.CollectData();
                            }
                            // Walks child webs of the opened web, repeating the per-list item
                            // collection at every depth.
                            isCollected = GetListItems(spweb.Webs);
                        }
                        catch (Exception ex)
                        {

                            ErrorLogHost.ErrorLogger.Instance().LogError("AllScopeDataCollector", "OnCollect ListItem details", ex.Message);
                        }
                        finally
                        {
                            site.Dispose();
                        }

                    }
                    SendProcessStatus("Collecting ListItem Completed...", "20", currentBase.ToString(), controller.processId);
                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.Instance().LogError("WebApplicationBaseDataCollector", "OnCollect", ex.Message);
            }
            finally
            {
                // The finally writes a Data element with Scope "Completed" and the job id, then
                // flushes and closes the writer.
                MessageWriter.WriteStartElement("Data");
                MessageWriter.WriteElement<string>("Scope", "Completed");
                MessageWriter.WriteElement<string>("JobId", controller.processId);
                MessageWriter.WriteEndElement();
                MessageWriter.Flush();
                MessageWriter.Close();
                // Rewinds the message stream so whatever reads it next starts at the beginning.
                Streams.MessageStream.Position = 0;
                
            }
            return isCollected;
        }

        /// <summary>
        /// Depth-first, pre-order walk: each web is reported before its children. The single try
        /// wraps the whole loop, so an exception abandons the remaining webs at this level and
        /// returns the result reached so far; an empty collection returns false.
        /// </summary>
        private bool GetWeb(SPWebCollection webCollection)
        {
            bool isCollected = false;
            try
            {
                foreach (SPWeb spWeb in webCollection)
                {
                    controller.currentWebId = spWeb.ID;
                   

                    SiteReportCollector webDataCollector = new SiteReportCollector(controller);
                    isCollected = webDataCollector.CollectData();


                    // Recursing only when children exist keeps this web's collector result instead
                    // of overwriting it with false from an empty collection.
                    if (spWeb.Webs.Count > 0)
                    {
                        isCollected = GetWeb(spWeb.Webs);
                    }
                }

            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.Instance().LogError("AllScopeDataDataCollector", "GetWeb", ex.Message);
            }
            return isCollected;
        }

        /// <summary>
        /// Same depth-first walk as GetWeb, but runs a list collector for every list in each web
        /// before descending; one failure ends the walk at this level.
        /// </summary>
        private bool GetLists(SPWebCollection webCollection)
        {
            bool isCollected = false;
            try
            {
                foreach (SPWeb spWeb in webCollection)
                {
                    controller.currentWebId = spWeb.ID;
                    foreach (SPList spList in spWeb.Lists)
                    {
                        controller.currentListId = spList.ID;

                        ListReportCollector listDataCollector = new ListReportCollector(controller);
                        isCollected = listDataCollector.CollectData();
                    }

                    // Skipping empty child collections keeps the last list result rather than
                    // false.
                    if (spWeb.Webs.Count > 0)
                    {
                        isCollected = GetLists(spWeb.Webs);
                    }
                }

            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.Instance().LogError("AllScopeDataDataCollector", "GetLists", ex.Message);
            }
            return isCollected;
        }

        /// <summary>
        /// Mirrors GetLists with the item metadata collector; it does not refresh the login name,
        /// so item collectors in child webs see the value set for the site collection.
        /// </summary>
        private bool GetListItems(SPWebCollection webCollection)
        {
            bool isCollected = false;

            try
            {
                foreach (SPWeb spWeb in webCollection)
                {
                    controller.currentWebId = spWeb.ID;
                    foreach (SPList spList in spWeb.Lists)
                    {
                        controller.currentListId = spList.ID;

                        ListItemMetadataCollector listItemDataCollector = new ListItemMetadataCollector(controller);
                        isCollected = listItemDataCollector.CollectData();
                    }

                    // The Count check stops an empty child collection from replacing the last item
                    // result with false.
                    if (spWeb.Webs.Count > 0)
                    {
                        isCollected = GetListItems(spWeb.Webs);
                    }

                }

            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.Instance().LogError("AllScopeDataDataCollector", "GetListItems", ex.Message);
            }
            return isCollected;
        }

        #endregion
    }
}
