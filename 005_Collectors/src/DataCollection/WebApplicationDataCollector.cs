/*
 * Writes an XML report of one SharePoint web application into the collector's message writer.
 * OnCollect finds the web application from the request's identifier and fills a WebApplication
 * element through the CollectData overloads: general settings and application pool first, then
 * content databases, features and .aspx pages read from each content database when the request's
 * additional parameters ask for them. The currentWebApplication field is set at the start of
 * OnCollect, read by the instance-backed properties and cleared afterwards, so those properties
 * only work during a collection. Exceptions raised inside an overload are logged there and do not
 * stop later sections.
 */
using AgentCore;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint.MobileMessage;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using System.Linq;

namespace DataCollection
{
    /// <summary>
    /// Collects the configuration data of a SharePoint web application.
    /// </summary>
    internal class WebApplicationDataCollector : DataCollectorBase
    {
        /// <summary>
        /// Request settings handed to the base class and kept here. OnCollect and the overloads
        /// read the web application identifier, TotalSections, JobID and AdditionalParameters from
        /// it throughout a collection.
        /// </summary>
        private ReportRequestManager arguments;

        /// <summary>
        /// Web application being reported on. OnCollect sets it from the lookup and sets it back to
        /// null in its inner finally. The instance-backed properties such as UserPermissions and
        /// EmailFromAddress dereference it, so reading them before or after OnCollect throws a
        /// NullReferenceException.
        /// </summary>
        private SPWebApplication currentWebApplication;

