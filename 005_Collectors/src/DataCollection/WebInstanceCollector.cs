/*
 * Finds the IIS instance that serves the zone of the requested site URL and reports it to the
 * client, together with the agent's account name and an encrypted password. It then stores site
 * statistics in the reporting database. OnCollect looks up the web application and zone, writes
 * the response through CreateXMLResponse, and then either fills the web URL table or, for the
 * Chart report type, records web application and quota sizes through GetWebApplicationSize.
 * GetSiteCollectionDetails runs in both cases. Each database step deletes every existing row of
 * its table before inserting one row for this job.
 */
using System;
using System.IO;
using System.Data.SqlClient;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using BririVan.Models;
using AgentCore;
using Reporting;

namespace DataCollection
{
    class WebInstanceCollector : DataCollectorBase
    {
        private ReportRequestManager _request { get { return Manager; } }
        #region Constructor

        public WebInstanceCollector(ReportRequestManager manager)
            : base("WebInstanceCollector", manager)
        {
        }

        #endregion

        #region Overridden Methods

        protected override bool OnCollect()
        {
            long IISInstanceId = 0;

            try
            {
                // Getting Web Application....
                SPWebApplication webApplication = SPWebApplication.Lookup(new Uri(_request.SiteUrl));

                // Finding Url Zone....
                CommonFunctions searchKeyword = new CommonFunctions();
                SPUrlZone zone = CommonFunctions.FindUrlZone(_request.SiteUrl);

                // An exception here or in the lookups above skips both the response and all
                // database work. Otherwise the response is written, and the writer closed, before
                // the slower database steps start.
                IISInstanceId = webApplication.IisSettings[zone].PreferredInstanceId;

                // Responding to Client........
                CreateXMLResponse(IISInstanceId);

                // populate web url's
                if (_request.ReportType != "Chart")
                {
                    // Every report type other than Chart fills the web URL table for this web
                    // application.
                    CommonFunctions.PopulateWebUrlsIntoDatabase(webApplication, _request);
                }
                else
                {
                    // Chart requests get the size and quota rows instead. GetWebApplicationSize
                    // looks up the web application from request.Url, whereas OnCollect used
                    // SiteUrl.
                    GetWebApplicationSize(_request);
                }
                // Runs for every report type, after either branch.
                GetSiteCollectionDetails(_request);
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.GetInstance().LogMessage("UsageDataCollectorManager", "OnCollect", ex.Message);
            }
            // Returns true whether or not any step failed.
            return true;
        }



        #endregion

