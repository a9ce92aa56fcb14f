/*
 * Builds one XML message describing the local SharePoint farm. OnCollect writes a Data element
 * with request details and license type, then a Farm element holding farm properties followed by a
 * WebApplications list. AddWebApplicationProperties emits the Central Administration application
 * first and then each content web application, and hands each one's sites to AddSiteCollections.
 * AddSiteCollections calls AddWebs, which lists every web of a site as flat Web entries. All of
 * these write to the shared MessageWriter and must be called in this nesting order so that start
 * and end elements pair up. After the XML is finished, OnCollect sets up an activity log, runs the
 * IIS settings collection and rewinds the message stream for the reader.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using BririVan.Core;
using AgentCore;
using ErrorLogger = ErrorLogHost.ErrorLogger;

namespace DataCollection
{
    partial class ProvisionDataCollector : DataCollectorBase
    {
        /// <summary>
        /// Delegate exposed through BroadcastMessage; it is null until something assigns it.
        /// </summary>
        private Action<AgentStreams> _sendLogPerClient;
        /// <summary>
        /// Request settings the collector reads: scope, server name, port, farm type, site URL and
        /// job id. It also owns the report log writer and status writer that CollectIISSettings
        /// creates.
        /// </summary>
        private ReportRequestManager _manager;
        protected internal ReportRequestManager Manager
        {
            get { return _manager; }
        }

        /// <summary>
        /// Fixed answer of false; it does not consult the farm, whose own CanRenameOnRestore value
        /// AddFarm writes into the message.
        /// </summary>
        public bool CanRenameOnRestore
        {
            get { return false; }
        }

        /// <summary>
        /// Fixed null; no server id is computed by this collector.
        /// </summary>
        public string EncodedServerId
        {
            get { return null; }
        }

        /// <summary>
        /// Fixed null; no compatibility level is read from the farm here.
        /// </summary>
        public string CompatibilityLevel
        {
            get { return null; }
        }

        /// <summary>
        /// Passes the collector name and manager to the base class and also keeps the manager in
        /// _manager, so OnCollect and the helpers can read request fields from it.
        /// </summary>
        internal ProvisionDataCollector(ReportRequestManager manager)
            : base("ProvisionDataCollector", manager)
        {
            _manager = manager;
        }

     /// <summary>
     /// Returns true once the message body and the IIS step have run without an exception escaping
     /// the outer try. The values returned by AddFarm and AddWebApplicationProperties are replaced
     /// by that final assignment, so a partial farm listing can still report true.
     /// </summary>
     protected override bool OnCollect()
        {
            bool result = false;
            
            SPFarm farm = SPFarm.Local;

            try
            {
                // Opens the root Data element, which is closed right after Farm below; every write
                // in between has to keep its start and end elements paired.
                MessageWriter.WriteStartElement("Data");
                XmlWriterExtensions.WriteElement(MessageWriter, "Scope", _manager.ScopeValue);
                XmlWriterExtensions.WriteElement(MessageWriter, "ServerName", _manager.ServerName);
                XmlWriterExtensions.WriteElement(MessageWriter, "PortNo", _manager.PortNo);
                XmlWriterExtensions.WriteElement(MessageWriter, "FarmType", _manager.FarmType);

                try
                {
                    // A failing license check is logged and ignored so collection continues.
                    // LicenseType is still written from whatever value Product.EvalType holds
                    // after the check.
                    BririVan.Models.EvalChecker.CheckEval(false, false, null, false);
                }
                catch (Exception ex)
                {
                    ErrorLogger.GetLoggerInstance().WriteLog("ProvisionDataCollector", "OnCollect()", new string[] { "Check License", ex.Message });
                }
                XmlWriterExtensions.WriteElement(MessageWriter, "LicenseType", (int)BririVan.Models.Product.EvalType);
                XmlWriterExtensions.WriteElement(MessageWriter, "JobType", "Blank");

                MessageWriter.WriteStartElement("Farm");

                // ContentService is checked for null below; when it is null, the Farm element
                // holds only the farm properties and has no WebApplications list.
                SPWebService contentService = SPWebService.ContentService;

                // Writes the farm properties directly into the open Farm element, ahead of the web
                // application list.
                result = AddFarm(farm);

                if (contentService != null)
                {
                    SPWebApplicationCollection webApps = contentService.WebApplications;
                    result = AddWebApplicationProperties(webApps);
                }

                // Closes Farm, and the next call closes Data; both run only if nothing above
                // threw, because the finally block ends no elements.
                MessageWriter.WriteEndElement();

                MessageWriter.WriteEndElement();

                // IIS collection runs only after the XML body is complete, and its failures are
                // logged apart from the main catch, so an IIS problem does not turn the result
                // false.
                try
                {
                    CollectIISSettings();
                }
                catch (Exception ex)
                {
                    ErrorLogger.GetLoggerInstance().WriteLog("ProvisionDataCollector", "OnCollect-iis", new string[] { ex.Message });
                }

                result = true;
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLoggerInstance().WriteLog("ProvisionDataCollector", "OnCollect", new string[] { ex.Message });
            }
            finally
            {
                farm = null;
                // Flushing, closing and rewinding run even after an error, so whatever XML was
                // written reaches the stream and a reader starts at position 0.
                MessageWriter.Flush();
                MessageWriter.Close();
                Streams.MessageStream.Position = 0;
            }

            return result;
        }

        /// <summary>
        /// Create the activity log writer and collect the IIS settings.
        /// </summary>
        private void CollectIISSettings()
        {
            try
            {
                ProductDetails productDetails = new ProductDetails();
                Dictionary<string, string> logProperties = new Dictionary<string, string>();
                // The folder is the product log path plus \ActivityLog; for example, a LogFilePath
                // of D:\Logs gives D:\Logs\ActivityLog. It is created when missing so the log
                // writer has a folder to write into.
                string logFolder = string.Concat(productDetails.LogFilePath, "\\ActivityLog");
                if (!Directory.Exists(logFolder))
                {
                    Directory.CreateDirectory(logFolder);
                }
                logProperties.Add("SiteUrl", _manager.SiteUrl);
                logProperties.Add("JobId", _manager.JobID);
                // The report log writer and status writer are set up on the manager before the IIS
                // collector is built, because the collector is given that same manager.
                _manager.CreateReportLogWriter(logFolder, productDetails.ShortName, logProperties);
                _manager.InitializeStatusWriter();
                IISSettingsCollector iisCollector = new IISSettingsCollector(_manager);
                iisCollector.CollectData();
            }
            catch (Exception ex)
            {
                // Failures are logged under the label GetIISPathForThisAgent, so that is the entry
                // to search for when this step fails.
                ErrorLogger.GetLoggerInstance().WriteLog("ProvisionDataCollector", "GetIISPathForThisAgent", new string[] { ex.Message });
            }
        }

        /// <summary>
        /// Add Farm props.
        /// </summary>
        /// <param name="farm"></param>
        /// <returns></returns>
        private bool AddFarm(SPFarm farm)
        {
            bool result = false;

            try
            {
                // Properties are written one after another as leaf elements. If one getter throws,
                // the later ones are skipped and the error is logged, but earlier elements stay,
                // and no element is left open.
                XmlWriterExtensions.WriteElement(MessageWriter, "Name", farm.Name);
                XmlWriterExtensions.WriteElement(MessageWriter, "CanRenameOnRestore", farm.CanRenameOnRestore);
                XmlWriterExtensions.WriteElement(MessageWriter, "CanUpgrade", farm.CanUpgrade);
                XmlWriterExtensions.WriteElement(MessageWriter, "DisplayName", farm.DisplayName);
                XmlWriterExtensions.WriteElement(MessageWriter, "DiskSizeRequired", farm.DiskSizeRequired);
                XmlWriterExtensions.WriteElement(MessageWriter, "DaysBeforePasswordExpirationToSendEmail", farm.DaysBeforePasswordExpirationToSendEmail);
                XmlWriterExtensions.WriteElement(MessageWriter, "Id", farm.Id.ToString());
                XmlWriterExtensions.WriteElement(MessageWriter, "IsBackwardsCompatible", farm.IsBackwardsCompatible.ToString());
                XmlWriterExtensions.WriteElement(MessageWriter, "PersistedFileChunkSize", farm.PersistedFileChunkSize);
                XmlWriterExtensions.WriteElement(MessageWriter, "Status", farm.Status.ToString());
                XmlWriterExtensions.WriteElement(MessageWriter, "TypeName", farm.TypeName);
                XmlWriterExtensions.WriteElement(MessageWriter, "Version", farm.Version);
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLoggerInstance().WriteLog("ProvisionDataCollector", "OnCollect", new string[] { "Collect farm data", ex.Message });
            }
            finally
            {
                farm = null;
            }
            return result;
        }

        /// <summary>
        /// Add site collections
        /// </summary>
        /// <param name="xmlWriter"></param>
        /// <param name="siteCol"></param>
        /// <returns></returns>
        private bool AddSiteCollections(XmlWriter xmlWriter, SPSiteCollection siteCol)
        {
            // result becomes true once the loop finishes, even if single sites failed, because
            // each site's errors are caught and logged inside the loop.
            bool result = false;

            if (siteCol != null)
            {
                try
                {
                    if (xmlWriter != null)
                    {
                        xmlWriter.WriteStartElement("SiteCollections");
                        // Each SPSite from the enumeration is disposed in the finally below, after
                        // its data and webs are written.
                        foreach (SPSite site in siteCol)
                        {
                            if (site != null)
                            {
                                try
                                {
                                    xmlWriter.WriteStartElement("SiteCollection");

                                    XmlWriterExtensions.WriteElement(xmlWriter, "Url", site.Url);
                                    XmlWriterExtensions.WriteElement(xmlWriter, "Id", site.ID.ToString());

                                    // Title comes from the root web when there is one; otherwise
                                    // this SiteCollection has no Title element.
                                    if (site.RootWeb != null)
                                    {
                                        XmlWriterExtensions.WriteElement(xmlWriter, "Title", site.RootWeb.Title);
                                    }
                                    XmlWriterExtensions.WriteElement(xmlWriter, "WebApplicationId", site.WebApplication.Id);

                                    // Quota, usage and owner details sit in their own try, so a
                                    // failure there still lets AddWebs list the site's webs.
                                    // Elements written before the failure stay in the message.
                                    try
                                    {
                                        XmlWriterExtensions.WriteElement(xmlWriter, "SiteCollectionContentDB", site.ContentDatabase);
                                        XmlWriterExtensions.WriteElement(xmlWriter, "SiteCollectionQuota", site.Quota.StorageMaximumLevel);
                                        XmlWriterExtensions.WriteElement(xmlWriter, "SiteCollectionUsedQuota", site.Usage.Storage);
                                        XmlWriterExtensions.WriteElement(xmlWriter, "SiteCollectionPrimaryAdmin", site.Owner);
                                        // If Owner is null, reading Email throws a
                                        // NullReferenceException, which the catch below logs; the
                                        // webs are still listed.
                                        XmlWriterExtensions.WriteElement(xmlWriter, "SiteCollectionEmail", site.Owner.Email);


                                    }
                                    catch (Exception exx)
                                    {
                                        ErrorLogger.GetLoggerInstance().WriteLog("ProvisionDataCollector", "OnCollect", new string[] { "Collect Site collection data - New data", exx.Message });
                                    }
                                    result = AddWebs(xmlWriter, site);
                                }
                                catch (Exception ex)
                                {
                                    ErrorLogger.GetLoggerInstance().WriteLog("ProvisionDataCollector", "OnCollect", new string[] { "Collect Site collection data", ex.Message });
                                }
                                finally
                                {
                                    if (site != null)
                                    {
                                        site.Dispose();
                                    }
                                    // Closes the SiteCollection element even when the site failed
                                    // midway, so the next site starts at the right nesting level.
                                    xmlWriter.WriteEndElement();
                                }
                            }

                        }
                        result = true;
                    }
                }
                catch (Exception ex)
                {
                    ErrorLogger.GetLoggerInstance().WriteLog("ProvisionDataCollector", "OnCollect", new string[] { "Enumerating sites", ex.Message });
                }
                finally
                {
                    siteCol = null;
                    // Closes SiteCollections whether or not enumeration failed, matching the start
                    // element written above.
                    xmlWriter.WriteEndElement();
                }
            }
            return result;
        }


        /// <summary>
        /// Add Webs
        /// </summary>
        /// <param name="xmlWriter"></param>
        /// <param name="site"></param>
        /// <returns></returns>
        private bool AddWebs(XmlWriter xmlWriter, SPSite site)
        {
            bool result = false;

            try
            {
                // Opens a Webs element and writes the opened web as the first Web entry, then
                // appends all its descendants as sibling Web entries. For a root with subsite A
                // that has child A1, the output is Webs containing Web(root), Web(A), Web(A1).
                xmlWriter.WriteStartElement("Webs");

                // The using block disposes the opened web after its subwebs have been listed.
                using (SPWeb web = site.OpenWeb())
                {
                    xmlWriter.WriteStartElement("Web");

                    XmlWriterExtensions.WriteElement(xmlWriter, "Url", web.Url);
                    XmlWriterExtensions.WriteElement(xmlWriter, "Id", web.ID.ToString());
                    XmlWriterExtensions.WriteElement(xmlWriter, "Title", web.Title);
                    xmlWriter.WriteEndElement();

                    result = AddWebs(xmlWriter, web.Webs);
                }
                result = true;
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLoggerInstance().WriteLog("ProvisionDataCollector", "OnCollect", new string[] { "Enumerating web", ex.Message });
            }
            finally
            {
                // Webs is closed even if opening or enumerating failed, so the enclosing
                // SiteCollection stays balanced.
                xmlWriter.WriteEndElement();
            }
            return result;
        }

        /// <summary>
        /// Add Webs
        /// </summary>
        /// <param name="xmlWriter"></param>
        /// <param name="webCol"></param>
        /// <returns></returns>
        private bool AddWebs(XmlWriter xmlWriter, SPWebCollection webCol)
        {
            bool result = false;

            try
            {
                // Recursion is depth-first. Each web is written and closed before its children, so
                // the hierarchy shows only in the URLs, not in element nesting.
                foreach (SPWeb web in webCol)
                {
                    xmlWriter.WriteStartElement("Web");
                    XmlWriterExtensions.WriteElement(xmlWriter, "Url", web.Url);
                    XmlWriterExtensions.WriteElement(xmlWriter, "Id", web.ID.ToString());
                    XmlWriterExtensions.WriteElement(xmlWriter, "Title", web.Title);
                    xmlWriter.WriteEndElement();

                    // The count check stops the recursion at webs without children.
                    if (web.Webs.Count > 0)
                    {
                        result = AddWebs(xmlWriter, web.Webs);
                    }
                }
                result = true;
            }
            catch (Exception ex)
            {
                // An exception at any depth stops the remaining siblings at that level and is
                // logged here. The caller one level up gets false and carries on with its next
                // web.
                ErrorLogger.GetLoggerInstance().WriteLog("ProvisionDataCollector", "OnCollect", new string[] { "Enumerating web", ex.Message });
            }
            return result;
        }

        /// <summary>
        /// Add Web Application
        /// </summary>
        /// <param name="webApps"></param>
        /// <returns></returns>
        private bool AddWebApplicationProperties(SPWebApplicationCollection webApps)
        {
            bool result = false;
            if (webApps != null)
            {
                try
                {
                    MessageWriter.WriteStartElement("WebApplications");
                    // Central Administration is listed first as its own WebApplication element,
                    // with DisplayName used for Title. The content web applications below use Name
                    // instead.
                    SPAdministrationWebApplication adminWebApp = SPAdministrationWebApplication.Local;
                    MessageWriter.WriteStartElement("WebApplication");
                    XmlWriterExtensions.WriteElement(MessageWriter, "Title", adminWebApp.DisplayName);
                    XmlWriterExtensions.WriteElement(MessageWriter, "Id", adminWebApp.Id.ToString());
                    // Counts, upload size and quota are in a nested try, so a failure there still
                    // lets the site collections be listed.
                    try
                    {
                        //Grab total site collection
                        //Grab total content database
                        //Grab upload size
                        //Grab quota
                        XmlWriterExtensions.WriteElement(MessageWriter, "TotalSiteCollectionCount", adminWebApp.Sites.Count.ToString());
                        XmlWriterExtensions.WriteElement(MessageWriter, "TotalContentDBCount", adminWebApp.ContentDatabases.Count.ToString());
                        XmlWriterExtensions.WriteElement(MessageWriter, "MaximumUploadFileSize", adminWebApp.MaximumFileSize.ToString());

                        string quotaDefaltTemplate = adminWebApp.DefaultQuotaTemplate;
                        // Only an empty template name is replaced: an empty DefaultQuotaTemplate
                        // is written as No Quota, and any other value is written as it is.
                        if (quotaDefaltTemplate == "")
                            quotaDefaltTemplate = "No Quota";

                        XmlWriterExtensions.WriteElement(MessageWriter, "Quota", quotaDefaltTemplate);
                    }
                    catch (Exception ex)
                    {
                        ErrorLogger.GetLoggerInstance().WriteLog("ProvisionDataCollector", "OnCollect", new string[] { "Enumerating web applications - new data", ex.Message });
                    }
                    // Central Administration's sites are nested inside its WebApplication element
                    // before that element is closed.
                    SPSiteCollection siteCol = adminWebApp.Sites;
                    if (siteCol != null)
                    {
                        result = AddSiteCollections(MessageWriter, siteCol);
                    }
                    MessageWriter.WriteEndElement();

                    foreach (SPWebApplication webApp in webApps)
                    {
                        // Each content web application gets the same layout as the Central
                        // Administration entry: identity, counts, quota, then its site
                        // collections.
                        MessageWriter.WriteStartElement("WebApplication");
                        XmlWriterExtensions.WriteElement(MessageWriter, "Title", webApp.Name);
                        XmlWriterExtensions.WriteElement(MessageWriter, "Id", webApp.Id.ToString());
                        //Grab total site collection
                        //Grab total content database
                        //Grab upload size
                        //Grab quota
                        try
                        {
                            XmlWriterExtensions.WriteElement(MessageWriter, "TotalSiteCollectionCount", webApp.Sites.Count.ToString());
                            XmlWriterExtensions.WriteElement(MessageWriter, "TotalContentDBCount", webApp.ContentDatabases.Count.ToString());
                            XmlWriterExtensions.WriteElement(MessageWriter, "MaximumUploadFileSize", webApp.MaximumFileSize.ToString());

                            string quotaDefaltTemplate = webApp.DefaultQuotaTemplate;
                            if (quotaDefaltTemplate == "")
                                quotaDefaltTemplate = "No Quota";

                            XmlWriterExtensions.WriteElement(MessageWriter, "Quota", quotaDefaltTemplate);
                        }
                        catch (Exception ex)
                        {
                            ErrorLogger.GetLoggerInstance().WriteLog("ProvisionDataCollector", "OnCollect", new string[] { "Enumerating web applications - new data", ex.Message });
                        }
                        siteCol = webApp.Sites;
                        if (siteCol != null)
                        {
                            result = AddSiteCollections(MessageWriter, siteCol);
                        }
                        MessageWriter.WriteEndElement();
                    }
                    MessageWriter.WriteEndElement();
                    // The returned true reflects that the whole list was written; values returned
                    // by AddSiteCollections are overwritten.
                    result = true;
                }
                catch (Exception ex)
                {
                    ErrorLogger.GetLoggerInstance().WriteLog("ProvisionDataCollector", "OnCollect", new string[] { "Enumerating web applications", ex.Message });
                }
            }
            return result;
        }

        protected AgentStreams CreateMessage()
        {
            // Each call returns a new AgentStreams instance.
            return new AgentStreams();
        }

        protected XmlWriter CreateXmlWriter(AgentStreams broadcastMessage)
        {
            // The writer targets the given message's MessageStream and uses the base class
            // WriterSettings.
            return XmlWriter.Create(broadcastMessage.MessageStream, WriterSettings);
        }

        protected Action<AgentStreams> BroadcastMessage
        {
            get { return _sendLogPerClient; }
        }


    }
}
