/*
 * Holds two report collectors that open the site and web at the request URL and write XML through
 * MessageWriter. StaleListsDataCollector writes, for each web in scope, a WebInfo element with one
 * ListInfo per list, giving its URL, title, size in megabytes, author and last item modification
 * date. StaleSitesDataCollector first lists every web of every site collection in the web
 * application under AllWebUrls. It then writes a NeededWebUrl entry for each web in scope,
 * reopening each by absolute URL to read its title, size, author and dates. Both log errors, and
 * always flush, close and rewind the message stream before returning true.
 */
using System;
using System.Collections.Generic;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using AgentCore;
using DataCollection;
using Progress;

namespace DataCollectors
{
    #region Class definition
    internal class StaleListsDataCollector : DataCollectorBase
    {
        /// <summary>
        /// Supplies the URL zone of the request URL and each list's storage size.
        /// </summary>
        StorageInspector storageInspector;
        private ReportRequestManager _mgrsettings;

        internal StaleListsDataCollector(ReportRequestManager manager) : base("StaleSites", manager)
        {
            storageInspector = new StorageInspector();
            _mgrsettings = manager;
        }

        protected override bool OnCollect()
        {
            SPWeb web = null;
            SPSite site = null;
            int scope = 0;
            string absoluteUri = "";
            try
            {
                site = new SPSite(_mgrsettings.ReportUrl);
                web = site.OpenWeb();
                scope = _mgrsettings.ReportScope;
                string url = System.Web.HttpUtility.UrlDecode(_mgrsettings.ReportUrl);
                SPUrlZone urlZone = storageInspector.GetUrlZone(_mgrsettings.ReportUrl);
                absoluteUri = SPWebApplication.Lookup(new Uri(url)).GetResponseUri(urlZone).OriginalString;
                MessageWriter.WriteStartElement("Data");
                XmlWriterExtensions.WriteElement(MessageWriter, "Scope", "Stale Lists");
                XmlWriterExtensions.WriteElement(MessageWriter, "ReportName", _mgrsettings.RequestReportName);
                // Scope 1 writes only this web. Scope 2 adds its direct child webs visible to the
                // current user. Other values leave Data with only Scope and ReportName.
                if (scope == 1)
                {
                    EnumerateLists(web);
                }
                else if (scope == 2)
                {
                    EnumerateSites(web);
                }
                MessageWriter.WriteEndElement();
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.Current().WriteEntry("StaleListsDataCollector", "OnCollect", new string[] { ex.Message });
            }
            finally
            {
                // Flushes and closes the writer even after an error, and rewinds the stream so it
                // is read from its start.
                MessageWriter.Flush();
                MessageWriter.Close();
                Streams.MessageStream.Position = 0;
                if (web != null) web.Dispose();
                if (site != null) site.Dispose();
            }
            return true;
        }

        /// <summary>
        /// The catch wraps the whole web, so an exception on one list skips the rest of that web's
        /// lists and is logged with the web URL.
        /// </summary>
        private void EnumerateLists(SPWeb oWeb)
        {
            double size = 0.0;
            try
            {
                MessageWriter.WriteStartElement("WebInfo");
                XmlWriterExtensions.WriteElement(MessageWriter, "WebUrl", oWeb.Url);
                XmlWriterExtensions.WriteElement(MessageWriter, "WebTitle", oWeb.Title);
                foreach (SPList list in oWeb.Lists)
                {
                    MessageWriter.WriteStartElement("ListInfo");
                    XmlWriterExtensions.WriteElement(MessageWriter, "Url", list.RootFolder.ServerRelativeUrl);
                    XmlWriterExtensions.WriteElement(MessageWriter, "Name", list.Title);
                    size = storageInspector.GetListStorage(oWeb, list);
                    // Converts storage to megabytes rounded to three decimals. For example,
                    // 3145728 gives 3 and 2621440 gives 2.5.
                    size = double.Parse(string.Format(Math.Round((size / (1024 * 1024.0)), 3).ToString(), "#.000"));
                    XmlWriterExtensions.WriteElement(MessageWriter, "Size", size);
                    XmlWriterExtensions.WriteElement(MessageWriter, "CreatedBy", list.Author.Name);
                    XmlWriterExtensions.WriteElement(MessageWriter, "LastModifiedDate", list.LastItemModifiedDate);
                    MessageWriter.WriteEndElement();
                }
                MessageWriter.WriteEndElement();
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.Current().WriteEntry("StaleListsDataCollector", "EnumerateLists", new string[] { oWeb.Url, ex.Message });
            }
        }

