/*
 * Gathers per-job web application data for the client and for the reporting database. OnCollect
 * resolves the web application and URL zone from WebApplicationUrl. It writes a Data element
 * scoped WebInstanceID that carries the zone's preferred IIS instance id, the agent account name
 * and an encrypted password, then closes the writer and passes the client message file to the
 * activity logger. Next, it fills the web URL data for ordinary reports, or computes storage
 * figures into two pie-chart tables for the Chart report. In both cases it ends by storing site
 * collection details. Each of those three tables is emptied before its single new row is inserted,
 * so only the latest job's row remains.
 */
using System;
using System.Linq;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using System.Data.SqlClient;
using Reporting;
using System.IO;
using BririVan.Models;
using ReportCollection;
using System.Net;

namespace Collectors
{
    internal sealed class WebInstanceCollector : CollectorBase
    {
        #region Constructor

        public WebInstanceCollector(ReportRequestManager manager)
            : base("WebInstanceCollector", manager)
        {
        }

        #endregion

        #region RedefinedFunction For OperationBase

        /// <summary>
        /// Always returns true, because every failure is logged instead of reported.
        /// </summary>
        protected override bool OnCollect()
        {
            long instanceID = 0;
            try
            {
                // The web application comes from WebApplicationUrl here, whereas GetSiteSizes
                // looks it up again from mProfile.Url.
                SPWebApplication webApp = SPWebApplication.Lookup(new Uri(mProfile.WebApplicationUrl));

                CommonFunctions cf = new CommonFunctions();
                SPUrlZone zone = CommonFunctions.FindUrlZone(mProfile.WebApplicationUrl);
                // The zone selects which IIS settings entry supplies the instance id. If the
                // lookup or the zone indexing throws, the outer catch skips everything below,
                // including the XML message.
                instanceID = webApp.IisSettings[zone].PreferredInstanceId;

                try
                {
                    XmlWriter2.WriteStartElement("Data");

                    XmlWriterHelper.WriteElement(XmlWriter2, "Scope", "WebInstanceID");
                    XmlWriterHelper.WriteElement(XmlWriter2, "ReportName", mProfile.CurrentReportName);
                    XmlWriterHelper.WriteElement(XmlWriter2, "JobID", mProfile.JobID);
                    XmlWriterHelper.WriteElement(XmlWriter2, "Url", mProfile.Url);
                    XmlWriterHelper.WriteElement(XmlWriter2, "InstanceID", instanceID);

                    try
                    {
                        // The settings file path is built under the machine-wide common
                        // application data folder, inside fixed subfolders.
                        string datapath = string.Format("{0}\\Pelvera\\{1}", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Dockit SharePoint Manager Service");
                        AgentSettings objAgentSettings = new AgentSettings();
                        objAgentSettings = XmlSerializationManager<AgentSettings>.Deserialize(datapath + @"\AgentSettings.xml");

                        // The stored credential is looked up by the user name read from the
                        // settings file, and then cast to NetworkCredential.
                        NetworkCredential netcradentials = (NetworkCredential)ProfileManagerBase.GetNetworkCredential(objAgentSettings.UserName);

                        string encryptedPassword = "";

                        try
                        {
                            // The password is encrypted, and that result, with a fixed suffix
                            // appended, is encrypted again. If the first call throws, the empty
                            // string is sent. If only the second throws, the singly encrypted
                            // value is sent.
                            encryptedPassword = Utility.Encrypt(netcradentials.Password);
                            encryptedPassword = Utility.Encrypt(encryptedPassword + "SPINSIGHT");
                        }
                        catch (Exception ex)
                        {
                        }

                        // UserName and Password are written only when the settings and credential
                        // steps succeed. If those steps fail, both elements are omitted but the
                        // Data element is still closed.
                        XmlWriterHelper.WriteElement(XmlWriter2, "UserName", objAgentSettings.UserName);
                        XmlWriterHelper.WriteElement(XmlWriter2, "Password", encryptedPassword);
                    }

                    catch (Exception ex)
                    {
                        ErrorLogHost.ErrorLogger.Instance().LogError("UsageDataCollectorManager", "OnCollect", ex.Message);
                    }
                    XmlWriter2.WriteEndElement();
                }
                catch (Exception ex)
                {
                    ErrorLogHost.ErrorLogger.Instance().LogError("UsageDataCollectorManager", "CreateXMLForClient()", ex.Message);
                }
                finally
                {
                    XmlWriter2.Flush();
                    XmlWriter2.Close();

                    MessageLog.MessageStream.Position = 0;
                    if (mProfile.objClientMessage != null)
                    {
                        string filename = mProfile.objClientMessage.WriteToMSMQMessageToFile();
                        mProfile.objClientMessage.Dispose();

                        // The stream is passed to the activity logger and is not closed in this
                        // method.
                        FileStream fs = new FileStream(filename, FileMode.Open);
                        if (activityLogger != null)
                        {
                            activityLogger.OnActivityLog(fs);
                        }
                    }
                }

                // Only the report named Chart computes site sizes. Every other report populates
                // web URLs into the database instead.
                if (mProfile.CurrentReportName != "Chart")
                {
                    CommonFunctions.PopulateWebUrlsIntoDatabase(webApp, mProfile);
                }
                else
                {

                    GetSiteSizes(mProfile);
                }

                // Runs for every report, after either branch. It is skipped only when an earlier
                // step throws out of this try block.
                GetSiteCollectionDetails(mProfile);
            }
            catch (Exception ex)
            { ErrorLogHost.ErrorLogger.Instance().LogError("UsageDataCollectorManager", "OnCollect", ex.Message); }
            return (true);
        }


        /// <summary>
        /// Sums storage over all site collections in the web application and compares it with the
        /// root site collection. It writes the result to PieChartData, and writes quota figures to
        /// PieChartDataForQuota.
        /// </summary>
        void GetSiteSizes(ReportRequestManager mProfile)
        {
            double actualSize = 0.0;
            double actualSizeInMB = 0;
            SPWebApplication webApp = SPWebApplication.Lookup(new Uri(mProfile.Url));
            SPSite objRootSite = null;
            try
            {
                string webname = webApp.Name;
                foreach (SPSite objSite in webApp.Sites)
                {
                    try
                    {
                        // A site collection whose usage read throws adds nothing to the total. The
                        // site collection is still disposed after this step.
                        actualSize = actualSize + objSite.Usage.Storage;
                    }
                    catch (Exception ex)
                    {
                        ErrorLogHost.ErrorLogger.Instance().LogError("UsageDataCollectorManager", "GetWebApplicationSize", "web", ex.Message);
                    }
                    objSite.Dispose();
                }
                // Converts bytes to megabytes (1024 × 1024). For example, 3,145,728 bytes gives
                // 3.0.
                actualSize = actualSize / 1048576.0;

                objRootSite = new SPSite(mProfile.Url);
                // Usage.Storage is a long, so this division truncates before the value is stored
                // as a double. For example, 1,572,864 bytes gives 1, not 1.5.
                actualSizeInMB = objRootSite.Usage.Storage / 1048576;

                string siteCollName = "";
                siteCollName = objRootSite.RootWeb.Title;
                // Overhead is everything outside the root site collection. For example, a total of
                // 10.5 MB with a root of 4 MB gives 6.5.
                double overHeadSize = actualSize - actualSizeInMB;

                try
                {
                    SqlConnection objSqlConnection = new SqlConnection(mProfile.ConnectionString);
                    objSqlConnection.Open();
                    // Deletes every row with no filter, so the insert below leaves exactly one row
                    // for the current job.
                    SqlCommand objCommand = new SqlCommand("Delete from PieChartData", objSqlConnection);
                    objCommand.ExecuteNonQuery();
                    objCommand = new SqlCommand("insert into PieChartData values(@WebName, @OverHeadSize, @ActualSize, @SiteCollName, @JobID)", objSqlConnection);
                    objCommand.Parameters.AddWithValue("@WebName", webname ?? string.Empty);
                    objCommand.Parameters.AddWithValue("@OverHeadSize", overHeadSize);
                    objCommand.Parameters.AddWithValue("@ActualSize", actualSizeInMB);
                    objCommand.Parameters.AddWithValue("@SiteCollName", siteCollName ?? string.Empty);
                    objCommand.Parameters.AddWithValue("@JobID", mProfile.JobID);
                    objCommand.ExecuteNonQuery();
                    objSqlConnection.Close();
                }
                catch (Exception ex)
                {
                    ErrorLogHost.ErrorLogger.Instance().LogError("UsageDataCollectorManager", "GetWebApplicationSize", ex.Message);
                }

                try
                {
                    bool Status = false;
                    string quotaname = webApp.DefaultQuotaTemplate;
                    // Only an empty string counts as no default quota. Any other value, null
                    // included, sets Status to true.
                    if (quotaname == "")
                        Status = false;
                    else
                        Status = true;

                    string quotaSize = "0";
                    string usageSize = "0";
                    if (Status)
                    {
                        // Quota maximum and usage are integer-divided to whole megabytes and
                        // stored as strings. When Status is false, both stay "0".
                        quotaSize = Convert.ToString(objRootSite.Quota.StorageMaximumLevel / 1048576);
                        usageSize = Convert.ToString(objRootSite.Usage.Storage / 1048576);
                    }

                    SqlConnection objSqlConnection = new SqlConnection(mProfile.ConnectionString);
                    objSqlConnection.Open();
                    SqlCommand objCommand = new SqlCommand("Delete from PieChartDataForQuota", objSqlConnection);
                    objCommand.ExecuteNonQuery();
                    objCommand = new SqlCommand("insert into PieChartDataForQuota values(@Status, @QuotaSize, @UsageSize, @SiteCollName, @JobID)", objSqlConnection);
                    // Status is stored as the text True or False.
                    objCommand.Parameters.AddWithValue("@Status", Status.ToString());
                    objCommand.Parameters.AddWithValue("@QuotaSize", quotaSize);
                    objCommand.Parameters.AddWithValue("@UsageSize", usageSize);
                    objCommand.Parameters.AddWithValue("@SiteCollName", siteCollName ?? string.Empty);
                    objCommand.Parameters.AddWithValue("@JobID", mProfile.JobID);
                    objCommand.ExecuteNonQuery();
                    objSqlConnection.Close();
                }
                catch (Exception ex)
                {
                    ErrorLogHost.ErrorLogger.Instance().LogError("UsageDataCollectorManager", "GetWebApplicationSize", "For Quota", ex.Message);
                }

            }
            catch (Exception ex)
            {

            }
            finally
            {
                // Only the root site collection is disposed here, because the enumerated site
                // collections are disposed inside the loop.
                if (objRootSite != null)
                    objRootSite.Dispose();
            }
        }

        /// <summary>
        /// Counts subsites, lists, items, users and groups for the site collection at mProfile.Url.
        /// It stores them, with the root web's title and dates, as the single row of
        /// SiteCollectionDetailsForTableData.
        /// </summary>
        void GetSiteCollectionDetails(ReportRequestManager mProfile)
        {
            SPSite objSite = null;
            try
            {
                objSite = new SPSite(mProfile.Url);
                string siteCollName = "";
                siteCollName = objSite.RootWeb.Title;
                int subsitescount = objSite.AllWebs.Count;
                int listcount = 0;
                int itemcount = 0;

                int userscount = objSite.RootWeb.Users.Count;
                int groupscount = objSite.RootWeb.Groups.Count;

                // Both dates use a 24-hour, year-first format, so the text values sort in date
                // order.
                string createdOn = objSite.RootWeb.Created.ToString("yyyy-MM-dd HH:mm:ss");
                string modifiedOn = objSite.RootWeb.LastItemModifiedDate.ToString("yyyy-MM-dd HH:mm:ss"); ;
                foreach (SPWeb objTempWeb in objSite.AllWebs)
                {
                    try
                    {
                        // Lists and item counts are summed across every web. If a web throws
                        // partway, the counts added before the throw are kept and the loop
                        // continues.
                        listcount = listcount + objTempWeb.Lists.Count;
                        foreach (SPList objList in objTempWeb.Lists)
                        {
                            itemcount = itemcount + objList.ItemCount;
                        }
                    }
                    catch (Exception ex)
                    {
                        ErrorLogHost.ErrorLogger.Instance().LogError("UsageDataCollectorManager", "GetSiteCollectionDetails", "web count", ex.Message);
                    }
                    // Each web from AllWebs is disposed after it has been counted, whether or not
                    // counting succeeded.
                    objTempWeb.Dispose();
                }

                try
                {
                    SqlConnection objSqlConnection = new SqlConnection(mProfile.ConnectionString);
                    objSqlConnection.Open();
                    // As with the pie-chart tables, all rows are deleted before the single row for
                    // this job is inserted.
                    SqlCommand objCommand = new SqlCommand("Delete from SiteCollectionDetailsForTableData", objSqlConnection);
                    objCommand.ExecuteNonQuery();
                    objCommand = new SqlCommand("insert into SiteCollectionDetailsForTableData values(@SiteCollName, @CreatedOn, @ModifiedOn, @SubSitesCount, @ListCount, @ItemCount, @UsersCount, @GroupsCount, @JobID)", objSqlConnection);
                    objCommand.Parameters.AddWithValue("@SiteCollName", siteCollName ?? string.Empty);
                    objCommand.Parameters.AddWithValue("@CreatedOn", createdOn);
                    objCommand.Parameters.AddWithValue("@ModifiedOn", modifiedOn);
                    objCommand.Parameters.AddWithValue("@SubSitesCount", subsitescount);
                    objCommand.Parameters.AddWithValue("@ListCount", listcount);
                    objCommand.Parameters.AddWithValue("@ItemCount", itemcount);
                    objCommand.Parameters.AddWithValue("@UsersCount", userscount);
                    objCommand.Parameters.AddWithValue("@GroupsCount", groupscount);
                    objCommand.Parameters.AddWithValue("@JobID", mProfile.JobID);
                    objCommand.ExecuteNonQuery();
                    objSqlConnection.Close();
                }
                catch (Exception ex)
                {
                    ErrorLogHost.ErrorLogger.Instance().LogError("UsageDataCollectorManager", "GetSiteCollectionDetails", "sql query", ex.Message);
                }

            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.Instance().LogError("UsageDataCollectorManager", "GetSiteCollectionDetails", ex.Message);
            }
            finally
            {
                // The site collection is disposed even when counting or the database write fails.
                if (objSite != null)
                    objSite.Dispose();
            }
        }

        #endregion
    }
}