        /// <summary>
        /// Gets a value indicating whether the document library callout Office Web App previewers are disabled.
        /// </summary>
        public bool DocumentLibraryCalloutOfficeWebAppPreviewersDisabled
        {
            get
            {
                // Fixed value, so the DocumentLibraryCalloutOfficeWebAppPreviewersDisabled element
                // in the general settings is false for every web application, whatever its real
                // configuration.
                return false;
            }
        }
        /// <summary>
        /// Gets the forceseek enabled.
        /// </summary>
        /// <value>
        /// The forceseek enabled.
        /// </value>
        public bool ForceseekEnabled
        {
            get
            {
                // Constant false, written as the ForceseekEnabled element; nothing is read from
                // the web application here.
                return false;
            }
        }
        /// <summary>
        /// Gets the max size for self service eval site creation mb.
        /// </summary>
        /// <value>
        /// The max size for self service eval site creation mb.
        /// </value>
        public string MaxSizeForSelfServiceEvalSiteCreationMB
        {
            get
            {
                // Returns an empty string, so the MaxSizeForSelfServiceEvalSiteCreationMB element
                // is written empty for every web application.
                return string.Empty;
            }
        }
        /// <summary>
        /// Gets the read only maintenance link.
        /// </summary>
        /// <value>
        /// The read only maintenance link.
        /// </value>
        public string ReadOnlyMaintenanceLink
        {
            get
            {
                // Always empty; feeds the ReadOnlyMaintenanceLink element.
                return string.Empty;
            }
        }
        /// <summary>
        /// Gets the self service create individual site.
        /// </summary>
        /// <value>
        /// The self service create individual site.
        /// </value>
        public bool SelfServiceCreateIndividualSite
        {
            get
            {
                // Constant false, written as SelfServiceCreateIndividualSite. Like the other
                // fixed-value properties in this class it does not touch currentWebApplication, so
                // it can be read even outside a collection.
                return false;
            }
        }
        /// <summary>
        /// Gets the self service creation parent site URL.
        /// </summary>
        /// <value>
        /// The self service creation parent site URL.
        /// </value>
        public string SelfServiceCreationParentSiteUrl
        {
            get
            {
                // Empty string, written as SelfServiceCreationParentSiteUrl next to the
                // SelfServiceSiteCreationEnabled value that is read from the web application.
                return string.Empty;
            }
        }
        /// <summary>
        /// Gets the self service creation quota template.
        /// </summary>
        /// <value>
        /// The self service creation quota template.
        /// </value>
        public string SelfServiceCreationQuotaTemplate
        {
            get
            {
                // Empty string for the SelfServiceCreationQuotaTemplate element; the quota value
                // taken from the web application is reported separately as DefaultQuotaTemplate.
                return string.Empty;
            }
        }
        /// <summary>
        /// Gets the self service site custom form URL.
        /// </summary>
        /// <value>
        /// The self service site custom form URL.
        /// </value>
        public string SelfServiceSiteCustomFormUrl
        {
            get
            {
                // Empty string for the SelfServiceSiteCustomFormUrl element.
                return string.Empty;
            }
        }
        /// <summary>
        /// Gets a value indicating whether site upgrade emails are sent.
        /// </summary>
        /// <value>
        /// <c>true</c> if [send site upgrade emails]; otherwise, <c>false</c>.
        /// </value>
        public bool SendSiteUpgradeEmails
        {
            get
            {
                // Constant false for the SendSiteUpgradeEmails element.
                return false;
            }
        }
        /// <summary>
        /// Gets a value indicating whether the start a site menu item is shown.
        /// </summary>
        /// <value>
        /// <c>true</c> if [show start a site menu item]; otherwise, <c>false</c>.
        /// </value>
        public bool ShowStartASiteMenuItem
        {
            get
            {
                // Constant false for the ShowStartASiteMenuItem element.
                return false;
            }
        }
        /// <summary>
        /// Gets the upgrade eval sites retention days.
        /// </summary>
        /// <value>
        /// The upgrade eval sites retention days.
        /// </value>
        public string UpgradeEvalSitesRetentionDays
        {
            get
            {
                // Returns an empty string rather than a number, so the
                // UpgradeEvalSitesRetentionDays element carries no digits.
                return string.Empty;
            }
        }
        /// <summary>
        /// Gets the suite bar branding element HTML.
        /// </summary>
        /// <value>
        /// The suite bar branding element HTML.
        /// </value>
        public string SuiteBarBrandingElementHtml
        {
            get
            {
                return string.Empty;
            }
        }
        /// <summary>
        /// Gets the upgrade maintenance link.
        /// </summary>
        /// <value>
        /// The upgrade maintenance link.
        /// </value>
        public string UpgradeMaintenanceLink
        {
            get
            {
                return string.Empty;
            }
        }
        /// <summary>
        /// Gets the upgrade reminder delay.
        /// </summary>
        /// <value>
        /// The upgrade reminder delay.
        /// </value>
        public string UpgradeReminderDelay
        {
            get
            {
                // Empty string for the UpgradeReminderDelay element.
                return string.Empty;
            }
        }
        /// <summary>
        /// Gets a value indicating whether the external URL zone is used for alerts.
        /// </summary>
        /// <value>
        /// <c>true</c> if [use external URL zone for alerts]; otherwise, <c>false</c>.
        /// </value>
        public bool UseExternalUrlZoneForAlerts
        {
            get
            {
                // Constant false for the UseExternalUrlZoneForAlerts element.
                return false;
            }
        }
        /// <summary>
        /// Gets the user photo error expiration.
        /// </summary>
        /// <value>
        /// The user photo error expiration.
        /// </value>
        public string UserPhotoErrorExpiration
        {
            get
            {
                // Empty string; UserPhotoExpiration below returns the same, so both photo
                // expiration elements are written empty.
                return string.Empty;
            }
        }
        /// <summary>
        /// Gets the user photo expiration.
        /// </summary>
        /// <value>
        /// The user photo expiration.
        /// </value>
        public string UserPhotoExpiration
        {
            get
            {
                return string.Empty;
            }
        }
        /// <summary>
        /// Gets a value indicating whether user photo import is enabled.
        /// </summary>
        /// <value>
        /// <c>true</c> if [user photo import enabled]; otherwise, <c>false</c>.
        /// </value>
        public bool UserPhotoImportEnabled
        {
            get
            {
                // Constant false for UserPhotoImportEnabled; UserPhotoOnlineImportEnabled below
                // behaves the same way.
                return false;
            }
        }
        /// <summary>
        /// Gets a value indicating whether user photo online import is enabled.
        /// </summary>
        /// <value>
        /// <c>true</c> if [user photo online import enabled]; otherwise, <c>false</c>.
        /// </value>
        public bool UserPhotoOnlineImportEnabled
        {
            get
            {
                return false;
            }
        }
        /// <summary>
        /// Initializes a new instance of the <see cref="WebApplicationDataCollector" /> class.
        /// </summary>
        /// <param name="argumentsModel">The arguments model.</param>
        internal WebApplicationDataCollector(ReportRequestManager argumentsModel)
            : base("WebApplicationDataCollector", argumentsModel)
        { this.arguments = argumentsModel; }
        /// <summary>
        /// Gets the log retention period.
        /// </summary>
        /// <value>
        /// The log retention period.
        /// </value>
        public TimeSpan? ChangeLogRetentionPeriod
        {
            get
            {
                // Reads through currentWebApplication, so it only returns a value while OnCollect
                // is running; outside that window the field is null and the getter throws.
                return currentWebApplication.ChangeLogRetentionPeriod;
            }
        }
        /// <summary>
        /// Gets the user permissions.
        /// </summary>
        /// <value>
        /// The user permissions.
        /// </value>
        public SPBasePermissions? UserPermissions
        {
            get
            {
                // RightsMask is the set of permissions the web application allows. The
                // general-settings overload writes it as the UserPermission element through
                // ToString, which for this flags enum lists the set flag names separated by
                // commas, for example "ViewListItems, AddListItems", and gives an empty string
                // when the nullable has no value.
                return currentWebApplication.RightsMask;
            }
        }
        /// <summary>
        /// Gets the email from address.
        /// </summary>
        /// <value>
        /// The email from address.
        /// </value>
        public string EmailFromAddress
        {
            get
            {
                // Source of the EmailFromAddress element; the same web application property is
                // also written later as OutboundMailSenderAddress.
                return currentWebApplication.OutboundMailSenderAddress;
            }
        }
        /// <summary>
        /// Gets the email reply to address.
        /// </summary>
        /// <value>
        /// The email reply to address.
        /// </value>
        public string EmailReplyToAddress
        {
            get
            {
                // Source of the EmailReplyToAddress element.
                return currentWebApplication.OutboundMailReplyToAddress;
            }
        }
        /// <summary>
        /// Gets the outbound SMTP server instance.
        /// </summary>
        /// <value>
        /// The outbound SMTP server instance.
        /// </value>
        public SPOutboundMailServiceInstance OutboundSMTPServerInstance
        {
            get
            {
                // Returns the web application's outbound mail service instance, which
                // OutboundSMTPServer dereferences.
                return currentWebApplication.OutboundMailServiceInstance;
            }
        }
        /// <summary>
        /// Gets the outbound SMTP server.
        /// </summary>
        /// <value>
        /// The outbound SMTP server.
        /// </value>
        public string OutboundSMTPServer
        {
            // Follows the instance to its server's name with no null check, so if
            // OutboundSMTPServerInstance returns null this getter throws a NullReferenceException.
            get { return this.OutboundSMTPServerInstance.Server.Name; }
        }
        /// <summary>
        /// Collects the web application data.
        /// </summary>
        /// <returns></returns>
        protected override bool OnCollect()
        {
            // Ends up holding what the last assigned CollectData call returned, or false if an
            // exception escaped before any section ran. The lookup below tries the content service
            // first and falls back to the administration service when that yields null. If both
            // yield null, the general overload writes nothing and returns false, and reading
            // ApplicationPool then throws into the inner catch, so success stays false.
            bool success = false;
            /* Get the web application for which we need to collect data for*/
            this.currentWebApplication = SPWebService.ContentService.WebApplications[this.arguments.HashCodeOrUrlOrName] ?? SPWebService.AdministrationService.WebApplications[this.arguments.HashCodeOrUrlOrName];
            // From here every path ends in the outer finally, which flushes and closes
            // MessageWriter and rewinds the message stream even when collection fails.
            try
            {
                // Size of one progress step in percent. The expression reduces to 100 / 5 whatever
                // TotalSections is: with 8 sections, 8 / 5 = 1.6, 1.6 / 8 = 0.2, and 0.2 * 100 =
                // 20. With TotalSections of zero the float arithmetic computes 0 / 0, which gives
                // NaN rather than an exception.
                float percentComplete = this.arguments.TotalSections / 5f / this.arguments.TotalSections * 100;
                // Running total sent with each status message. It grows by one step before each of
                // the first four sections, giving 20, 40, 60 and 80.
                float totalPercentComplete = 0.0f;

                // Outer Data element; the Scope child marks the report as covering a whole web
                // application.
                MessageWriter.WriteStartElement("Data");
                XmlWriterExtensions.WriteElement(MessageWriter, "Scope", "WebApplication");

                /* Root node for the web application
                * ----------------------------------------------------------------------
                */

                try
                {
                    // The step is added before the work, so the first status message already
                    // reports 20.
                    totalPercentComplete += percentComplete;
                    // The general settings are written straight into this element by the next
                    // call. The element is closed in the inner finally below, so it stays balanced
                    // even when a section throws.
                    MessageWriter.WriteStartElement("WebApplication");
                    //web application general information 
                    success = this.CollectData(currentWebApplication);

                    // Sent after the general settings are written. It carries the running total,
                    // TotalSections and JobID, each as a string, for example "20".
                    SendProcessStatus("Collecting Web Application configuration settings...", totalPercentComplete.ToString(), this.arguments.TotalSections.ToString(), this.arguments.JobID);

                    // Second step: the running total becomes 40 before the application pool is
                    // written.
                    totalPercentComplete += percentComplete;
                    SPApplicationPool applicationPool = this.currentWebApplication.ApplicationPool;
                    // The application pool overload returns true whenever it completes, and the
                    // content database and feature overloads do the same. Once this line
                    // completes, OnCollect therefore returns true.
                    success = this.CollectData(applicationPool);

                    SendProcessStatus("Collecting applicationpool's in Web Application...", totalPercentComplete.ToString(), this.arguments.TotalSections.ToString(), this.arguments.JobID);

                    // The third step is counted even when content databases are not requested.
                    // With only "Features" in the parameters, the status messages report 20, 40
                    // and 80.
                    totalPercentComplete += percentComplete;
                    // Content databases are written only when AdditionalParameters contains "Full"
                    // or "ContentDatabases"; the features and site pages sections below test the
                    // same way with their own names.
                    if (this.arguments.AdditionalParameters.Contains("Full") ||
                        this.arguments.AdditionalParameters.Contains("ContentDatabases"))
                    {
                        // The collection is read here, outside the overload's own try, so an
                        // exception from this read lands in OnCollect's inner catch and skips the
                        // remaining sections.
                        SPContentDatabaseCollection contentDatabases = this.currentWebApplication.ContentDatabases;
                        success = this.CollectData(contentDatabases);

                        SendProcessStatus("Collecting content databases in Web Application...", totalPercentComplete.ToString(), this.arguments.TotalSections.ToString(), this.arguments.JobID);
                    }

                    // Fourth step, so the features status reports 80.
                    totalPercentComplete += percentComplete;
                    if (this.arguments.AdditionalParameters.Contains("Full") ||
                        this.arguments.AdditionalParameters.Contains("Features"))
                    {
                        SPFeatureCollection features = this.currentWebApplication.Features;
                        success = this.CollectData(features);

                        SendProcessStatus("Collecting feature's in Web Application...", totalPercentComplete.ToString(), this.arguments.TotalSections.ToString(), this.arguments.JobID);
                    }

                    // Site pages get no progress step and no status message of their own.
                    if (this.arguments.AdditionalParameters.Contains("Full") ||
                      this.arguments.AdditionalParameters.Contains("SitePages"))
                    {
                        // Wraps every SitePage element produced by the loops below and is closed
                        // after all databases and sites are done.
                        MessageWriter.WriteStartElement("SitePages");

                        // Pairs every content database with every site collection of the web
                        // application. Each site's pages are queried once per database with that
                        // database's connection string, so two databases and three sites give six
                        // queries.
                        foreach (SPContentDatabase contentDatabase in currentWebApplication.ContentDatabases)
                        {
                            string connectionString = contentDatabase.DatabaseConnectionString;
                            // Each SPSite handed out by the Sites enumeration is disposed in the
                            // finally below after its pages are read, even if the query overload
                            // throws.
                            foreach (SPSite site in currentWebApplication.Sites)
                            {
                                try
                                {
                                    // The overload catches its own exceptions, so one failing
                                    // query does not stop the remaining sites; its return value is
                                    // not used.
                                    this.CollectData(connectionString, site.ID, site.Url, site.ServerRelativeUrl);
                                }
                                finally
                                {
                                    site.Dispose();
                                }
                            }
                        }
                        MessageWriter.WriteEndElement();
                    }
                }
                catch (Exception excep)
                {
                    // Logs only the exception message. Any section that the escaping exception
                    // interrupted, and every section after it, is skipped.
                    ErrorLogHost.ErrorLogger.GetInstance().LogError("WebApplicationDataCollector", "OnCollect", new string[] { excep.Message });
                }
                finally
                {
                    // Setting the field to null ends the window in which the instance-backed
                    // properties work.
                    this.currentWebApplication = null;
                    // Closes the WebApplication element opened above.
                    MessageWriter.WriteEndElement();
                }
            }
            catch (Exception excep)
            {
                // Catches failures outside the section block, such as writing the Data or Scope
                // elements, and logs them under a separate source name.
                ErrorLogHost.ErrorLogger.GetInstance().LogError("All WebApplication Collection", "OnCollect", new string[] { excep.Message });
            }
            finally
            {
                // Flush and Close push all buffered XML into the message stream. Resetting
                // Position lets the stream be read from its start afterwards.
                MessageWriter.Flush();
                MessageWriter.Close();
                Streams.MessageStream.Position = 0;
            }

            // True once the application pool section has completed, and false if an exception
            // escaped before that.
            return success;
        }
        /// <summary>
        /// Collects the site pages of a site collection from the content database.
        /// </summary>
        /// <param name="conectionStr">The conection STR.</param>
        /// <param name="siteId">The site id.</param>
        /// <param name="siteCollectionUrl">The site collection URL.</param>
        /// <param name="serverRelativeUrl">The server relative URL.</param>
        /// <returns></returns>
        private bool CollectData(string conectionStr, Guid siteId, string siteCollectionUrl, string serverRelativeUrl)
        {

            bool success = false;

            try
            {
                // The using block closes the connection on every path, including when the query or
                // the XML writing throws.
                using (SqlConnection myConnection = new SqlConnection(conectionStr))
                {
                    // Reads every distinct .aspx row of the AllDocs table for one site collection.
                    // The rows are read below by column position, so the select list order is a
                    // contract: 0 DirName, 1 LeafName, 2 SetupPathUser, 3 TimeCreated, 4
                    // TimeLastModified, 5 Size, 7 WebId, 9 Id. Adding or reordering columns shifts
                    // these indexes.
                    SqlCommand myCommand = new SqlCommand(
                    "SELECT distinct DirName, LeafName,SetupPathUser,TimeCreated,TimeLastModified,Size, SiteId,WebId,Extension,Id FROM AllDocs WHERE (Extension = 'aspx') and (SiteId=@SiteId)", myConnection);
                    // The site id is passed as a SQL parameter, so the Guid is sent as a typed
                    // value rather than joined into the query text.
                    myCommand.Parameters.AddWithValue("@SiteId", siteId);
                    myConnection.Open();
                    SqlDataAdapter myDA = new SqlDataAdapter(myCommand);
                    DataSet myDS = new DataSet();
                    // Fill loads the whole result into memory before any XML is written, so every
                    // page row of the site is held in the DataSet at once.
                    myDA.Fill(myDS);
                    // A single SELECT yields one table, so this outer loop runs once.
                    foreach (DataTable myTable in myDS.Tables)
                    {
                        foreach (DataRow myRow in myTable.Rows)
                        {
                            // ToString turns DBNull into an empty string, so a NULL column becomes
                            // an empty element rather than an error.
                            string DirName = myRow[0].ToString();
                            string LeafName = myRow[1].ToString();
                            string SetupPathUser = myRow[2].ToString();
                            string TimeCreated = myRow[3].ToString();
                            string TimeLastModified = myRow[4].ToString();
                            string WebId = myRow[7].ToString();
                            string id = myRow[9].ToString();
                            // Converts the size in bytes to kilobytes with two decimals: 3000
                            // bytes gives 3000 / 1024 = 2.9296..., rounded to 2.93.
                            // Convert.ToInt32 throws on DBNull or on a value above Int32.MaxValue.
                            // That exception ends the site's page list through the catch below,
                            // before this row's SitePage element is opened.
                            double size = Math.Round(Convert.ToInt32(myRow[5]) / 1024.00, 2);

                            MessageWriter.WriteStartElement("SitePage");
                            XmlWriterExtensions.WriteElement(MessageWriter, "Id", id);
                            // The title is the leaf name up to its first dot: "Home.aspx" gives
                            // "Home", while "team.news.aspx" gives only "team".
                            XmlWriterExtensions.WriteElement(MessageWriter, "SitePageTitle", LeafName.Split('.')[0]);
                            // Joins the directory and the leaf with a slash, for example
                            // "sites/hr/SitePages" and "Home.aspx" give
                            // "sites/hr/SitePages/Home.aspx".
                            XmlWriterExtensions.WriteElement(MessageWriter, "SitePageUrl", string.Format("{0}/{1}", DirName, LeafName));
                            XmlWriterExtensions.WriteElement(MessageWriter, "Author", SetupPathUser);
                            XmlWriterExtensions.WriteElement(MessageWriter, "CreatedOn", TimeCreated);
                            XmlWriterExtensions.WriteElement(MessageWriter, "LastModified", TimeLastModified);
                            XmlWriterExtensions.WriteElement(MessageWriter, "Size", size.ToString());
                            // Written from the parameter rather than from column 6. The query
                            // filters on that parameter, so both hold the same site.
                            XmlWriterExtensions.WriteElement(MessageWriter, "SiteId", siteId);
                            XmlWriterExtensions.WriteElement(MessageWriter, "WebId", WebId);
                            XmlWriterExtensions.WriteElement(MessageWriter, "ServerRelativeUrl", serverRelativeUrl);
                            XmlWriterExtensions.WriteElement(MessageWriter, "SiteCollectionUrl", siteCollectionUrl);
                            MessageWriter.WriteEndElement();
                        }
                        // The tables and the DataSet are disposed after the loop. The connection
                        // is closed explicitly here and again by the using block.
                        myTable.Dispose();
                    }
                    myDS.Dispose();
                    myConnection.Close();
                }
            }
            catch (System.Exception exp)
            {
                // The log source names the site collection collector rather than this class, and
                // only the message text is kept. The method then returns normally.
                ErrorLogHost.ErrorLogger.GetInstance().LogError("SiteCollectionDataCollector", "Collecting Site pages", new string[] { exp.Message });
            }

            return success;
        }
        /// <summary>
        /// Collects the general settings of the web application.
        /// </summary>
        /// <param name="webApplication"></param>
        /// <returns></returns>
        private bool CollectData(SPWebApplication webApplication)
        {
            // General-settings writer. It writes directly into whatever element is open, which is
            // WebApplication when called from OnCollect. It returns true only when every element
            // has been written, and a null web application writes nothing and returns false.
            bool success = false;
            if (webApplication != null)
            {
                try
                {
                    // Sets the shared field, so that the properties read below, such as
                    // UserPermissions, EmailFromAddress and EmailReplyToAddress, describe this
                    // same web application.
                    currentWebApplication = webApplication;
                    // Defaults reported when the web application has none of the five zones
                    // checked below: no anonymous access, no SSL, port 0, empty zone and host, and
                    // Kerberos as the provider.
                    bool allowAnonomous = false;
                    bool remoteApisPermission = false;
                    bool useSecuritySocketLayer = false;
                    bool useClientIntegration = false;
                    bool useBasicAuth = false;
                    int portNumber = 0;
                    string zone = string.Empty;
                    // No statement below assigns authenticationMode, so the AuthenticationMode
                    // element is written as an empty string.
                    string authenticationMode = string.Empty;
                    string authenticationProvider = "Kerberos";
                    string hostName = string.Empty;

                    // The administration web application reports the title of the root web of its
                    // default-zone site; every other web application reports its Name.
                    if (webApplication.IsAdministrationWebApplication)
                    {

                        // Both the SPSite and the SPWeb are opened here, and the using blocks
                        // dispose of both.
                        using (SPSite site = new SPSite(webApplication.GetResponseUri(SPUrlZone.Default).ToString()))
                        {
                            using (SPWeb caWeb = site.OpenWeb())
                            {
                                XmlWriterExtensions.WriteElement(MessageWriter, "Title", caWeb.Title);
                            }
                        }
                    }
                    else
                    {
                        XmlWriterExtensions.WriteElement(MessageWriter, "Title", webApplication.Name);
                    }

                    // JobId ties this record to the request that produced it.
                    XmlWriterExtensions.WriteElement(MessageWriter, "JobId", arguments.JobID);
                    XmlWriterExtensions.WriteElement(MessageWriter, "DisplayName", webApplication.DisplayName);
                    XmlWriterExtensions.WriteElement(MessageWriter, "Id", webApplication.Id.ToString());
                    XmlWriterExtensions.WriteElement(MessageWriter, "Version", webApplication.Version);

                    // Only one zone is reported: the first match in the order Default, Custom,
                    // Extranet, Internet, Intranet. A web application with Default and Internet
                    // zones reports Default, and one with only Intranet and Extranet reports
                    // Extranet.
                    if (webApplication.IisSettings.ContainsKey(SPUrlZone.Default))
                    {
                        zone = "Default";
                        allowAnonomous = webApplication.IisSettings[SPUrlZone.Default].AllowAnonymous;
                        remoteApisPermission = webApplication.IisSettings[SPUrlZone.Default].ClientObjectModelRequiresUseRemoteAPIsPermission;

                        // The provider becomes "NTLM" when the zone disables Kerberos and stays
                        // "Kerberos" otherwise; every zone branch repeats the same test.
                        if (webApplication.IisSettings[SPUrlZone.Default].DisableKerberos)
                        {
                            authenticationProvider = "NTLM";
                        }

                        if (webApplication.IisSettings[SPUrlZone.Default].EnableClientIntegration)
                        {
                            useClientIntegration = true;
                        }

                        if (webApplication.IisSettings[SPUrlZone.Default].UseBasicAuthentication)
                        {
                            useBasicAuth = true;
                        }

                        hostName = webApplication.GetResponseUri(SPUrlZone.Default).Host;
                        portNumber = webApplication.GetResponseUri(SPUrlZone.Default).Port;
                        useSecuritySocketLayer =
                            webApplication.GetResponseUri(SPUrlZone.Default).AbsoluteUri.ToLower().StartsWith("https://");

                    }
                    else if (webApplication.IisSettings.ContainsKey(SPUrlZone.Custom))
                    {
                        // The Custom branch, like the Extranet, Internet and Intranet branches
                        // after it, makes the same reads as the Default branch, using that zone's
                        // IIS settings and response URI.
                        zone = "Custom";
                        allowAnonomous = webApplication.IisSettings[SPUrlZone.Custom].AllowAnonymous;
                        remoteApisPermission = webApplication.IisSettings[SPUrlZone.Custom].ClientObjectModelRequiresUseRemoteAPIsPermission;

                        if (webApplication.IisSettings[SPUrlZone.Custom].DisableKerberos)
                        {
                            authenticationProvider = "NTLM";
                        }

                        if (webApplication.IisSettings[SPUrlZone.Custom].EnableClientIntegration)
                        {
                            useClientIntegration = true;
                        }

                        if (webApplication.IisSettings[SPUrlZone.Custom].UseBasicAuthentication)
                        {
                            useBasicAuth = true;
                        }

                        hostName = webApplication.GetResponseUri(SPUrlZone.Custom).Host;
                        portNumber = webApplication.GetResponseUri(SPUrlZone.Custom).Port;
                        useSecuritySocketLayer =
                            webApplication.GetResponseUri(SPUrlZone.Custom).AbsoluteUri.ToLower().StartsWith("https://");
                    }
                    else if (webApplication.IisSettings.ContainsKey(SPUrlZone.Extranet))
                    {
                        zone = "Extranet";
                        allowAnonomous = webApplication.IisSettings[SPUrlZone.Extranet].AllowAnonymous;
                        remoteApisPermission = webApplication.IisSettings[SPUrlZone.Extranet].ClientObjectModelRequiresUseRemoteAPIsPermission;

                        if (webApplication.IisSettings[SPUrlZone.Extranet].DisableKerberos)
                        {
                            authenticationProvider = "NTLM";
                        }
                        if (webApplication.IisSettings[SPUrlZone.Extranet].EnableClientIntegration)
                        {
                            useClientIntegration = true;
                        }

                        if (webApplication.IisSettings[SPUrlZone.Extranet].UseBasicAuthentication)
                        {
                            useBasicAuth = true;
                        }

                        hostName = webApplication.GetResponseUri(SPUrlZone.Extranet).Host;
                        portNumber = webApplication.GetResponseUri(SPUrlZone.Extranet).Port;
                        useSecuritySocketLayer =
                            webApplication.GetResponseUri(SPUrlZone.Extranet).AbsoluteUri.ToLower().StartsWith("https://");
                    }
                    else if (webApplication.IisSettings.ContainsKey(SPUrlZone.Internet))
                    {
                        zone = "Internet";
                        allowAnonomous = webApplication.IisSettings[SPUrlZone.Internet].AllowAnonymous;
                        remoteApisPermission = webApplication.IisSettings[SPUrlZone.Internet].ClientObjectModelRequiresUseRemoteAPIsPermission;

                        if (webApplication.IisSettings[SPUrlZone.Internet].DisableKerberos)
                        {
                            authenticationProvider = "NTLM";
                        }

                        if (webApplication.IisSettings[SPUrlZone.Internet].EnableClientIntegration)
                        {
                            useClientIntegration = true;
                        }

                        if (webApplication.IisSettings[SPUrlZone.Internet].UseBasicAuthentication)
                        {
                            useBasicAuth = true;
                        }

                        hostName = webApplication.GetResponseUri(SPUrlZone.Internet).Host;
                        portNumber = webApplication.GetResponseUri(SPUrlZone.Internet).Port;
                        useSecuritySocketLayer =
                            webApplication.GetResponseUri(SPUrlZone.Internet).AbsoluteUri.ToLower().StartsWith("https://");
                    }
                    else if (webApplication.IisSettings.ContainsKey(SPUrlZone.Intranet))
                    {
                        zone = "Intranet";
                        allowAnonomous = webApplication.IisSettings[SPUrlZone.Intranet].AllowAnonymous;
                        remoteApisPermission = webApplication.IisSettings[SPUrlZone.Intranet].ClientObjectModelRequiresUseRemoteAPIsPermission;

                        if (webApplication.IisSettings[SPUrlZone.Intranet].DisableKerberos)
                        {
                            authenticationProvider = "NTLM";
                        }

                        if (webApplication.IisSettings[SPUrlZone.Intranet].EnableClientIntegration)
                        {
                            useClientIntegration = true;
                        }

                        if (webApplication.IisSettings[SPUrlZone.Intranet].UseBasicAuthentication)
                        {
                            useBasicAuth = true;
                        }

                        hostName = webApplication.GetResponseUri(SPUrlZone.Intranet).Host;
                        portNumber = webApplication.GetResponseUri(SPUrlZone.Intranet).Port;
                        useSecuritySocketLayer =
                            webApplication.GetResponseUri(SPUrlZone.Intranet).AbsoluteUri.ToLower().StartsWith("https://");
                    }

                    // The zone-derived values are written once, after whichever branch ran, so
                    // every record carries these seven elements even when no zone matched.
                    XmlWriterExtensions.WriteElement(MessageWriter, "Zone", zone);
                    XmlWriterExtensions.WriteElement(MessageWriter, "AllowAnonomous", allowAnonomous);
                    XmlWriterExtensions.WriteElement(MessageWriter, "AuthenticationMode", authenticationMode);
                    XmlWriterExtensions.WriteElement(MessageWriter, "AuthenticationProvider", authenticationProvider);
                    XmlWriterExtensions.WriteElement(MessageWriter, "HostName", hostName);
                    XmlWriterExtensions.WriteElement(MessageWriter, "PortNumber", portNumber);
                    XmlWriterExtensions.WriteElement(MessageWriter, "UseSecuritySocketLayer", useSecuritySocketLayer);

                    // The remaining settings are copied from the web application, one element per
                    // property. Values that are not strings rely on the WriteElement overloads for
                    // their text form.
                    XmlWriterExtensions.WriteElement(MessageWriter, "DefaultTimeZone", webApplication.DefaultTimeZone);
                    XmlWriterExtensions.WriteElement(MessageWriter, "DefaultQuotaTemplate", webApplication.DefaultQuotaTemplate);
                    XmlWriterExtensions.WriteElement(MessageWriter, "AlertsEnabled", webApplication.AlertsEnabled);
                    XmlWriterExtensions.WriteElement(MessageWriter, "AlertsLimited", webApplication.AlertsLimited);
                    XmlWriterExtensions.WriteElement(MessageWriter, "MaximumAlerts", webApplication.AlertsMaximum);
                    XmlWriterExtensions.WriteElement(MessageWriter, "RSSFeedsEnabled", webApplication.SyndicationEnabled);
                    XmlWriterExtensions.WriteElement(MessageWriter, "BlogAPIEnabled", webApplication.MetaWeblogEnabled);
                    XmlWriterExtensions.WriteElement(MessageWriter, "BlogAPIAuthenticationEnabled", webApplication.MetaWeblogAuthenticationEnabled);

                    /* The outbound mail sender's e-mail address for this Web application.*/
                    XmlWriterExtensions.WriteElement(MessageWriter, "EmailFromAddress", this.EmailFromAddress);
                    /* The reply-to e-mail address for this Web application.*/
                    XmlWriterExtensions.WriteElement(MessageWriter, "EmailReplyToAddress", this.EmailReplyToAddress);

                    // InheritDataRetrievalSettings is written here under the
                    // InheritCentralAdministrationApplicationSettings name, and again later under
                    // its own name.
                    XmlWriterExtensions.WriteElement(MessageWriter, "InheritCentralAdministrationApplicationSettings", webApplication.InheritDataRetrievalSettings);

                    // Only the application pool id is written here; OnCollect writes the pool's
                    // details into the separate ApplicationPool element next. A null pool gives an
                    // empty string.
                    XmlWriterExtensions.WriteElement(MessageWriter, "ApplicationPoolId", webApplication.ApplicationPool != null ?
                                 webApplication.ApplicationPool.Id.ToString() : string.Empty);

                    // When there is no data retrieval provider, the five data retrieval elements
                    // are still written, empty, so the record keeps the same set of elements.
                    if (webApplication.DataRetrievalProvider != null)
                    {
                        // Provider names are joined with a carriage return, a line feed and a
                        // comma: ["A", "B"] gives "A\r\n,B". A null list becomes an empty array
                        // and so an empty string.
                        XmlWriterExtensions.WriteElement(MessageWriter, "DataRetrievalService",
                                string.Join("\r\n,",
                                webApplication.DataRetrievalProvider.OleDbProviders != null ?
                                webApplication.DataRetrievalProvider.OleDbProviders.ToArray() : new string[0]));

                        XmlWriterExtensions.WriteElement(MessageWriter, "LimitResponseSize", webApplication.DataRetrievalProvider.MaximumResponseSize);
                        XmlWriterExtensions.WriteElement(MessageWriter, "DataSouceTimeout", webApplication.DataRetrievalProvider.RequestTimeout);
                        XmlWriterExtensions.WriteElement(MessageWriter, "ServiceEnabled", webApplication.DataRetrievalProvider.Enabled);
                        XmlWriterExtensions.WriteElement(MessageWriter, "UpdateSupportEnabled", webApplication.DataRetrievalProvider.UpdateAllowed);
                    }
                    else
                    {
                        XmlWriterExtensions.WriteElement(MessageWriter, "DataRetrievalService", string.Empty);
                        XmlWriterExtensions.WriteElement(MessageWriter, "LimitResponseSize", string.Empty);
                        XmlWriterExtensions.WriteElement(MessageWriter, "DataSouceTimeout", string.Empty);
                        XmlWriterExtensions.WriteElement(MessageWriter, "ServiceEnabled", string.Empty);
                        XmlWriterExtensions.WriteElement(MessageWriter, "UpdateSupportEnabled", string.Empty);
                    }

                    // Days takes only the whole-day part of the TimeSpan: 2 days 12 hours is
                    // written as 2.
                    XmlWriterExtensions.WriteElement(MessageWriter, "SendNotificationsAfter", webApplication.UnusedSiteNotificationPeriod.Days);
                    XmlWriterExtensions.WriteElement(MessageWriter, "UnconfirmedSiteCollectionDeletionEnabled", webApplication.AutomaticallyDeleteUnusedSiteCollections);
                    XmlWriterExtensions.WriteElement(MessageWriter, "NumberofNotificationBeforeDeletion", webApplication.UnusedSiteNotificationsBeforeDeletion);

                    XmlWriterExtensions.WriteElement(MessageWriter, "AllowSharePointDesignertobeusedinthisWebApplication", webApplication.AllowDesigner);
                    XmlWriterExtensions.WriteElement(MessageWriter, "AllowSiteCollectionAdministratorstoDetachPages", webApplication.AllowRevertFromTemplate);
                    XmlWriterExtensions.WriteElement(MessageWriter, "AllowSiteCollectionAdministratorstoCustomizeMasterPagesandLayoutPages", webApplication.AllowMasterPageEditing);
                    XmlWriterExtensions.WriteElement(MessageWriter, "AllowSiteCollectionAdministratorstoseetheURLStructureoftheirWebSite", webApplication.ShowURLStructure);

                    XmlWriterExtensions.WriteElement(MessageWriter, "SelfServiceSiteCreatingEnabled", webApplication.SelfServiceSiteCreationEnabled);
                    XmlWriterExtensions.WriteElement(MessageWriter, "RequireSecondaryContact", webApplication.RequireContactForSelfServiceSiteCreation);

                    // Read through the UserPermissions property, which depends on
                    // currentWebApplication being set at the start of this method.
                    XmlWriterExtensions.WriteElement(MessageWriter, "UserPermission", UserPermissions.ToString());
                    XmlWriterExtensions.WriteElement(MessageWriter, "AllowWebPartsToCommunicate", webApplication.AllowPartToPartCommunication);
                    XmlWriterExtensions.WriteElement(MessageWriter, "AllowAccessToWebPartCatalog", webApplication.AllowAccessToWebPartCatalog);
                    XmlWriterExtensions.WriteElement(MessageWriter, "AllowContributorsToEditScriptableWebParts", webApplication.AllowContributorsToEditScriptableParts);
                    XmlWriterExtensions.WriteElement(MessageWriter, "AllowClientObjectModelRequiresUserRemoteAPIsPermission", remoteApisPermission);
                    XmlWriterExtensions.WriteElement(MessageWriter, "EnableClientIntegration", useClientIntegration);
                    XmlWriterExtensions.WriteElement(MessageWriter, "AllowUseBasicAuthentication", useBasicAuth);
                    // Blocked extensions use the same "\r\n," separator, and an empty list gives
                    // an empty string.
                    XmlWriterExtensions.WriteElement(MessageWriter, "BlockedFileTypes", string.Join("\r\n,",
                            webApplication.BlockedFileExtensions.ToArray()));

                    XmlWriterExtensions.WriteElement(MessageWriter, "ChangeLogExpirationEnabled", webApplication.ChangeLogExpirationEnabled);
                    XmlWriterExtensions.WriteElement(MessageWriter, "DailyUnthrottledOperationsHour", webApplication.DailyStartUnthrottledPrivilegedOperationsHour);
                    XmlWriterExtensions.WriteElement(MessageWriter, "DailyUnthrottledOperationsMinute", webApplication.DailyStartUnthrottledPrivilegedOperationsMinute);
                    XmlWriterExtensions.WriteElement(MessageWriter, "DailyUnthrottledOperationsDuration", webApplication.DailyUnthrottledPrivilegedOperationsDuration);
                    XmlWriterExtensions.WriteElement(MessageWriter, "DefaultServerComment", webApplication.DefaultServerComment);
                    XmlWriterExtensions.WriteElement(MessageWriter, "DefaultTimeZone", webApplication.DefaultTimeZone);
                    XmlWriterExtensions.WriteElement(MessageWriter, "DisableCoauthoring", webApplication.DisableCoauthoring);
                    XmlWriterExtensions.WriteElement(MessageWriter, "DiskSizeRequired", webApplication.DiskSizeRequired);
                    XmlWriterExtensions.WriteElement(MessageWriter, "DocumentLibraryCalloutOfficeWebAppPreviewersDisabled", DocumentLibraryCalloutOfficeWebAppPreviewersDisabled);
                    XmlWriterExtensions.WriteElement(MessageWriter, "EmailToNoPermissionWorkflowParticipantsEnabled", webApplication.EmailToNoPermissionWorkflowParticipantsEnabled);
                    XmlWriterExtensions.WriteElement(MessageWriter, "EventLogRetentionPeriod", webApplication.EventLogRetentionPeriod);
                    XmlWriterExtensions.WriteElement(MessageWriter, "ExternalWorkflowParticipantsEnabled", webApplication.ExternalWorkflowParticipantsEnabled);
                    XmlWriterExtensions.WriteElement(MessageWriter, "ForceseekEnabled", this.ForceseekEnabled);
                    XmlWriterExtensions.WriteElement(MessageWriter, "IncomingEmailServerAddress", webApplication.IncomingEmailServerAddress);
                    XmlWriterExtensions.WriteElement(MessageWriter, "InheritDataRetrievalSettings", webApplication.InheritDataRetrievalSettings);
                    XmlWriterExtensions.WriteElement(MessageWriter, "IsAdministrationWebApplication", webApplication.IsAdministrationWebApplication);
                    XmlWriterExtensions.WriteElement(MessageWriter, "ListViewThresholdforAuditorsandAdministrators", webApplication.MaxItemsPerThrottledOperationOverride);
                    XmlWriterExtensions.WriteElement(MessageWriter, "ListViewLookupThreshold", webApplication.MaxQueryLookupFields);
                    XmlWriterExtensions.WriteElement(MessageWriter, "ListViewThreshold", webApplication.MaxItemsPerThrottledOperation);
                    XmlWriterExtensions.WriteElement(MessageWriter, "MaximumUniquePermissionsPerList", webApplication.MaxUniquePermScopesPerList);
                    XmlWriterExtensions.WriteElement(MessageWriter, "MaximumUploadSize", webApplication.MaximumFileSize);
                    XmlWriterExtensions.WriteElement(MessageWriter, "MaxQueryLookupFields", webApplication.MaxQueryLookupFields);
                    XmlWriterExtensions.WriteElement(MessageWriter, "MaxSizeForSelfServiceEvalSiteCreationMB", MaxSizeForSelfServiceEvalSiteCreationMB);
                    XmlWriterExtensions.WriteElement(MessageWriter, "NeedsUpgrade", webApplication.NeedsUpgrade);
                    XmlWriterExtensions.WriteElement(MessageWriter, "ObjectModelOverride", webApplication.AllowOMCodeOverrideThrottleSettings);
                    XmlWriterExtensions.WriteElement(MessageWriter, "OfficialFileName", webApplication.OfficialFileName);
                    XmlWriterExtensions.WriteElement(MessageWriter, "OfficialFileUrl", webApplication.OfficialFileUrl);
                    XmlWriterExtensions.WriteElement(MessageWriter, "OutboundMailCodePage", webApplication.OutboundMailCodePage);
                    XmlWriterExtensions.WriteElement(MessageWriter, "OutboundMailReplyToAddress", webApplication.OutboundMailReplyToAddress);
                    XmlWriterExtensions.WriteElement(MessageWriter, "OutboundMailSenderAddress", webApplication.OutboundMailSenderAddress);
                    XmlWriterExtensions.WriteElement(MessageWriter, "OutboundMmsServiceAccount", webApplication.OutboundMmsServiceAccount);
                    XmlWriterExtensions.WriteElement(MessageWriter, "OutboundSmsServiceAccount", webApplication.OutboundSmsServiceAccount);
                    XmlWriterExtensions.WriteElement(MessageWriter, "PresenceEnabled", webApplication.PresenceEnabled);
                    XmlWriterExtensions.WriteElement(MessageWriter, "ReadOnlyMaintenanceLink", ReadOnlyMaintenanceLink);
                    XmlWriterExtensions.WriteElement(MessageWriter, "RecycleBinCleanupEnabled", webApplication.RecycleBinCleanupEnabled);
                    XmlWriterExtensions.WriteElement(MessageWriter, "RecycleBinEnabled", webApplication.RecycleBinEnabled);
                    XmlWriterExtensions.WriteElement(MessageWriter, "RecycleBinRetentionPeriod", webApplication.RecycleBinRetentionPeriod);
                    XmlWriterExtensions.WriteElement(MessageWriter, "RenderingFromMetainfoEnabled", webApplication.RenderingFromMetainfoEnabled);
                    XmlWriterExtensions.WriteElement(MessageWriter, "ScopeExternalConnectionsToSiteSubscriptions", webApplication.ScopeExternalConnectionsToSiteSubscriptions);
                    XmlWriterExtensions.WriteElement(MessageWriter, "SecurityValidationEnabled", webApplication.FormDigestSettings.Enabled);
                    XmlWriterExtensions.WriteElement(MessageWriter, "SecurityValidationExpires", webApplication.FormDigestSettings.Expires);
                    // Minutes is the minutes component of the timeout, not its total: a 90-minute
                    // timeout, that is 1 hour 30 minutes, is written as 30.
                    XmlWriterExtensions.WriteElement(MessageWriter, "SecurityValidationTimeout", webApplication.FormDigestSettings.Timeout.Minutes);
                    XmlWriterExtensions.WriteElement(MessageWriter, "SendLoginCredentialsByEmail", webApplication.SendLoginCredentialsByEmail);
                    XmlWriterExtensions.WriteElement(MessageWriter, "SecondStageRecycleBinQuota", webApplication.SecondStageRecycleBinQuota);

                    XmlWriterExtensions.WriteElement(MessageWriter, "SelfServiceCreateIndividualSite", SelfServiceCreateIndividualSite);
                    XmlWriterExtensions.WriteElement(MessageWriter, "SelfServiceCreationParentSiteUrl", SelfServiceCreationParentSiteUrl);
                    XmlWriterExtensions.WriteElement(MessageWriter, "SelfServiceCreationQuotaTemplate", SelfServiceCreationQuotaTemplate);
                    XmlWriterExtensions.WriteElement(MessageWriter, "SelfServiceSiteCreationEnabled", webApplication.SelfServiceSiteCreationEnabled);
                    XmlWriterExtensions.WriteElement(MessageWriter, "SelfServiceSiteCustomFormUrl", SelfServiceSiteCustomFormUrl);
                    XmlWriterExtensions.WriteElement(MessageWriter, "SendLoginCredentialsByEmail", webApplication.SendLoginCredentialsByEmail);
                    XmlWriterExtensions.WriteElement(MessageWriter, "SendSiteUpgradeEmails", SendSiteUpgradeEmails);
                    XmlWriterExtensions.WriteElement(MessageWriter, "SendUnusedSiteCollectionNotifications", webApplication.SendUnusedSiteCollectionNotifications);
                    // Dereferences the proxy group without a null check. An exception here goes to
                    // the method's outer catch, so success stays false and neither the later
                    // elements nor the alternate URLs are written.
                    XmlWriterExtensions.WriteElement(MessageWriter, "ServiceApplicationProxyGroupName", webApplication.ServiceApplicationProxyGroup.Name);
                    XmlWriterExtensions.WriteElement(MessageWriter, "ShowStartASiteMenuItem", ShowStartASiteMenuItem);
                    XmlWriterExtensions.WriteElement(MessageWriter, "SiteDataServersCount", webApplication.SiteDataServers.Count);
                    // Counts the site collections of the web application.
                    XmlWriterExtensions.WriteElement(MessageWriter, "SitesCount", webApplication.Sites.Count);
                    XmlWriterExtensions.WriteElement(MessageWriter, "Status", webApplication.Status.ToString());
                    XmlWriterExtensions.WriteElement(MessageWriter, "StorageMetricsProcessingDuration", webApplication.StorageMetricsProcessingDuration);
                    XmlWriterExtensions.WriteElement(MessageWriter, "SuiteBarBrandingElementHtml", SuiteBarBrandingElementHtml);
                    XmlWriterExtensions.WriteElement(MessageWriter, "TypeName", webApplication.TypeName);
                    XmlWriterExtensions.WriteElement(MessageWriter, "UnthrottledPrivilegedOperationWindowEnabled", webApplication.UnthrottledPrivilegedOperationWindowEnabled);
                    XmlWriterExtensions.WriteElement(MessageWriter, "UnusedSiteNotificationPeriod", webApplication.UnusedSiteNotificationPeriod);
                    XmlWriterExtensions.WriteElement(MessageWriter, "UpgradeEvalSitesRetentionDays", UpgradeEvalSitesRetentionDays);
                    XmlWriterExtensions.WriteElement(MessageWriter, "UpgradeMaintenanceLink", UpgradeMaintenanceLink);
                    XmlWriterExtensions.WriteElement(MessageWriter, "UpgradeReminderDelay", UpgradeReminderDelay);
                    XmlWriterExtensions.WriteElement(MessageWriter, "UseClaimsAuthentication", webApplication.UseClaimsAuthentication);
                    XmlWriterExtensions.WriteElement(MessageWriter, "UseExternalUrlZoneForAlerts", UseExternalUrlZoneForAlerts);
                    XmlWriterExtensions.WriteElement(MessageWriter, "UserDefinedWorkflowsEnabled", webApplication.UserDefinedWorkflowsEnabled);
                    XmlWriterExtensions.WriteElement(MessageWriter, "UserPhotoErrorExpiration", UserPhotoErrorExpiration);
                    XmlWriterExtensions.WriteElement(MessageWriter, "UserPhotoExpiration", UserPhotoExpiration);
                    XmlWriterExtensions.WriteElement(MessageWriter, "UserPhotoImportEnabled", UserPhotoImportEnabled);
                    XmlWriterExtensions.WriteElement(MessageWriter, "UserPhotoOnlineImportEnabled", UserPhotoOnlineImportEnabled);
                    XmlWriterExtensions.WriteElement(MessageWriter, "WebServiceName", webApplication.WebService.DisplayName);

                    // The alternate URLs have their own try. A failure while listing them still
                    // closes the AlterNateURLs element in the finally and lets the method report
                    // success.
                    try
                    {
                        MessageWriter.WriteStartElement("AlterNateURLs");

                        // A null or empty collection produces an empty AlterNateURLs element.
                        if (webApplication.AlternateUrls != null && webApplication.AlternateUrls.Count > 0)
                        {
                            foreach (SPAlternateUrl alternateUrl in webApplication.AlternateUrls)
                            {
                                // Each entry contributes its incoming URL as one AlternateURL
                                // element.
                                XmlWriterExtensions.WriteElement(MessageWriter, "AlternateURL", alternateUrl.IncomingUrl);
                            }
                        }
                    }
                    catch (Exception excep)
                    {
                        ErrorLogHost.ErrorLogger.GetInstance().LogError("WebApplicationDataCollector", "Collecting WebApplication General data with AlterNateURLs ", new string[] { excep.Message });
                    }
                    finally
                    {
                        MessageWriter.WriteEndElement();
                    }

                    // Reached only when every write above has succeeded, apart from alternate URL
                    // errors, which are handled locally.
                    success = true;
                }
                catch (Exception excep)
                {
                    // Any earlier failure stops the remaining elements, is logged, and leaves
                    // success false. Elements already written stay in the output.
                    ErrorLogHost.ErrorLogger.GetInstance().LogError("WebApplicationDataCollector", "Collecting General data", new string[] { excep.Message });
                }

            }

            return success;
        }
        /// <summary>
        /// Collects the content databases of the web application.
        /// </summary>
        /// <param name="contentdatabases"></param>
        /// <returns></returns>
        private bool CollectData(SPContentDatabaseCollection contentdatabases)
        {

            // Content database writer; it returns true whether or not every database was written.
            try
            {
                // Closed in the outer finally, so the ContentDatabases element stays balanced even
                // if enumerating the collection fails.
                MessageWriter.WriteStartElement("ContentDatabases");

                foreach (SPContentDatabase contentDatabase in contentdatabases)
                {
                    // Each database has its own try: a failing property read is logged and the
                    // loop continues with the next database.
                    try
                    {
                        /* SharePoint content database information that we need to collect for the web application
                        * ----------------------------------------------------------------------
                        */

                        MessageWriter.WriteStartElement("ContentDatabase");

                        XmlWriterExtensions.WriteElement(MessageWriter, "Name", contentDatabase.Name);
                        XmlWriterExtensions.WriteElement(MessageWriter, "Id", contentDatabase.Id.ToString());
                        XmlWriterExtensions.WriteElement(MessageWriter, "Status", contentDatabase.Status.ToString());
                        XmlWriterExtensions.WriteElement(MessageWriter, "Server", contentDatabase.Server);
                        XmlWriterExtensions.WriteElement(MessageWriter, "ExistsInFarm", contentDatabase.ExistsInFarm);
                        XmlWriterExtensions.WriteElement(MessageWriter, "AttachedToFarm", contentDatabase.IsAttachedToFarm);
                        XmlWriterExtensions.WriteElement(MessageWriter, "SiteCount", contentDatabase.CurrentSiteCount);
                        XmlWriterExtensions.WriteElement(MessageWriter, "MaximumNumberofSites", contentDatabase.MaximumSiteCount);
                        // The disk size is turned into text and parsed as a long, so WriteElement
                        // receives a long. A value beyond long.MaxValue would make long.Parse
                        // throw, and the catch below would log it.
                        XmlWriterExtensions.WriteElement(MessageWriter, "DiskSizeRequiredForBackup", long.Parse(contentDatabase.DiskSizeRequired.ToString()));

                    }
                    catch (Exception excep)
                    {
                        ErrorLogHost.ErrorLogger.GetInstance().LogError("WebApplicationDataCollector", "Collecting ContentDatabase data", new string[] { excep.Message });
                    }
                    finally
                    {
                        // Closes this database's ContentDatabase element even when a property read
                        // failed, so partial records stay well formed.
                        MessageWriter.WriteEndElement();
                    }
                }

            }
            catch (Exception excep)
            {
                ErrorLogHost.ErrorLogger.GetInstance().LogError("WebApplicationDataCollector", "Enumerating ContentDatabase", new string[] { excep.Message });
            }
            finally
            {
                MessageWriter.WriteEndElement();
            }

            return true;
        }
        /// <summary>
        /// Collects the application pool of the web application.
        /// </summary>
        /// <param name="applicationPool"></param>
        /// <returns></returns>
        private bool CollectData(SPApplicationPool applicationPool)
        {

            // Application pool writer; it returns true even when a property read fails, and the
            // failure is only logged.
            try
            {
                // If applicationPool is null, reading Name throws after the element is opened, and
                // the finally still closes the partly written ApplicationPool element.
                MessageWriter.WriteStartElement("ApplicationPool");
                XmlWriterExtensions.WriteElement(MessageWriter, "Name", applicationPool.Name);
                XmlWriterExtensions.WriteElement(MessageWriter, "DisplayName", applicationPool.DisplayName);
                XmlWriterExtensions.WriteElement(MessageWriter, "Id", applicationPool.Id.ToString());
                XmlWriterExtensions.WriteElement(MessageWriter, "Status", applicationPool.Status.ToString());
                XmlWriterExtensions.WriteElement(MessageWriter, "UserName", applicationPool.Username);
                XmlWriterExtensions.WriteElement(MessageWriter, "Version", applicationPool.Version);
                XmlWriterExtensions.WriteElement(MessageWriter, "TypeName", applicationPool.TypeName);
            }
            catch (Exception excep)
            {
                ErrorLogHost.ErrorLogger.GetInstance().LogError("WebApplicationDataCollector", "AppPool", new string[] { excep.Message });
            }
            finally
            {
                MessageWriter.WriteEndElement();
            }

            return true;
        }
        /// <summary>
        /// Collects the features of the web application.
        /// </summary>
        /// <param name="features"></param>
        /// <returns></returns>
        private bool CollectData(SPFeatureCollection features)
        {
            // A null collection writes no Features element at all; the method returns true either
            // way.
            if (features != null)
            {
                try
                {
                    MessageWriter.WriteStartElement("Features");
                    // The culture for feature titles and descriptions comes from the server's
                    // global language, or from the current UI culture when GetSharePointLocaleId
                    // falls back. An LCID that CultureInfo cannot map throws here, and the outer
                    // catch logs it.
                    CultureInfo culture = new CultureInfo(this.GetSharePointLocaleId());

                    // Each feature has its own try, so a definition that cannot be read leaves a
                    // partial Feature element and the loop moves on.
                    foreach (SPFeature feat in features)
                    {
                        try
                        {
                            MessageWriter.WriteStartElement("Feature");
                            // If Definition is null, the next line throws, and the error is logged
                            // for this feature only.
                            SPFeatureDefinition featDef = feat.Definition;
                            SPFeatureDependencyCollection featDep = featDef.ActivationDependencies;

                            XmlWriterExtensions.WriteElement(MessageWriter, "ActivateOnDefault", featDef.ActivateOnDefault);
                            XmlWriterExtensions.WriteElement(MessageWriter, "AlwaysForceInstall", featDef.AlwaysForceInstall.ToString());
                            XmlWriterExtensions.WriteElement(MessageWriter, "AutoActivateInCentralAdmin", featDef.AutoActivateInCentralAdmin);

                            List<string> features1 = new List<string>();

                            // Dependency ids are resolved to display names through the farm's
                            // feature definitions. The names are joined with the "\r\n,"
                            // separator, and a feature with no dependencies gives an empty string.
                            foreach (SPFeatureDependency fd in featDep)
                            {
                                features1.Add(featDef.Farm.FeatureDefinitions[fd.FeatureId].DisplayName);
                            }

                            XmlWriterExtensions.WriteElement(MessageWriter, "ActivationDependencyFeature", string.Join("\r\n,", features1.ToArray()));
                            XmlWriterExtensions.WriteElement(MessageWriter, "CompatibilityLevel", string.Empty);
                            XmlWriterExtensions.WriteElement(MessageWriter, "DefaultResourceFile", featDef.DefaultResourceFile);
                            XmlWriterExtensions.WriteElement(MessageWriter, "DisplayName", featDef.DisplayName);
                            XmlWriterExtensions.WriteElement(MessageWriter, "Description", featDef.GetDescription(culture));
                            // FolderName is filled from DisplayName, and CompatibilityLevel is
                            // written empty for every feature.
                            XmlWriterExtensions.WriteElement(MessageWriter, "FolderName", featDef.DisplayName);
                            XmlWriterExtensions.WriteElement(MessageWriter, "Hidden", featDef.Hidden);
                            XmlWriterExtensions.WriteElement(MessageWriter, "Id", featDef.Id.ToString());
                            XmlWriterExtensions.WriteElement(MessageWriter, "Name", featDef.GetTitle(culture));
                            XmlWriterExtensions.WriteElement(MessageWriter, "Scope", feat.FeatureDefinitionScope.ToString());
                            XmlWriterExtensions.WriteElement(MessageWriter, "Status", featDef.Status.ToString());
                            XmlWriterExtensions.WriteElement(MessageWriter, "Version", featDef.Version.Major + "." + featDef.Version.Minor);

                        }
                        catch (Exception excep)
                        {
                            ErrorLogHost.ErrorLogger.GetInstance().LogError("WebApplicationDataCollector", "Collecting Features data", new string[] { excep.Message });
                        }
                        finally
                        {
                            MessageWriter.WriteEndElement();
                        }
                    }
                }
                catch (Exception excep)
                {
                    ErrorLogHost.ErrorLogger.GetInstance().LogError("WebApplicationDataCollector", "Enumarating Features", new string[] { excep.Message });
                }
                finally
                {
                    // Closes the Features element after the loop, including when enumeration fails
                    // partway.
                    MessageWriter.WriteEndElement();
                }
            }

            return true;
        }
        /// <summary>
        /// Gets the locale id of the SharePoint server, or of the current UI culture when it is not available.
        /// </summary>
        /// <returns></returns>
        internal int GetSharePointLocaleId()
        {
            // Returns the LCID of the server's global language, or the current UI culture's LCID
            // if reading it throws; the fallback is logged.
            int language = 0;
            try
            {
                // If GlobalServerLanguage is null, this access throws a NullReferenceException,
                // and the catch supplies the fallback.
                language = SPRegionalSettings.GlobalServerLanguage.LCID;
            }
            catch (Exception excep)
            {
                language = CultureInfo.CurrentUICulture.LCID;

                ErrorLogHost.ErrorLogger.GetInstance().LogError("WebApplicationDataCollector", "GetSharePointLocaleID", new string[] { excep.Message });
            }

            // Both paths assign language, so the initial 0 is never returned; the features writer
            // passes the value to the CultureInfo constructor.
            return language;
        }
    }
}