        /// <summary>
        /// Each subweb from GetSubwebsForCurrentUser is disposed once its lists are written.
        /// </summary>
        private void EnumerateSites(SPWeb oWeb)
        {
            try
            {
                EnumerateLists(oWeb);
                foreach (SPWeb web in oWeb.GetSubwebsForCurrentUser())
                {
                    EnumerateLists(web);
                    web.Dispose();
                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.Current().WriteEntry("StaleListsDataCollector", "EnumerateSites", new string[] { oWeb.Url, ex.Message });
            }
        }
    }
    #endregion

    #region Class definition
    internal class StaleSitesDataCollector : DataCollectorBase
    {
        StorageInspector storageInspector;
        private ReportRequestManager _mgrsettings;

        internal StaleSitesDataCollector(ReportRequestManager manager) : base("StaleSites", manager)
        {
            storageInspector = new StorageInspector();
            _mgrsettings = manager;
        }

        protected override bool OnCollect()
        {
            SPWeb web = null;
            SPSite site = null;
            int scope = 0;
            string absoluteUri = "";
            string url;
            List<string> lstWebs = new List<string>();
            try
            {
                site = new SPSite(_mgrsettings.ReportUrl);
                web = site.OpenWeb();
                // Scopes 2 and 3 both select the web plus its direct subwebs visible to the
                // current user. Any other value selects only the web itself.
                scope = Convert.ToInt16(_mgrsettings.ReportScope);
                url = System.Web.HttpUtility.UrlDecode(_mgrsettings.ReportUrl);
                SPUrlZone urlZone = storageInspector.GetUrlZone(_mgrsettings.ReportUrl);
                SPWebApplication wa = SPWebApplication.Lookup(new Uri(url));
                absoluteUri = wa.GetResponseUri(urlZone).OriginalString;
                if (scope == 2)
                {
                    lstWebs = EnumerateSites(web);
                }
                else if (scope == 3)
                {
                    lstWebs = EnumerateSites(web);
                }
                else
                {
                    lstWebs.Add(web.ServerRelativeUrl);
                }
                MessageWriter.WriteStartElement("Data");
                XmlWriterExtensions.WriteElement(MessageWriter, "Scope", "Stale Sites");
                XmlWriterExtensions.WriteElement(MessageWriter, "ReportName", _mgrsettings.RequestReportName);
                XmlWriterExtensions.WriteElement(MessageWriter, "WebUrl", web.Url);
                XmlWriterExtensions.WriteElement(MessageWriter, "WebTitle", web.Title);
                MessageWriter.WriteStartElement("AllWebUrls");
                // AllWebUrls covers every site collection of the web application, not only the
                // webs selected by scope, and is written before NeededWebUrls.
                GetAllSitesRelativeUrl(wa);
                MessageWriter.WriteEndElement();
                MessageWriter.WriteStartElement("NeededWebUrls");
                foreach (string subweb in lstWebs)
                {
                    MessageWriter.WriteStartElement("NeededWebUrl");
                    XmlWriterExtensions.WriteElement(MessageWriter, "RelativeWebUrl", subweb);
                    // The absolute URL appends the server-relative URL to the web application's
                    // response URI for the request URL's zone.
                    XmlWriterExtensions.WriteElement(MessageWriter, "WebUrl", absoluteUri + subweb);
                    // Writes into the NeededWebUrl element still open here. If it fails, the entry
                    // keeps only RelativeWebUrl and WebUrl.
                    GetWebInfo(absoluteUri + subweb, wa);
                    MessageWriter.WriteEndElement();
                }
                MessageWriter.WriteEndElement();
                MessageWriter.WriteEndElement();
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.Current().WriteEntry("StaleSitesDataCollector", "OnCollect", new string[] { ex.Message });
            }
            finally
            {
                MessageWriter.Flush();
                MessageWriter.Close();
                Streams.MessageStream.Position = 0;
                if (web != null) web.Dispose();
                if (site != null) site.Dispose();
            }
            return true;
        }

