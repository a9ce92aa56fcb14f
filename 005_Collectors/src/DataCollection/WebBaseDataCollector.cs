/*
 * Walks a SharePoint site collection and drives per-web, per-list and per-item collectors,
 * reporting progress as it goes. OnCollect resolves the requesting user, reopens the site under
 * that user's token, and then, depending on the scope strings, runs SiteReportCollector,
 * ListReportCollector and ListItemMetadataCollector before recursing into subsites. Every child
 * collector receives the same Settings object, so WebId, ListId and the processed counters are
 * written there before each collector is created. Whatever happens, the finally block closes the
 * XML message, rewinds its stream and hands the job's activity log file to the broadcast callback.
 */
using System;
using System.IO;
using System.Xml;
using Microsoft.SharePoint;
using System.Collections.Generic;

namespace DataCollection
{
    #region WebBaseDataCollect
    /// <summary>
    /// Manages loading site collection information to the specified destination
    /// </summary>
    internal class WebBaseDataCollector : DataCollectorBase
    {
        /// <summary>
        /// Shared job settings that carry the current WebId, ListId, counters and progress percent
        /// between this collector and the child collectors it creates.
        /// </summary>
        private AgentCore.ReportRequestManager Settings;
        private Progress.SiteJob CurrentJob;
        /// <summary>
        /// Ends up holding the site opened under the requesting user's token, which stays open
        /// after OnCollect returns.
        /// </summary>
        private SPSite Site;
        private SPWeb CurrentWeb;
        private SPUser CurrentUser;
        /// <summary>
        /// Combined total of webs, lists and list items, set once at the start of OnCollect.
        /// </summary>
        private ulong GrandTotalCount;
        private double SubWebTotal;
        #region Constructor
        /// <summary>
        /// Initializes the collector
        /// </summary>
        /// <param name="userJobParams">Collection settings of the job</param>
        internal WebBaseDataCollector(AgentCore.ReportRequestManager userJobParams)
            : base("WebBaseDataCollector", userJobParams)
        {
            Settings = userJobParams;
        }
        #endregion        