        #region private methods
        /// <summary>
        /// Writes one Data element with scope WebInstanceID. Its ReportName element carries the
        /// request's ReportType, not its ReportName.
        /// </summary>
        private void CreateXMLResponse(long IISInstanceId)
        {
            try
            {
                MessageWriter.WriteStartElement("Data");
               MessageWriter.WriteElement<string>("Scope", "WebInstanceID");
               MessageWriter.WriteElement<string>("ReportName", _request.ReportType);
                MessageWriter.WriteElement<string>("JobID", _request.JobID);
                MessageWriter.WriteElement<string>("Url", _request.Url);
                MessageWriter.WriteElement<long>("InstanceID", IISInstanceId);

                // Getting Agent Username
                try
                {
                    // Agent settings are read from AgentSettings.xml in a fixed folder under the
                    // machine's common application data directory.
                    string tmpPath = string.Format("{0}\\Pelvera\\{1}", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Dockit SharePoint Manager Service");
                    AgentSettings AS = new AgentSettings();
                    AS = Pelvera.SPInsight.Core.XmlSerializationManager<AgentSettings>.Deserialize(tmpPath + "\\AgentSettings.xml");

                    // Getting Agent Password
                    System.Net.NetworkCredential myCredentials;
                    // The stored network credential for the configured agent user supplies the
                    // password.
                    myCredentials = (System.Net.NetworkCredential)ProfileManagerBase.GetNetworkCredential(AS.UserName);

                    string agentPassword = "";
                    try
                    {
                        // The password is encrypted, then that result with a fixed suffix appended
                        // is encrypted again. If either step throws, an empty password is sent.
                        agentPassword = Pelvera.SPInsight.Core.Models.Utility.Encrypt(myCredentials.Password);
                        agentPassword = Pelvera.SPInsight.Core.Models.Utility.Encrypt(agentPassword + "SPINSIGHT");
                    }
                    catch (Exception ex)
                    {

                    }

                    // Written only when the settings and credential lookups succeed. Otherwise the
                    // Data element closes without UserName and Password.
                    MessageWriter.WriteElement<string>("UserName", AS.UserName);
                    MessageWriter.WriteElement<string>("Password", agentPassword);
                }
                catch (Exception ex)
                {
                    ErrorLogHost.ErrorLogger.GetInstance().LogMessage("UsageDataCollectorManager", "OnCollect", ex.Message);
                }
                MessageWriter.WriteEndElement();
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.GetInstance().LogMessage("UsageDataCollectorManager", "CreateXMLForClient()", ex.Message);
            }
            finally
            {
                // This is the same closing sequence as the other collectors: close the writer,
                // rewind the stream to 0, and reopen the analysis log file for OnActivityLog.
                MessageWriter.Flush();
                MessageWriter.Close();

                Streams.MessageStream.Position = 0;
                if (_request.AnalyzeDataLog != null)
                {
                    string fName = _request.AnalyzeDataLog.GetFileName();
                    _request.AnalyzeDataLog.Dispose();
                    FileStream fileSteam = new FileStream(fName, FileMode.Open);
                    if (BroadcastCallback != null)
                        BroadcastCallback.OnActivityLog(fileSteam);
                }
            }
        }

        /// <summary>
        /// Computes the storage of the whole web application and of this site collection in
        /// megabytes. It then replaces the contents of PieChartData and PieChartDataForQuota with
        /// one row each for this job.
        /// </summary>
        void GetWebApplicationSize(ReportRequestManager request)
        {
            double webApplicationSize = 0;
            double webSize = 0;
            SPWebApplication webApplication = SPWebApplication.Lookup(new Uri(request.Url));
            SPSite pSite = null;
            try
            {
                string webAppName = webApplication.Name;
                foreach (SPSite pSiteCollection in webApplication.Sites)
                {
                    try
                    {
                        // A site collection whose usage cannot be read is logged and left out of
                        // the total, and each enumerated collection is disposed in the finally
                        // block.
                        webApplicationSize += pSiteCollection.Usage.Storage;
                    }
                    catch (Exception ex)
                    {
                        ErrorLogHost.ErrorLogger.GetInstance().LogMessage("UsageDataCollectorManager", "GetWebApplicationSize", "web", ex.Message);
                    }
                    finally
                    {
                        pSiteCollection.Dispose();
                    }
                }

                // The total is divided as a double, so fractions survive. For example, 1,572,864
                // bytes gives 1.5 MB.
                webApplicationSize = webApplicationSize / 1048576; //(1024*1024) to convert byte into MB

                // to fetch webApplications relevant site collection
                pSite = new SPSite(request.Url);

                // Storage is an integer, so this division truncates before the result is stored.
                // For example, 1,572,864 bytes gives 1, not 1.5.
                webSize = pSite.Usage.Storage / 1048576; // Converting bytes to MB by diving by 1048576 (1024*1024)
                string tmpWebName = "";
                tmpWebName = pSite.RootWeb.Title;

                // usedSpace is the part of the web application outside this site collection. For
                // example, 500 MB in total and 120 MB here gives 380.
                double usedSpace = webApplicationSize - webSize;
                try
                {
                    SqlConnection myCon = new SqlConnection(request.ConnectionString);
                    myCon.Open();
                    // All rows are removed, not only this job's rows, so the table ends up holding
                    // just the row inserted below.
                    SqlCommand scEraseall = new SqlCommand("Delete from PieChartData", myCon);
                    scEraseall.ExecuteNonQuery();
                    SqlCommand sqlCmd = new SqlCommand("insert into PieChartData values(@webAppName, @usedSpace, @webSize, @webName, @jobId)", myCon);
                    sqlCmd.Parameters.AddWithValue("@webAppName", (object)webAppName ?? string.Empty);
                    sqlCmd.Parameters.AddWithValue("@usedSpace", usedSpace);
                    sqlCmd.Parameters.AddWithValue("@webSize", webSize);
                    sqlCmd.Parameters.AddWithValue("@webName", (object)tmpWebName ?? string.Empty);
                    sqlCmd.Parameters.AddWithValue("@jobId", request.JobID);
                    sqlCmd.ExecuteNonQuery();
                    myCon.Close();
                }
                catch (Exception ex)
                {
                    ErrorLogHost.ErrorLogger.GetInstance().LogMessage("UsageDataCollectorManager", "GetWebApplicationSize", ex.Message);
                }

                //Gettting the Quota Detaisl for the the Current Site Collection
                try
                {
                    // A quota counts as present whenever the web application names a default quota
                    // template. Otherwise both quota figures stay the string 0.
                    bool ExistingQuota = false;
                    if (webApplication.DefaultQuotaTemplate == "")
                    {
                        ExistingQuota = false;
                    }
                    else
                    {
                        ExistingQuota = true;
                    }
                    string quotaSet = "0";
                    string quotaUsed = "0";

                    if (ExistingQuota == true)
                    {
                        // Both figures are whole megabytes after integer division. For example, a
                        // 104,857,600-byte maximum gives 100.
                        quotaSet = Convert.ToString(pSite.Quota.StorageMaximumLevel / 1048576);
                        quotaUsed = Convert.ToString(pSite.Usage.Storage / 1048576);
                    }
                    SqlConnection myCon = new SqlConnection(request.ConnectionString);
                    myCon.Open();
                    // As with PieChartData, the whole table is cleared before this job's single
                    // row is inserted.
                    SqlCommand scEraseall = new SqlCommand("Delete from PieChartDataForQuota", myCon);
                    scEraseall.ExecuteNonQuery();
                    SqlCommand sqlCmd = new SqlCommand("insert into PieChartDataForQuota values(@existingQuota, @quotaSet, @quotaUsed, @webName, @jobId)", myCon);
                    sqlCmd.Parameters.AddWithValue("@existingQuota", ExistingQuota.ToString());
                    sqlCmd.Parameters.AddWithValue("@quotaSet", quotaSet);
                    sqlCmd.Parameters.AddWithValue("@quotaUsed", quotaUsed);
                    sqlCmd.Parameters.AddWithValue("@webName", (object)tmpWebName ?? string.Empty);
                    sqlCmd.Parameters.AddWithValue("@jobId", request.JobID);
                    sqlCmd.ExecuteNonQuery();
                    myCon.Close();

                }
                catch (Exception ex)
                {
                    ErrorLogHost.ErrorLogger.GetInstance().LogMessage("UsageDataCollectorManager", "GetWebApplicationSize", "For Quota", ex.Message);
                }

            }
            catch (Exception ex)
            {
            }
            finally
            {
                // The site collection opened by URL is disposed even when an earlier step throws.
                // The enumerated collections were disposed inside the loop.
                if (pSite != null)
                    pSite.Dispose();
            }
        }

        /// <summary>
        /// Counts the webs, lists, items, root-web users and groups of the site collection at
        /// request.Url. It then replaces the contents of SiteCollectionDetailsForTableData with one
        /// row for this job.
        /// </summary>
        void GetSiteCollectionDetails(ReportRequestManager request)
        {


            SPSite pSite = null;
            try
            {
                // to fetch webApplications relevant site collection
                pSite = new SPSite(request.Url);
                string tmpWebName = "";
                tmpWebName = pSite.RootWeb.Title;
                // AllWebs includes the root web, so a collection with two subsites gives 3.
                int subSiteCount = pSite.AllWebs.Count;
                int listCount = 0;
                int itemCount = 0;
                // Users and groups are counted on the root web only.
                int userCount = pSite.RootWeb.Users.Count;
                int groupCount = pSite.RootWeb.Groups.Count;
                string createdDateTime;
                string lastModifiedDateTime;
                // Both dates are stored as text in the sortable yyyy-MM-dd HH:mm:ss form.
                createdDateTime = pSite.RootWeb.Created.ToString("yyyy-MM-dd HH:mm:ss");
                lastModifiedDateTime = pSite.RootWeb.LastItemModifiedDate.ToString("yyyy-MM-dd HH:mm:ss");

                // get subsites, list and item count

                foreach (SPWeb subWeb in pSite.AllWebs)
                {
                    try
                    {
                        // The list count is added before the items are summed. If a list fails
                        // mid-loop, that web's lists are still counted but its item total is
                        // partial.
                        listCount = listCount + subWeb.Lists.Count;
                        foreach (SPList list in subWeb.Lists)
                        {
                            itemCount = itemCount + list.ItemCount;
                        }
                    }
                    catch (Exception ex)
                    {
                        ErrorLogHost.ErrorLogger.GetInstance().LogMessage("UsageDataCollectorManager", "GetSiteCollectionDetails", "web count", ex.Message);
                    }
                    finally
                    {
                        // Each web from AllWebs is disposed after use, whether or not counting
                        // succeeded.
                        subWeb.Dispose();
                    }
                }
                try
                {
                    SqlConnection myCon = new SqlConnection(request.ConnectionString);
                    myCon.Open();
                    // The whole table is cleared, so only the row inserted below remains
                    // afterwards.
                    SqlCommand scEraseall = new SqlCommand("Delete from SiteCollectionDetailsForTableData", myCon);
                    scEraseall.ExecuteNonQuery();
                    SqlCommand sqlCmd = new SqlCommand("insert into SiteCollectionDetailsForTableData values(@webName, @created, @lastModified, @subSiteCount, @listCount, @itemCount, @userCount, @groupCount, @jobId)", myCon);
                    sqlCmd.Parameters.AddWithValue("@webName", (object)tmpWebName ?? string.Empty);
                    sqlCmd.Parameters.AddWithValue("@created", createdDateTime);
                    sqlCmd.Parameters.AddWithValue("@lastModified", lastModifiedDateTime);
                    sqlCmd.Parameters.AddWithValue("@subSiteCount", subSiteCount);
                    sqlCmd.Parameters.AddWithValue("@listCount", listCount);
                    sqlCmd.Parameters.AddWithValue("@itemCount", itemCount);
                    sqlCmd.Parameters.AddWithValue("@userCount", userCount);
                    sqlCmd.Parameters.AddWithValue("@groupCount", groupCount);
                    sqlCmd.Parameters.AddWithValue("@jobId", request.JobID);
                    sqlCmd.ExecuteNonQuery();
                    myCon.Close();
                }
                catch (Exception ex)
                {
                    ErrorLogHost.ErrorLogger.GetInstance().LogMessage("UsageDataCollectorManager", "GetSiteCollectionDetails", "sql query", ex.Message);
                }


            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.GetInstance().LogMessage("UsageDataCollectorManager", "GetSiteCollectionDetails", ex.Message);
            }
            finally
            {
                // Disposes the site collection opened by URL on every path, including failures.
                if (pSite != null)
                    pSite.Dispose();
            }
        }
        #endregion
    }
}