        /// <summary>
        /// Opens a separate site and web for the absolute URL; both are disposed by the using
        /// blocks. The size is rounded to three decimal megabytes, for example 5767168 gives 5.5.
        /// </summary>
        private void GetWebInfo(string siteUrl, SPWebApplication wa)
        {
            try
            {
                using (SPSite site = new SPSite(siteUrl))
                using (SPWeb web = site.OpenWeb())
                {
                DateTime dtCreatedDate = web.Created;
                DateTime dtLastModifiedDate = web.LastItemModifiedDate;
                double Size = storageInspector.GetWebSize(web, wa);
                Size = Math.Round(Size / (1024.0 * 1024.0), 3);
                XmlWriterExtensions.WriteElement(MessageWriter, "WebTitle", web.Title);
                XmlWriterExtensions.WriteElement(MessageWriter, "Size", Size);
                XmlWriterExtensions.WriteElement(MessageWriter, "WebCreatedBy", web.Author.Name);
                XmlWriterExtensions.WriteElement(MessageWriter, "WebCreatedDate", dtCreatedDate);
                XmlWriterExtensions.WriteElement(MessageWriter, "WebLastModifiedDate", dtLastModifiedDate);
                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.Current().WriteEntry("StaleSitesDataCollector", "GetWebInfo", new string[] { siteUrl, ex.Message });
            }
        }

        /// <summary>
        /// Returns server-relative URLs, the given web first and then its direct subwebs. Each
        /// subweb is disposed once its URL is read. On an exception, the URLs gathered so far are
        /// returned.
        /// </summary>
        private List<string> EnumerateSites(SPWeb oWeb)
        {
            List<string> Webs = new List<string>();
            try
            {
                Webs.Add(oWeb.ServerRelativeUrl);
                foreach (SPWeb web in oWeb.GetSubwebsForCurrentUser())
                {
                    Webs.Add(web.ServerRelativeUrl);
                    web.Dispose();
                }
                return Webs;
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.Current().WriteEntry("StaleSitesDataCollector", "EnumerateSubSites", new string[] { ex.Message });
            }
            return Webs;
        }

        /// <summary>
        /// Each site collection is reopened by ID with the request URL's zone, so web.Url uses that
        /// zone's address. The inner catch lets the remaining site collections go on after one
        /// fails, while the outer catch covers failures reaching wa.Sites or the zone.
        /// </summary>
        private void GetAllSitesRelativeUrl(SPWebApplication wa)
        {
            try
            {
                SPSiteCollection siteCollection = wa.Sites;
                SPUrlZone urlZone = storageInspector.GetUrlZone(_mgrsettings.ReportUrl);
                foreach (SPSite site in siteCollection)
                {
                    // Disposes both the enumerated site and the reopened one when this site
                    // collection is done.
                    using (site)
                    using (SPSite siteCollectionItem = new SPSite(site.ID, urlZone))
                    {
                        SPWebCollection oWebCollection = siteCollectionItem.AllWebs;
                        try
                        {
                            foreach (SPWeb web in oWebCollection)
                            {
                                // Each web from AllWebs is disposed right after its AllWebUrl
                                // entry is written.
                                using (web)
                                {
                                    MessageWriter.WriteStartElement("AllWebUrl");
                                    XmlWriterExtensions.WriteElement(MessageWriter, "ServerRelativeUrl", web.ServerRelativeUrl);
                                    XmlWriterExtensions.WriteElement(MessageWriter, "Url", web.Url);
                                    MessageWriter.WriteEndElement();
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            ErrorLogHost.ErrorLogger.Current().WriteEntry("StaleSitesDataCollector", "GetAllSitesRelativeUrl", new string[] { "enum web", ex.Message });
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.Current().WriteEntry("StaleSitesDataCollector", "GetAllSitesRelativeUrl", new string[] { wa.Name, ex.Message });
            }
        }
    }
    #endregion
}