        #region OnCollect
        /// <summary>
        /// Collects the data
        /// </summary>
        /// <returns>Whether the process is successful or not</returns>
        protected override bool OnCollect()
        {
            // Each collector call overwrites this, so the value returned is the result of the last
            // collector that ran.
            bool bRetVal = false;
            try
            {
                // This first site is opened under the process identity only to look up the
                // requesting user by numeric ID; a non-numeric UserId throws here and is caught
                // below.
                using (SPSite objSPSite = new SPSite(Settings.SiteUrl))
                {
                    Site = objSPSite;
                    using (SPWeb objSPWeb = objSPSite.OpenWeb())
                    {
                        CurrentUser = objSPWeb.AllUsers.GetByID(Convert.ToInt32(Settings.UserId));
                    }
                }
                
                // Reopening the site with the user's token makes every later read run with that
                // user's permissions.
                Site = new SPSite(Settings.SiteUrl, CurrentUser.UserToken);
                GrandTotalCount = TotalWebCount + TotalListCount + TotalListItemsCount;
                CurrentWeb = Site.OpenWeb(Settings.WebId);
                // All collection sits inside this check, so the list, item and subsite steps run
                // only when the scope includes "Full" or "Sites".
                if (Settings.Scope.Contains("Full") || Settings.Scope.Contains("Sites"))
                {
                    StartTime = DateTime.Now.ToString("MM/dd/yy hh:mm:ss");
                    Settings.ProgressPercent = (Settings.ProcessedCount / TotalCount) * 100d;
                    // Writes the opened web's ID back so the SiteReportCollector created next
                    // works on this web.
                    Settings.WebId = CurrentWeb.ID;

                    #region Report Processing
                    using (Progress.SiteProgress objProcessStatus = new Progress.SiteProgress())
                    {
                        objProcessStatus.SiteStatus = "Collecting " + CurrentWeb.Url + " ...";
                        objProcessStatus.WebsProcessed = Settings.WebsProcessed;
                        // Remaining counts are totals minus processed counts; for example, with 10
                        // webs in total and 4 processed, WebsRemaining is 6.
                        objProcessStatus.WebsRemaining = TotalWebCount - Settings.WebsProcessed;
                        objProcessStatus.ListsProcessed = Settings.ListsProcessed;
                        objProcessStatus.ListsRemaining = TotalListCount - Settings.ListsProcessed;
                        objProcessStatus.ListItemsProcessed = Settings.ListItemsProcessed;
                        objProcessStatus.ListItemsRemaining = TotalListItemsCount - Settings.ListItemsProcessed;
                        SendProgressStatus(objProcessStatus);
                    }
                    #endregion
                    SiteReportCollector objSPSubSites = new SiteReportCollector(Settings);
                    bRetVal = objSPSubSites.CollectData();
                    // Lists are collected only for "Full" or "Lists and Libraries", and this also
                    // gates item metadata, so "List Content With Metadata" alone collects nothing
                    // at list level.
                    if (Settings.Scope.Contains("Full") || Settings.Scope.Contains("Lists and Libraries"))
                    {
                        foreach (SPList objList in CurrentWeb.Lists)
                        {
                            Settings.ProgressPercent = (Settings.ProcessedCount / TotalCount) * 100d;

                            #region Report Processing
                            using (Progress.SiteProgress objProcessStatus = new Progress.SiteProgress())
                            {
                                objProcessStatus.SiteStatus = "Collecting " + objList.Title + " from " + CurrentWeb.Url;
                                objProcessStatus.WebsProcessed = Settings.WebsProcessed;
                                objProcessStatus.WebsRemaining = TotalWebCount - Settings.WebsProcessed;
                                objProcessStatus.ListsProcessed = Settings.ListsProcessed;
                                objProcessStatus.ListsRemaining = TotalListCount - Settings.ListsProcessed;
                                objProcessStatus.ListItemsProcessed = Settings.ListItemsProcessed;
                                objProcessStatus.ListItemsRemaining = TotalListItemsCount - Settings.ListItemsProcessed;
                                SendProgressStatus(objProcessStatus);
                            }
                            #endregion

                            // The next collector receives the same Settings object, now carrying
                            // this list's ID.
                            Settings.ListId = objList.ID;
                            ListReportCollector objSPListFields = new ListReportCollector(Settings);
                            bRetVal = objSPListFields.CollectData();

                            if (Settings.Scope.Contains("Full") || Settings.Scope.Contains("List Content With Metadata"))
                            {
                                // Empty lists are skipped for metadata collection, although
                                // ListReportCollector still ran for them above.
                                if (objList.ItemCount > 0)
                                {
                                    ListItemMetadataCollector objSPListItems = new ListItemMetadataCollector(Settings);
                                    bRetVal = objSPListItems.CollectData();
                                }
                            }
                            // Both counters advance once per list, whatever the collectors
                            // returned, so progress keeps moving after a failed list.
                            Settings.ListsProcessed = Settings.ListsProcessed + 1;
                            Settings.ProcessedCount = Settings.ProcessedCount + 1;

                        }
                        // The web itself counts as one more processed unit; these counters advance
                        // only when the list branch ran.
                        Settings.ProcessedCount = Settings.ProcessedCount + 1;
                        Settings.WebsProcessed = Settings.WebsProcessed + 1;
                        Settings.ProgressPercent = (Settings.ProcessedCount / TotalCount) * 100d;

                        #region Report Processing
                        using (Progress.SiteProgress objProcessStatus = new Progress.SiteProgress())
                        {
                            objProcessStatus.SiteStatus = "Collecting " + CurrentWeb.Url + " Completed...";
                            objProcessStatus.WebsProcessed = Settings.WebsProcessed;
                            objProcessStatus.WebsRemaining = TotalWebCount - Settings.WebsProcessed;
                            objProcessStatus.ListsProcessed = Settings.ListsProcessed;
                            objProcessStatus.ListsRemaining = TotalListCount - Settings.ListsProcessed;
                            objProcessStatus.ListItemsProcessed = Settings.ListItemsProcessed;
                            objProcessStatus.ListItemsRemaining = TotalListItemsCount - Settings.ListItemsProcessed;
                            SendProgressStatus(objProcessStatus);
                        }
                        #endregion

                    }
                    

                    if (Settings.Scope.Contains("Full") || Settings.Scope.Contains("Sub Sites"))
                    {
                        // Recurses through the whole subsite tree below the current web; its
                        // result replaces any earlier collector result.
                        bRetVal = GetSubsiteDetails(CurrentWeb.Webs);
                    }

                    

                }
            }
            catch (Exception ex)
            {
                // Any failure ends the rest of the walk at this point; it is logged both to the
                // status log and to the error log, and the finally block still runs.
                LogStatus(new string[] { "WebBaseDataCollector", ex.Message });
                ErrorLogHost.ErrorLogger.GetInstance().WriteError("WebBaseDataCollector", "OnCollect", new string[] { ex.Message });
            }
            finally
            {
                
                //Close the XmlWriter
                MessageWriter.WriteStartElement("Data");
                // The closing Data element marks the message as completed and tags it with the job
                // ID, so a reader can tell a finished run even after an error.
                AgentCore.XmlWriterExtensions.WriteElement<string>(MessageWriter, "Scope", "Completed");
                AgentCore.XmlWriterExtensions.WriteElement<string>(MessageWriter, "JobId", Settings.JobId);
                MessageWriter.WriteEndElement();

                MessageWriter.Flush();
                MessageWriter.Close();
                //Set the position of the stream to the beginning            
                Streams.MessageStream.Position = 0;
                try
                {
                    // Only site collection and web snapshot jobs pass an activity log on; other
                    // job types return without one.
                    if (Settings.JobType == "SiteCollection" || Settings.JobType == "SnapShot-Web")
                    {
                        if (Settings.IsManualJob)
                        {
                            // The path is read before the log object is disposed, so the file can
                            // be reopened once the log has been closed.
                            string sFilePath = Settings.ManualJobLog.GetFilePath();
                            ((IDisposable)Settings.ManualJobLog).Dispose();
                            // The stream is opened even when no callback is registered, and in
                            // that case nothing receives it.
                            FileStream fStream = new FileStream(sFilePath, FileMode.Open);
                            if (BroadcastCallback != null)
                                BroadcastCallback.OnActivityLog(fStream);
                        }
                        else
                        {
                            // Scheduled jobs use their own log but follow the same
                            // dispose-then-reopen order as manual jobs.
                            string sFilePath = Settings.ScheduledJobLog.GetFilePath();
                            ((IDisposable)Settings.ScheduledJobLog).Dispose();
                            FileStream fStream = new FileStream(sFilePath, FileMode.Open);
                            if (BroadcastCallback != null)
                                BroadcastCallback.OnActivityLog(fStream);
                        }
                    }

                }
                catch (Exception)
                {

                }
            }

            // Returns false if an exception occurred before any collector ran; otherwise returns
            // the result of the last collector call.
            return bRetVal;
        }

