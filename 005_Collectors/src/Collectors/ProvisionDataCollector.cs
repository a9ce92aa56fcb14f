/*
 * Walks the local SharePoint farm and writes an XML snapshot of it into the collector's message
 * stream. The snapshot holds the request details, a license type, the farm properties, and then
 * each web application with its site collections and the tree of webs under each one. OnCollect
 * opens the Data and Farm elements, and GetFarminfo writes the farm fields. GetWebApplications
 * calls GetSiteCollections, which calls the two GetWebs overloads, and these recurse into subwebs.
 * Every method writes through the same inherited XmlWriter2, so each start element must be matched
 * by an end element, on failure paths too, or the nesting of later elements shifts. After the Data
 * element is ended and before the writer is closed, an IIS settings collector runs against a new
 * report log writer.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Xml;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using ReportCollection;
using Reporting;

namespace Collectors
{
    class ProvisionDataCollector : CollectorBase
    {
        private SPServer _spserver;
        private SPFeatureDefinition _spFeatureDefinition;

        private Action<ReportMessage> _BroadcastMessage;

        /// <summary>
        /// Returns the request manager stored by the constructor. GetIISPathForThisAgent reads url
        /// and jobId through it and passes it on to IisSettingsCollector.
        /// </summary>
        protected internal ReportRequestManager Manager { get { return m_manager; } }

        public string CanRenameOnRestore { get { return _spserver.CacheHostApproachingThrottlingThresholdPercentage.ToString(); } }

        public string EncodedServerId { get { return _spserver.EncodedServerId.ToString(); } }

        public string CompatibilityLevel { get { return _spFeatureDefinition.CompatibilityLevel.ToString(); } }

        /// <summary>
        /// Passes the name and manager to the base class and also keeps the manager in m_manager,
        /// which OnCollect and the Manager property read.
        /// </summary>
        internal ProvisionDataCollector(ReportRequestManager manager)
            : base("ProvisionDataCollector", manager)
        {
            this.m_manager = manager;
        }

        /// <summary>
        /// Returns true once the outer try reaches its end. The results of GetFarminfo and
        /// GetWebApplications are overwritten there, so they do not decide the outcome. It returns
        /// false only when an exception escapes to the outer catch. The finally block flushes and
        /// closes XmlWriter2 and rewinds the message stream to position 0, on both paths, so a
        /// reader can read the XML from its start.
        /// </summary>
        protected override bool OnCollect()
        {
            bool returnValue = false;
            // The farm is fetched before the try so that the finally block can clear the reference
            // whether or not collection succeeded.
            SPFarm spFarm = SPFarm.Local;
            try
            {
                this.XmlWriter2.WriteStartElement("Data");
                
                // The request fields become the first children of Data, in the order Scope,
                // ServerName, PortNo, FarmType, and each comes straight from the manager.
                XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "Scope", this.m_manager.Scope);
                XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "ServerName", this.m_manager.ServerName);
                XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "PortNo", this.m_manager.PortNo);
                XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "FarmType", this.m_manager.FarmType);
                // The evaluation check has its own try. If it fails, only a "Check License" entry
                // is logged, and the LicenseType element below is still written.
                try
                {
                    BririVan.Models.EvalChecker.CheckEval(false, false, null, false);
                }
                catch (System.Exception ex)
                {
                    ErrorLogHost.ErrorLogger.GetInstance().WriteErrorLogFile("ProvisionDataCollector", "OnCollect()", new string[] { "Check License", ex.Message }); 
                }

                // The product's EvalType is written as its integer value, not as its name.
                XmlWriterHelper.WriteElement<int>(this.XmlWriter2, "LicenseType", (int)BririVan.Models.Product.EvalType);


                // JobType is always the literal "Blank" in this collector.
                XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "JobType", "Blank");

                this.XmlWriter2.WriteStartElement("Farm");

                // When ContentService is null, the web application step is skipped and the Farm
                // element holds only the farm fields.
                SPWebService serviceObject = SPWebService.ContentService;

                // The farm fields are written directly under Farm, before any WebApplications
                // child, so GetFarminfo must run first to keep that order.
                returnValue = this.GetFarminfo(spFarm);

                if (serviceObject != null)
                {
                    SPWebApplicationCollection webApplications = serviceObject.WebApplications;
                    // This result replaces the one from GetFarminfo.
                    returnValue = this.GetWebApplications(webApplications);
                    
                }

                // The first call ends Farm and the second ends Data. If an exception jumps to the
                // catch before these calls, they are skipped.
                this.XmlWriter2.WriteEndElement();
                this.XmlWriter2.WriteEndElement();

                try
                {
                    // IIS collection has its own try so that a failure there is logged as
                    // "OnCollect-iis" and the provision XML already written is kept.
                    GetIISPathForThisAgent();
                }
                catch (System.Exception exp)
                {
                    ErrorLogHost.ErrorLogger.GetInstance().WriteErrorLogFile("ProvisionDataCollector", "OnCollect-iis", new string[] { exp.Message }); 
                }

                returnValue = true;
            }
            catch (Exception exception)
            {
                ErrorLogHost.ErrorLogger.GetInstance().WriteErrorLogFile("ProvisionDataCollector", "OnCollect", new string[] { exception.Message }); 
            }
            finally
            {
                spFarm = null;
                this.XmlWriter2.Flush();
                this.XmlWriter2.Close();
                this.MessageLog.MessageStream.Position = 0L;
            }
            return returnValue;
        }        

        /// <summary>
        /// Makes sure an ActivityLog folder exists under the product's log path. It then creates
        /// the manager's report log writer there, initializes the status writer and runs
        /// IisSettingsCollector on the same manager, in that order. Every failure inside is logged
        /// under GetIISPathForThisAgent and not rethrown.
        /// </summary>
        private void GetIISPathForThisAgent()
        {
            try
            {
                BririVan.Core.ProductDetails product = new BririVan.Core.ProductDetails();

                Dictionary<string, string> reportParameters = new Dictionary<string, string>();
                // For example, a LogFilePath of C:\Logs gives C:\Logs\ActivityLog.
                string portalActivityFolderPath = product.LogFilePath + "\\ActivityLog";
                if (!System.IO.Directory.Exists(portalActivityFolderPath))
                {
                    System.IO.Directory.CreateDirectory(portalActivityFolderPath);
                }
                // The two keys are distinct, so Add cannot hit a duplicate-key exception here.
                reportParameters.Add("SiteUrl", this.Manager.url);
                reportParameters.Add("JobId", this.Manager.jobId);

                // The log writer is created before InitializeStatusWriter and before the IIS
                // collector runs, all on the same manager.
                this.Manager.CreateReportLogWriter(portalActivityFolderPath, product.ShortName, reportParameters);

                this.Manager.InitializeStatusWriter();

                IisSettingsCollector iiswscollector = new IisSettingsCollector(Manager);
                iiswscollector.CollectData();
            }
            catch (System.Exception exp)
            {
                ErrorLogHost.ErrorLogger.GetInstance().WriteErrorLogFile("ProvisionDataCollector", "GetIISPathForThisAgent", new string[] { exp.Message }); 
            }
        }

        /// <summary>
        /// Writes the farm properties as flat elements under whichever element is open, which in
        /// OnCollect is Farm. If reading a property throws, the remaining fields are skipped and
        /// the error is logged as "Collect farm data". The elements already written stay in the
        /// output.
        /// </summary>
        private bool GetFarminfo(SPFarm arg)
        {
            bool returnValue = false;
            try
            {
                SPFarm farm = arg;

                XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "Name", farm.Name);
                XmlWriterHelper.WriteElement<bool>(this.XmlWriter2, "CanRenameOnRestore", farm.CanRenameOnRestore);
                XmlWriterHelper.WriteElement<bool>(this.XmlWriter2, "CanUpgrade", farm.CanUpgrade);
                XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "DisplayName", farm.DisplayName);
                XmlWriterHelper.WriteElement<ulong>(this.XmlWriter2, "DiskSizeRequired", farm.DiskSizeRequired);
                XmlWriterHelper.WriteElement<int>(this.XmlWriter2, "DaysBeforePasswordExpirationToSendEmail", farm.DaysBeforePasswordExpirationToSendEmail);
                // Id, IsBackwardsCompatible and Status are converted with ToString. The other
                // fields go through the helper's typed overloads.
                XmlWriterHelper.WriteElement<string>(this.XmlWriter2,"Id" ,farm.Id.ToString());
                XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "IsBackwardsCompatible", farm.IsBackwardsCompatible.ToString());
                        
                XmlWriterHelper.WriteElement<int>(this.XmlWriter2, "PersistedFileChunkSize", farm.PersistedFileChunkSize);                
                XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "Status", farm.Status.ToString());

                XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "TypeName", farm.TypeName);
                XmlWriterHelper.WriteElement<long>(this.XmlWriter2, "Version", farm.Version);
            }
            catch(Exception exception)
            {
                ErrorLogHost.ErrorLogger.GetInstance().WriteErrorLogFile("ProvisionDataCollector", "OnCollect", new string[] { "Collect farm data", exception.Message }); 
            }
            finally
            {
                arg = null;
            }
            return returnValue;
        }

        /// <summary>
        /// Writes a WebApplications element. Its first WebApplication is the local central
        /// administration application, followed by one WebApplication for each entry in the
        /// collection. For each one, the Title, Id, site and content database counts, maximum
        /// upload size and quota are written inside an inner try, so a failure only drops those
        /// fields. The application's site collections follow. Returns false for a null collection
        /// or when an exception reaches the outer catch, and true otherwise.
        /// </summary>
        private bool GetWebApplications(SPWebApplicationCollection webApplicationCollection)
        {
            bool returnValue = false;
            if (webApplicationCollection != null)
            {
                try
                {
                    this.XmlWriter2.WriteStartElement("WebApplications");
                    // The central administration application is written whether or not it also
                    // appears in the collection.
                    SPAdministrationWebApplication adminWebApp = SPAdministrationWebApplication.Local;
                        
                    this.XmlWriter2.WriteStartElement("WebApplication");
                    // The central administration entry uses DisplayName as its title, while the
                    // loop below uses Name.
                    XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "Title", adminWebApp.DisplayName);
                    XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "Id", adminWebApp.Id.ToString());
                    
                    try
                    {
                        XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "TotalSiteCollectionCount", adminWebApp.Sites.Count.ToString());
                        XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "TotalContentDBCount", adminWebApp.ContentDatabases.Count.ToString());
                        XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "MaximumUploadFileSize", adminWebApp.MaximumFileSize.ToString());
                        string quota = adminWebApp.DefaultQuotaTemplate;
                        // An empty quota template name becomes "No Quota". A null value is not
                        // caught by this check and is passed on as is.
                        if (quota == "")
                            quota = "No Quota";
                        XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "Quota", quota);
                    }
                    catch (Exception exception)
                    {
                        ErrorLogHost.ErrorLogger.GetInstance().WriteErrorLogFile("ProvisionDataCollector", "OnCollect", new string[] { "Enumerating web applications - new data", exception.Message });                         
                    }
                    // The site list is read again after the inner try, so SiteCollections is still
                    // written when the counts above failed.
                    SPSiteCollection spSiteCollection = adminWebApp.Sites;
                    if (spSiteCollection != null)
                    {
                        returnValue = this.GetSiteCollections(this.XmlWriter2, spSiteCollection);
                    }
                    // Ends the central administration WebApplication before the loop opens
                    // elements for the others.
                    this.XmlWriter2.WriteEndElement();
                    // Each entry is cast to SPWebApplication.
                    IEnumerator e = webApplicationCollection.GetEnumerator();
                    while (e.MoveNext() == true)
                    {
                        SPWebApplication webApplication = (SPWebApplication)e.Current;

                        this.XmlWriter2.WriteStartElement("WebApplication");
                        XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "Title", webApplication.Name);
                        XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "Id", webApplication.Id.ToString());
                        try
                        {
                            XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "TotalSiteCollectionCount", webApplication.Sites.Count.ToString());
                            XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "TotalContentDBCount", webApplication.ContentDatabases.Count.ToString());
                            XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "MaximumUploadFileSize", webApplication.MaximumFileSize.ToString());
                            string quota = webApplication.DefaultQuotaTemplate;
                            if (quota == "")
                                quota = "No Quota";
                            XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "Quota", quota);
                        }
                        catch (Exception exception)
                        {
                            ErrorLogHost.ErrorLogger.GetInstance().WriteErrorLogFile("ProvisionDataCollector", "OnCollect", new string[] { "Enumerating web applications - new data", exception.Message });
                        }

                        // Site collections are written inside the current WebApplication element,
                        // before it is ended below.
                        spSiteCollection = webApplication.Sites;
                        if (spSiteCollection != null)
                        {
                            returnValue = this.GetSiteCollections(this.XmlWriter2, spSiteCollection);
                        }
                        this.XmlWriter2.WriteEndElement();
                    }
                    // Ends WebApplications. The true that follows replaces any value returned by
                    // GetSiteCollections.
                    this.XmlWriter2.WriteEndElement();
                    returnValue = true;
                }
                catch (Exception exception)
                {
                    ErrorLogHost.ErrorLogger.GetInstance().WriteErrorLogFile("ProvisionDataCollector", "OnCollect", new string[] { "Enumerating web applications", exception.Message }); 
                }
            }
            return returnValue;
        }

        /// <summary>
        /// Writes a SiteCollections element holding one SiteCollection for each non-null site. Each
        /// one contains the Url, the Id, the root web Title when the root web exists, the
        /// WebApplicationId, then storage and owner details, then the site's webs from GetWebs.
        /// Each site's element is ended and the site disposed in a finally block, so a failing site
        /// still leaves its siblings correctly nested. Returns true after the loop completes with a
        /// non-null writer.
        /// </summary>
        private bool GetSiteCollections(XmlWriter writer, SPSiteCollection spSiteCollection)
        {
            bool returnValue = false;
            if (spSiteCollection != null)
            {
                try
                {
                    if (writer != null)
                    {
                        writer.WriteStartElement("SiteCollections");
                        foreach (SPSite spSite in spSiteCollection)
                        {
                            if (spSite != null)
                            {
                                try
                                {
                                    writer.WriteStartElement("SiteCollection");
                                    XmlWriterHelper.WriteElement<string>(writer, "Url", spSite.Url);
                                    XmlWriterHelper.WriteElement<string>(writer, "Id", spSite.ID.ToString());
                                    // When there is no root web, the Title element is omitted and
                                    // the other fields are still written.
                                    if (spSite.RootWeb != null)
                                    {
                                        XmlWriterHelper.WriteElement<string>(writer, "Title", spSite.RootWeb.Title);
                                    }

                                    XmlWriterHelper.WriteElement<Guid>(writer, "WebApplicationId", spSite.WebApplication.Id);

                                    // If the content database, quota, usage or owner lookup
                                    // throws, the rest of these fields are skipped, but GetWebs
                                    // below still runs for the site.
                                    try
                                    {
                                        XmlWriterHelper.WriteElement<SPContentDatabase>(writer, "SiteCollectionContentDB", spSite.ContentDatabase);
                                        XmlWriterHelper.WriteElement<long>(writer, "SiteCollectionQuota", spSite.Quota.StorageMaximumLevel);
                                        XmlWriterHelper.WriteElement<long>(writer, "SiteCollectionUsedQuota", spSite.Usage.Storage);

                                        XmlWriterHelper.WriteElement<SPUser>(writer, "SiteCollectionPrimaryAdmin", spSite.Owner);
                                        XmlWriterHelper.WriteElement<string>(writer, "SiteCollectionEmail", spSite.Owner.Email);

                                    }
                                    catch (Exception exception)
                                    {
                                        ErrorLogHost.ErrorLogger.GetInstance().WriteErrorLogFile("ProvisionDataCollector", "OnCollect", new string[] { "Collect Site collection data - New data", exception.Message }); 
                                    }

                                    // This result is replaced by the true set after the loop.
                                    returnValue = this.GetWebs(writer, spSite);
                                    
                                }
                                catch (Exception exception)
                                {
                                    ErrorLogHost.ErrorLogger.GetInstance().WriteErrorLogFile("ProvisionDataCollector", "OnCollect", new string[] { "Collect Site collection data", exception.Message }); 
                                }
                                finally
                                {
                                    if (spSite != null)
                                    {
                                        // Each site from the enumeration is disposed here after
                                        // its data and webs have been written.
                                        spSite.Dispose();
                                    }
                                    writer.WriteEndElement();
                                }
                            }
                        }
                        returnValue = true;
                    }
                }
                catch (Exception exception)
                {
                    ErrorLogHost.ErrorLogger.GetInstance().WriteErrorLogFile("ProvisionDataCollector", "OnCollect", new string[] { "Enumerating sites", exception.Message }); 
                }
                finally
                {
                    spSiteCollection = null;
                    // Ends SiteCollections, on the normal path and the exception path alike.
                    writer.WriteEndElement();
                }
            }
            return returnValue;
        }

        /// <summary>
        /// Writes a Webs element. Its first child is the site's web returned by OpenWeb, and the
        /// other overload then adds every descendant. The root Web element is ended before that
        /// recursion, so subwebs appear as siblings of the root and not inside it. The using block
        /// disposes the root web only after all its descendants are written, and the finally block
        /// ends Webs even when an error occurs.
        /// </summary>
        private bool GetWebs(XmlWriter writer, SPSite spSite)
        {
            bool returnValue = false;
            try
            {
                writer.WriteStartElement("Webs");
                using (SPWeb spWeb = spSite.OpenWeb())
                {
                    writer.WriteStartElement("Web");
                    XmlWriterHelper.WriteElement<string>(writer, "Url", spWeb.Url);
                    XmlWriterHelper.WriteElement<string>(writer, "Id", spWeb.ID.ToString());
                    XmlWriterHelper.WriteElement<string>(writer, "Title", spWeb.Title);

                    writer.WriteEndElement();
                    // The value from the recursion is replaced by the true set just after.
                    returnValue = this.GetWebs(writer, spWeb.Webs);
                }
                returnValue = true;
            }
            catch (Exception exception)
            {
                ErrorLogHost.ErrorLogger.GetInstance().WriteErrorLogFile("ProvisionDataCollector", "OnCollect", new string[] { "Enumerating web", exception.Message }); 
            }
            finally
            {
                writer.WriteEndElement();
            }
            return returnValue;
        }

        /// <summary>
        /// Writes one flat Web element for each web, depth first, with each web followed by all of
        /// its descendants. For example, a root with subwebs A and B, where A has A1, yields A, A1,
        /// B after the root. Each enumerated web is disposed by its using block once its subtree is
        /// done. An exception stops the rest of this level only, because each recursive call
        /// catches and logs its own errors.
        /// </summary>
        private bool GetWebs(XmlWriter writer, SPWebCollection subWebs)
        {
            bool returnValue = false;
            try
            {
                foreach (SPWeb spWeb in subWebs)
                using (spWeb)
                {
                    writer.WriteStartElement("Web");
                    XmlWriterHelper.WriteElement<string>(writer, "Url", spWeb.Url);
                    XmlWriterHelper.WriteElement<string>(writer, "Id", spWeb.ID.ToString());
                    XmlWriterHelper.WriteElement<string>(writer, "Title", spWeb.Title);
                    writer.WriteEndElement();
                    // Leaf webs skip the recursive call.
                    if (spWeb.Webs.Count > 0)
                    {
                        returnValue = this.GetWebs(writer, spWeb.Webs);
                    }
                }
                returnValue = true;
            }
            catch (Exception exception)
            {
                ErrorLogHost.ErrorLogger.GetInstance().WriteErrorLogFile("ProvisionDataCollector", "OnCollect", new string[] { "Enumerating web", exception.Message }); 
            }
            return returnValue;
        }
        protected ReportMessage CreateMessage()
        {
            return new ReportMessage();
        }

        /// <summary>
        /// Creates a writer over the message's stream using the w_xmlWriterSettings field.
        /// </summary>
        protected XmlWriter CreateXmlWriter(ReportMessage message)
        {
            return XmlWriter.Create(message.MessageStream, this.w_xmlWriterSettings);
        }

        protected Action<ReportMessage> BroadcastMessage
        {
            get
            {
                return this._BroadcastMessage;
            }
        }
    }
}
