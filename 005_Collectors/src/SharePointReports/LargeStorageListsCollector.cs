/*
 * Lists the SharePoint lists in a web, optionally with its subsites, and reports each list's
 * location, title, storage size, item count, author and last-modified date as XML. OnCollect opens
 * the site from the configured URL and writes the Data header into the inherited message writer.
 * Depending on SiteScope, it then calls the single-web routine or the web-plus-subsites routine;
 * both write WebInfo and ListInfo elements into that same writer. The finally block closes the
 * writer, rewinds the message stream and disposes the SharePoint objects whether or not collection
 * succeeded.
 */
using System;
using Microsoft.Win32;
using System.Security.Principal;

using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint;
using Infrastructure;

using SharePointObjects = Microsoft.SharePoint;

namespace SharePointReports
{
    /// <summary>
    /// BL level data collector implementation.
    /// </summary>
    internal partial class LargeStorageListsCollector : Collectors.DataCollectorBase
    {
        #region **---CONSTRUCTOR---**

        internal LargeStorageListsCollector(CollectorSettings manager)
            : base("LargeStorageListsDataCollector", manager)
        {
            // The helper created here is shared by OnCollect for zone resolution and by
            // LSLsInCurrentWeb for list storage sizes.
            urlZoneHelper = new f.UrlZoneHelper();
            ReportingManager = manager;
        }

        #endregion

        #region postImplementation

        protected override bool OnCollect()
        {
            SPSite site = null;
            SPWeb rootWeb = null;
            try
            {
                // This SPSite and this SPWeb are disposed in the finally block.
                site = new SPSite(ReportingManager.SiteUrl);
                rootWeb = site.OpenWeb();
                // A SiteScope of 1 lists only this web and 2 adds its subsites; any other value
                // writes a Data element with no WebInfo inside it.
                int selectChildWebs = ReportingManager.SiteScope;

                string url = System.Web.HttpUtility.UrlDecode(ReportingManager.SiteUrl);
                SPUrlZone urlZone = urlZoneHelper.GetUrlZone(ReportingManager.SiteUrl);

                // The web application is looked up from the URL-decoded address, while the zone
                // above is resolved from the URL as configured.
                WebApp = SPWebApplication.Lookup(new Uri(url));
                string AAM = WebApp.GetResponseUri(urlZone).OriginalString;

                XmlMessageWriter.WriteStartElement("Data");
                XmlElementWriter.WriteElement<string>(XmlMessageWriter, "Scope", "Large Storage Lists");
                XmlElementWriter.WriteElement<string>(XmlMessageWriter, "ReportName", ReportingManager.ReportName);

                if (selectChildWebs == 1)
                {
                    LSLsInCurrentWeb(rootWeb);
                }
                else if (selectChildWebs == 2)
                {
                    LSLsInCurrentWebAndSubWebs(rootWeb);
                }

                XmlMessageWriter.WriteEndElement();
            }
            catch (Exception ex)
            {
                DiagnosticsHost.ErrorLogHost.GetLogger().LogMessage("LargeStorageListsDataCollector", "OnCollect", ex.Message);
            }
            finally
            {
                XmlMessageWriter.Flush();
                XmlMessageWriter.Close();

                Message.MessageStream.Position = 0;

                if (rootWeb != null) rootWeb.Dispose();
                if (site != null) site.Dispose();
            }

            return true;
        }

        /// <summary>
        /// Writes one WebInfo element with a ListInfo child per list. A failure on any list stops
        /// the loop for this web and is logged with the web's URL, while the caller goes on to the
        /// next web.
        /// </summary>
        private void LSLsInCurrentWeb(SPWeb web)
        {
            try
            {
                XmlMessageWriter.WriteStartElement("WebInfo");
                XmlElementWriter.WriteElement<string>(XmlMessageWriter, "WebUrl", web.Url);
                XmlElementWriter.WriteElement<string>(XmlMessageWriter, "WebTitle", web.Title);

                foreach (SPList list in web.Lists)
                {
                    XmlMessageWriter.WriteStartElement("ListInfo");
                    XmlElementWriter.WriteElement<string>(XmlMessageWriter, "Url", list.RootFolder.ServerRelativeUrl);
                    XmlElementWriter.WriteElement<string>(XmlMessageWriter, "Name", list.Title);
                    double size = urlZoneHelper.GetListStorage(web, list);
                    // Divides the storage value by 1,048,576 (2^20) and rounds it to three
                    // decimals; for example, 1,600,000 gives 1.52587890625, which is written as
                    // 1.526.
                    size = double.Parse(string.Format((Math.Round(size / 1048576, 3)).ToString(), "#.000"));
                    XmlElementWriter.WriteElement<double>(XmlMessageWriter, "Size", size);
                    XmlElementWriter.WriteElement<int>(XmlMessageWriter, "ListItemsCount", list.ItemCount);
                    XmlElementWriter.WriteElement<string>(XmlMessageWriter, "CreatedBy", list.Author.Name);
                    XmlElementWriter.WriteElement<DateTime>(XmlMessageWriter, "LastModifiedDate", list.LastItemModifiedDate);
                    XmlMessageWriter.WriteEndElement();
                }
                XmlMessageWriter.WriteEndElement();
            }
            catch (Exception ex)
            {
                DiagnosticsHost.ErrorLogHost.GetLogger().LogMessage("LargeStorageListsDataCollector", "EnumerateLists", web.Url, ex.Message);
            }
        }

        /// <summary>
        /// A failure inside LSLsInCurrentWeb is caught there and does not end the subsite loop;
        /// only a failure while getting or enumerating the subsites reaches this catch, and it
        /// stops the remaining subsites.
        /// </summary>
        private void LSLsInCurrentWebAndSubWebs(SPWeb web)
        {
            try
            {
                LSLsInCurrentWeb(web);

                // Only subsites the current user can see are included, and only one level deep;
                // each subsite returned is disposed after it is listed.
                foreach (SPWeb swb in web.GetSubwebsForCurrentUser())
                {
                    try
                    {
                        LSLsInCurrentWeb(swb);
                    }
                    finally
                    {
                        swb.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                DiagnosticsHost.ErrorLogHost.GetLogger().LogMessage("LargeStorageListsDataCollector", "EnumerateSites", web.Url, ex.Message);
            }
        }
        #endregion
    }
}