        /// <summary>
        /// Retrieves subsite information
        /// </summary>
        /// <param name="webColln">Web Collection</param>
        /// <returns>Whether the process is successful or not</returns>
        private bool GetSubsiteDetails(SPWebCollection webColln)
        {
            // Walks the web tree depth-first, collecting each web and then its children before
            // moving on to the next sibling.
            bool bret = false;
            try
            {
                double dProgCount = 0;
                int ilCount = 0;
                int iRepCount = webColln.Count;
                // Splits SubWebTotal evenly over the webs at this level; for example, 10 over 4
                // webs adds 2.5 per web to dProgCount.
                double dtotal = SubWebTotal / iRepCount;
                foreach (SPWeb objWeb in webColln)
                using (objWeb)
                {
                    dProgCount = dProgCount + dtotal;
                    // The shared settings point at this web before its SiteReportCollector is
                    // created.
                    Settings.WebId = objWeb.ID;
                    SiteReportCollector objSPBaseData = new SiteReportCollector(Settings);
                    bret = objSPBaseData.CollectData();
                    ilCount = ilCount + 1;
                    // A child's result overwrites this web's result, so bret reflects the deepest
                    // and last call made.
                    if (objWeb.Webs.Count > 0)
                    {
                        bret = GetSubsiteDetails(objWeb.Webs);
                    }
                }
            }
            catch (Exception ex)
            {
                // An exception stops the loop at this level only; the caller's loop continues with
                // its next sibling because this call catches it.
                ErrorLogHost.ErrorLogger.GetInstance().WriteError("WebBaseDataCollector", "GetWeb", new string[] { ex.Message });
            }
            return bret;
        }

        /// <summary>
        /// Retrieves the list information of the webs
        /// </summary>
        /// <param name="webColln">Web Collection</param>
        /// <returns>Whether the process is successful or not</returns>
        private bool GetLists(SPWebCollection webColln)
        {
            // Recursively collects list field data for every list in every web of the tree, in the
            // same depth-first order as the subsite walk.
            bool bRetVal = false;
            try
            {
                int list = 0;
                foreach (SPWeb objWeb in webColln)
                {
                    // Resets the per-web counter, so progress counts lists within one web; for
                    // example, on the third of 5 lists, list is 2 and 3 lists remain.
                    list = 0;
                    Settings.WebId = objWeb.ID;
                    foreach (SPList objList in objWeb.Lists)
                    {
                        // Progress status is sent only for site collection jobs, but list data is
                        // collected for every job type.
                        if (Settings.JobType == "SiteCollection")
                        {
                            if (Settings.IsManualJob)
                            {
                                CurrentJob = new Progress.SiteJob(Settings.IsManualJob, Settings.SiteUrl, "Collecting " + objList.Title + " from " + objWeb.Url, Convert.ToUInt64(objWeb.Lists.Count), Convert.ToUInt64(list), Convert.ToUInt64(objWeb.Lists.Count - list), DateTime.Now.ToString("MM/dd/yy hh:mm:ss"), Convert.ToInt32(Settings.ProgressPercent), Convert.ToInt32(Settings.JobId), " List");
                                SendProcessStatus(CurrentJob);
                            }
                            else
                            {
                                CurrentJob = new Progress.SiteJob(Settings.IsManualJob, Settings.SiteUrl, "Collecting " + objList.Title + " from " + objWeb.Url, Convert.ToUInt64(objWeb.Lists.Count), Convert.ToUInt64(list), Convert.ToUInt64(objWeb.Lists.Count - list), DateTime.Now.ToString("MM/dd/yy hh:mm:ss"), Convert.ToInt32(Settings.ProgressPercent), Convert.ToInt32(Settings.JobId), " List");
                                SendProcessStatus(CurrentJob);
                            }
                        }
                        
                        
                        // Set right before ListReportCollector is built, because that collector
                        // gets the same settings object.
                        Settings.ListId = objList.ID;
                        ListReportCollector objSPListFields = new ListReportCollector(Settings);
                        bRetVal = objSPListFields.CollectData();
                        list = list + 1;
                    }
                    if (objWeb.Webs.Count > 0)
                    {
                        bRetVal = GetLists(objWeb.Webs);
                    }
                }


            }
            catch (Exception ex)
            {
                // Errors are logged under the name "GetLists" and end the walk at this level of
                // the tree.
                ErrorLogHost.ErrorLogger.GetInstance().WriteError("WebBaseDataCollector", "GetLists", new string[] { ex.Message });
            }
            return bRetVal;
        }

        /// <summary>
        /// Retrieves the list item metadata of the webs
        /// </summary>
        /// <param name="webColln">Web Collection</param>
        /// <returns>Whether the process is successful or not</returns>
        private bool GetListItems(SPWebCollection webColln)
        {
            // Recursively runs item metadata collection for every list in every web of the tree.
            bool bRetVal = false;
            try
            {
                foreach (SPWeb objWeb in webColln)
                {

                    Settings.WebId = objWeb.ID;
                    foreach (SPList objList in objWeb.Lists)
                    {
                        // Status is reported only for lists that have items in site collection
                        // jobs, while the metadata collector below runs for every list.
                        if (objList.ItemCount > 0 && Settings.JobType == "SiteCollection")
                        {
                            if (Settings.IsManualJob)
                            {
                                // Item, processed and remaining counts are passed as zero, so this
                                // status carries only the message and the overall percent.
                                CurrentJob = new Progress.SiteJob(Settings.IsManualJob, Settings.SiteUrl, "Collecting List Content Metadata from " + objList.Title, Convert.ToUInt64(0), Convert.ToUInt64(0), Convert.ToUInt64(0), DateTime.Now.ToString("MM/dd/yy hh:mm:ss"), Convert.ToInt32(Settings.ProgressPercent), Convert.ToInt32(Settings.JobId), " List Content Metadata");
                                SendProcessStatus(CurrentJob);
                            }
                            else
                            {
                                CurrentJob = new Progress.SiteJob(Settings.IsManualJob, Settings.SiteUrl, "Collecting List Content Metadata from " + objList.Title, Convert.ToUInt64(0), Convert.ToUInt64(0), Convert.ToUInt64(0), DateTime.Now.ToString("MM/dd/yy hh:mm:ss"), Convert.ToInt32(Settings.ProgressPercent), Convert.ToInt32(Settings.JobId), " List Content Metadata");
                                SendProcessStatus(CurrentJob);
                            }
                        }
                        Settings.ListId = objList.ID;
                        ListItemMetadataCollector objSPListItems = new ListItemMetadataCollector(Settings);
                        bRetVal = objSPListItems.CollectData();
                    }
                    // After its own lists, each web's subwebs are handled before the next web at
                    // this level.
                    if (objWeb.Webs.Count > 0)
                    {
                        bRetVal = GetListItems(objWeb.Webs);
                    }
                }
            }
            catch (Exception ex)
            {
                // Unlike GetLists, a failure here is also written to the status log, under
                // "ListItems".
                LogStatus(new string[] { "ListItems", ex.Message });
                ErrorLogHost.ErrorLogger.GetInstance().WriteError("WebBaseDataCollector", "GetListItems", new string[] { ex.Message });
            }

            return bRetVal;
        }
        #endregion
    }
    #endregion
}
