/*
 * Gathers the configuration of one SharePoint web application and writes it as XML to the
 * collector's output stream. OnCollect looks up the web application by the id in the settings,
 * opens a Data element holding a Scope marker and a WebApplication element, then fills that
 * element in a fixed order: general settings, the application pool, and then content databases,
 * features and site pages, each only when CollectionScope asks for it. Between stages it sends
 * progress messages tagged with the job id. The shared writer, the settings and the
 * currentWebApplication field tie the methods together; the field is set while collecting, read by
 * several properties, and cleared when collection ends. Each helper catches and logs its own
 * exceptions so that one failing section does not stop the others, and OnCollect always flushes
 * and closes the writer and rewinds the message stream at the end.
 */
namespace Collectors
{
    using Microsoft.SharePoint;
    using Microsoft.SharePoint.Administration;
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Data.SqlClient;
    using System.Globalization;
    using System.Linq;
    using Infrastructure;

    /// <summary>
    /// Collector for a single web application. The work runs through the OnCollect override, and
    /// the public properties are helpers that CollectGeneralSettings reads while writing the XML.
    /// </summary>
    internal class WebApplicationDataCollector : DataCollectorBase
    {
        /// <summary>
        /// The base receives the collector name and the settings, and a reference is also kept here
        /// because the collection methods read WebApplicationId, JobId, MaxPercentage and
        /// CollectionScope from it.
        /// </summary>
        internal WebApplicationDataCollector(CollectorSettings settings) : base("WebApplicationDataCollector", settings)
        {
            this.settings = settings;
        }

        /// <summary>
        /// Returns a fixed value and does not read the web application, so the matching element
        /// that CollectGeneralSettings writes is always false. The other constant properties below
        /// work the same way.
        /// </summary>
        public bool DocumentLibraryCalloutOfficeWebAppPreviewersDisabled
        {
            get
            {
                return false;
            }
        }

        public bool ForceseekEnabled
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// A fixed empty string, written as the MaxSizeForSelfServiceEvalSiteCreationMB element, so
        /// that element is always empty.
        /// </summary>
        public string MaxSizeForSelfServiceEvalSiteCreationMB
        {
            get
            {
                return "";
            }
        }

        /// <summary>
        /// A fixed empty string, so the ReadOnlyMaintenanceLink element is always written empty.
        /// </summary>
        public string ReadOnlyMaintenanceLink
        {
            get
            {
                return "";
            }
        }

        public bool SelfServiceCreateIndividualSite
        {
            get
            {
                return false;
            }
        }

        public string SelfServiceCreationParentSiteUrl
        {
            get
            {
                return "";
            }
        }

        public string SelfServiceCreationQuotaTemplate
        {
            get
            {
                return "";
            }
        }

        public string SelfServiceSiteCustomFormUrl
        {
            get
            {
                return "";
            }
        }

        /// <summary>
        /// A fixed false, written as the SendSiteUpgradeEmails element.
        /// </summary>
        public bool SendSiteUpgradeEmails
        {
            get
            {
                return false;
            }
        }

        public bool ShowStartASiteMenuItem
        {
            get
            {
                return false;
            }
        }

        public string UpgradeEvalSitesRetentionDays
        {
            get
            {
                return "";
            }
        }

        /// <summary>
        /// A fixed empty string, written as the SuiteBarBrandingElementHtml element.
        /// </summary>
        public string SuiteBarBrandingElementHtml
        {
            get
            {
                return "";
            }
        }

        public string UpgradeMaintenanceLink
        {
            get
            {
                return "";
            }
        }

        public string UpgradeReminderDelay
        {
            get
            {
                return "";
            }
        }

        public bool UseExternalUrlZoneForAlerts
        {
            get
            {
                return false;
            }
        }

        public string UserPhotoErrorExpiration
        {
            get
            {
                return "";
            }
        }

        public string UserPhotoExpiration
        {
            get
            {
                return "";
            }
        }

        /// <summary>
        /// A fixed false, written as the UserPhotoImportEnabled element; the other UserPhoto
        /// properties are also constants.
        /// </summary>
        public bool UserPhotoImportEnabled
        {
            get
            {
                return false;
            }
        }

        public bool UserPhotoOnlineImportEnabled
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Reads currentWebApplication, so it works only while a collection is running: OnCollect
        /// sets the field before collecting and sets it to null in its finally block, and reading
        /// this property outside that window throws NullReferenceException.
        /// </summary>
        public TimeSpan? ChangeLogRetentionPeriod
        {
            get
            {
                return this.currentWebApplication.ChangeLogRetentionPeriod;
            }
        }

        /// <summary>
        /// The web application's rights mask, wrapped in a nullable. CollectGeneralSettings writes
        /// it as UserPermission through ToString, which gives the names of the flags that are set.
        /// </summary>
        public SPBasePermissions? UserPermissions
        {
            get
            {
                return this.currentWebApplication.RightsMask;
            }
        }

        /// <summary>
        /// Depends on currentWebApplication, and CollectGeneralSettings reads it only after it has
        /// assigned that field.
        /// </summary>
        public string EmailFromAddress
        {
            get
            {
                return this.currentWebApplication.OutboundMailSenderAddress;
            }
        }

        /// <summary>
        /// Like EmailFromAddress, this depends on currentWebApplication being set before it is
        /// read.
        /// </summary>
        public string EmailReplyToAddress
        {
            get
            {
                return this.currentWebApplication.OutboundMailReplyToAddress;
            }
        }

        public SPOutboundMailServiceInstance OutboundSMTPServerInstance
        {
            get
            {
                return this.currentWebApplication.OutboundMailServiceInstance;
            }
        }

        /// <summary>
        /// Goes through the outbound mail service instance to its Server, so if that instance is
        /// null this throws NullReferenceException. It also needs currentWebApplication to be set.
        /// </summary>
        public string OutboundSMTPServer
        {
            get
            {
                return this.OutboundSMTPServerInstance.Server.Name;
            }
        }

        /// <summary>
        /// Runs the whole collection and returns the flag from the last stage that ran. The writer
        /// and the output message stream come from the base collector, and this method is the one
        /// that closes the writer.
        /// </summary>
        protected override bool OnCollect()
        {
            // Overwritten by each stage. CollectApplicationPool returns true on every path, so
            // once it has run the flag is true whatever CollectGeneralSettings reported, unless an
            // exception ends the sequence first.
            bool flag = false;
            // This lookup runs before any try block, so an exception here reaches the caller, and
            // the finally block that flushes and closes the writer does not run.
            this.currentWebApplication = SPWebService.ContentService.WebApplications[this.settings.WebApplicationId];
            try
            {
                try
                {
                    // The progress step. For any nonzero MaxPercentage the division and
                    // multiplication cancel out to 20: with 100 it is 100/5=20, 20/100=0.2 and
                    // 0.2*100=20; with 50 it is 10, then 0.2, then 20. When MaxPercentage is zero,
                    // float 0/0 gives NaN.
                    float num = this.settings.MaxPercentage / 5f / this.settings.MaxPercentage * 100f;
                    // The running progress value. It rises 20 before each of the four main stages,
                    // giving 20, 40, 60 and 80, and it rises even when the scope skips a stage.
                    float num2 = 0.0f;
                    // Opens the Data root element. The inner finally block closes only the
                    // WebApplication element, and the writer is closed after it.
                    this.writer.WriteStartElement("Data");
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "Scope", "WebApplication");
                    try
                    {
                        try
                        {
                            // Progress is raised before the stage runs, but the status message is
                            // sent only after the stage returns.
                            num2 += num;
                            this.writer.WriteStartElement("WebApplication");
                            // Must run before the properties that read currentWebApplication are
                            // used. The call also writes the title, zone and all other general
                            // settings as direct children of the WebApplication element.
                            flag = this.CollectGeneralSettings(this.currentWebApplication);
                            this.SendProcessStatus("Collecting Web Application configuration settings...", num2.ToString(), this.settings.MaxPercentage.ToString(), this.settings.JobId);
                            num2 += num;
                            // Passed on without a null check; CollectApplicationPool handles a
                            // failing read by logging it and still closing its element.
                            SPApplicationPool applicationPool = this.currentWebApplication.ApplicationPool;
                            flag = this.CollectApplicationPool(applicationPool);
                            this.SendProcessStatus("Collecting applicationpool's in Web Application...", num2.ToString(), this.settings.MaxPercentage.ToString(), this.settings.JobId);
                            num2 += num;
                            // Content databases are collected when the scope holds either "Full"
                            // or "ContentDatabases"; otherwise the stage is skipped, but progress
                            // has already advanced.
                            if (this.settings.CollectionScope.Contains("Full") || this.settings.CollectionScope.Contains("ContentDatabases"))
                            {
                                SPContentDatabaseCollection contentDatabases = this.currentWebApplication.ContentDatabases;
                                flag = this.CollectContentDatabases(contentDatabases);
                                this.SendProcessStatus("Collecting content databases in Web Application...", num2.ToString(), this.settings.MaxPercentage.ToString(), this.settings.JobId);
                            }
                            num2 += num;
                            // The same scope test for features. If this is skipped, the flag keeps
                            // the value from an earlier stage.
                            if (this.settings.CollectionScope.Contains("Full") || this.settings.CollectionScope.Contains("Features"))
                            {
                                SPFeatureCollection features = this.currentWebApplication.Features;
                                flag = this.CollectFeatures(features);
                                this.SendProcessStatus("Collecting feature's in Web Application...", num2.ToString(), this.settings.MaxPercentage.ToString(), this.settings.JobId);
                            }
                            // Site pages have no progress step and no status message of their own.
                            // The SitePages element wraps every SitePage written for every
                            // database.
                            if (this.settings.CollectionScope.Contains("Full") || this.settings.CollectionScope.Contains("SitePages"))
                            {
                                this.writer.WriteStartElement("SitePages");
                                SPContentDatabaseCollection contentDatabases2 = this.currentWebApplication.ContentDatabases;
                                // Every site of the web application is queried once per content
                                // database, so 2 databases and 3 sites make 6 queries. The SQL
                                // filters on SiteId, so a database with no AllDocs rows for that
                                // site adds nothing.
                                foreach (SPContentDatabase sPContentDatabase in contentDatabases2)
                                {
                                    string dataServiceConnnection = sPContentDatabase.DatabaseConnectionString;
                                    foreach (SPSite sPSite in this.currentWebApplication.Sites)
                                    {
                                        // The return value is ignored; CollectSitePages logs its
                                        // own failures and returns false on every path.
                                        this.CollectSitePages(dataServiceConnnection, sPSite.ID, sPSite.Url, sPSite.ServerRelativeUrl);
                                        // Each SPSite handed out by the Sites enumeration is
                                        // disposed once its pages have been written.
                                        sPSite.Dispose();
                                    }
                                }
                                this.writer.WriteEndElement();
                            }
                        }
                        catch (Exception ex)
                        {
                            // An exception in any stage ends the remaining stages. Only the
                            // message is logged, and the finally block below still closes the
                            // WebApplication element.
                            DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebApplicationDataCollector", "OnCollect", new string[]
                            {
                        ex.Message
                            });
                        }
                    }
                    finally
                    {
                        // Cleared here so that properties reading the field cannot use a web
                        // application from a finished run.
                        this.currentWebApplication = null;
                        // Closes the WebApplication element opened inside the try. It runs even
                        // when a stage throws, which keeps the element nesting balanced.
                        this.writer.WriteEndElement();
                    }
                }
                catch (Exception ex2)
                {
                    // Catches failures from writing the Data element or the Scope marker, and
                    // anything the inner finally block throws.
                    DiagnosticsHost.ErrorLogHost.GetInstance().LogError("All WebApplication Collection", "OnCollect", new string[]
                    {
                ex2.Message
                    });
                }
            }
            finally
            {
                // Flushing and closing always happen, so the stream holds everything that was
                // written even when collection failed partway through.
                this.writer.Flush();
                this.writer.Close();
                // Rewinds the message stream so that a reader of the output message starts at the
                // beginning of the XML rather than at its end.
                this.outputMessage.MessageStream.Position = 0L;
            }
            return flag;
        }

        /// <summary>
        /// Reads the .aspx rows of one site straight from the AllDocs table of the given content
        /// database and writes one SitePage element for each row. It returns false on every path.
        /// </summary>
        private bool CollectSitePages(string connectionString, Guid siteId, string siteUrl, string serverRelativeUrl)
        {
            bool result = false;
            try
            {
                using (SqlConnection sqlConnection = new SqlConnection(connectionString))
                {
                    // DISTINCT applies to the whole selected row. The column order here fixes the
                    // row indexes used below: 0 DirName, 1 LeafName, 2 SetupPathUser, 3
                    // TimeCreated, 4 TimeLastModified, 5 Size, 7 WebId, 9 Id.
                    SqlCommand selectCommand = new SqlCommand("SELECT distinct DirName, LeafName,SetupPathUser,TimeCreated,TimeLastModified,Size, SiteId,WebId,Extension,Id FROM AllDocs WHERE (Extension = 'aspx') and (SiteId=@SiteId)", sqlConnection);
                    // The site id goes in as a parameter rather than being built into the SQL
                    // text.
                    selectCommand.Parameters.AddWithValue("@SiteId", siteId);
                    sqlConnection.Open();
                    SqlDataAdapter sqlDataAdapter = new SqlDataAdapter(selectCommand);
                    DataSet dataSet = new DataSet();
                    // Fill loads every matching row into memory before any XML is written.
                    sqlDataAdapter.Fill(dataSet);
                    foreach (DataTable dataTable in dataSet.Tables)
                    {
                        foreach (DataRow dataRow in dataTable.Rows)
                        {
                            // The indexes follow the SELECT list. SiteId and Extension (columns 6
                            // and 8) are not read back, because the SiteId written later is the
                            // method argument.
                            string value = dataRow[0].ToString();
                            string value2 = dataRow[1].ToString();
                            string value3 = dataRow[2].ToString();
                            string value4 = dataRow[3].ToString();
                            string value5 = dataRow[4].ToString();
                            string value6 = dataRow[7].ToString();
                            string value7 = dataRow[9].ToString();
                            // Converts bytes to kilobytes and rounds to two places: Size 3584
                            // gives 3.5, and 1000 gives 0.9765625, which rounds to 0.98.
                            // Convert.ToInt32 throws OverflowException for sizes above int range,
                            // and the catch below stops that site's pages at that point.
                            double num = (double)System.Convert.ToInt32(dataRow[5]) / 1024;
                            double value8 = System.Math.Round(num, 2);
                            this.writer.WriteStartElement("SitePage");
                            Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "Id", value7);
                            // The title is the file name up to its first dot, so "Home.aspx"
                            // becomes "Home" and "a.b.aspx" becomes "a".
                            Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "SitePageTitle", value2.Split(new char[]
                            {
                                '.'
                            })[0]);
                            // Joins the directory and the file name with a slash, so
                            // "sites/team/SitePages" and "Home.aspx" give
                            // "sites/team/SitePages/Home.aspx".
                            Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "SitePageUrl", string.Format("{0}/{1}", value, value2));
                            // The Author element takes the SetupPathUser column as it is.
                            Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "Author", value3);
                            Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "CreatedOn", value4);
                            Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "LastModified", value5);
                            Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "Size", value8.ToString());
                            Infrastructure.XmlElementWriter.WriteElement<Guid>(this.writer, "SiteId", siteId);
                            Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "WebId", value6);
                            Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "ServerRelativeUrl", serverRelativeUrl);
                            Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "SiteCollectionUrl", siteUrl);
                            this.writer.WriteEndElement();
                        }
                        // Each table is disposed after its rows are written, and the data set
                        // after all of its tables.
                        dataTable.Dispose();
                    }
                    dataSet.Dispose();
                    sqlConnection.Close();
                }
            }
            catch (Exception ex)
            {
                // A failure logs only the exception message, and the method still returns false.
                // Rows written before the failure stay in the output.
                DiagnosticsHost.ErrorLogHost.GetInstance().LogError("SiteCollectionDataCollector", "Collecting Site pages", new string[]
                {
            ex.Message
                });
            }
            return result;
        }

        /// <summary>
        /// Writes the general settings of a web application as flat elements under the current
        /// element, and records it in currentWebApplication for the properties that read that
        /// field. Returns true only when everything through the alternate URLs section is written
        /// without an exception reaching the outer catch; a null web application writes nothing and
        /// returns false.
        /// </summary>
        private bool CollectGeneralSettings(SPWebApplication webApplication)
        {
            bool result = false;
            if (webApplication != null)
            {
                try
                {
                    // Must be set before EmailFromAddress, EmailReplyToAddress and UserPermissions
                    // are read further down.
                    this.currentWebApplication = webApplication;
                    // Defaults for when the web application has none of the five zones checked
                    // below: Zone "", port 0, host "", all flags false, and provider "Kerberos".
                    bool allowAnonomous = false;
                    bool useSecuritySocketLayer = false;
                    bool enableClientIntegration = false;
                    bool useBasicAuthentication = false;
                    int portNumber = 0;
                    string zone = "";
                    string authenticationMode = "";
                    string authenticationProvider = "Kerberos";
                    string hostName = "";
                    // The Central Administration application gets its title from the root web at
                    // its default-zone URL, opened and disposed here; any other web application
                    // uses its Name.
                    if (webApplication.IsAdministrationWebApplication)
                    {
                        using (SPSite sPSite = new SPSite(webApplication.GetResponseUri(SPUrlZone.Default).ToString()))
                        {
                            using (SPWeb sPWeb = sPSite.OpenWeb())
                            {
                                Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "Title", sPWeb.Title);
                            }
                        }
                    }
                    else
                    {
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "Title", webApplication.Name);
                    }
                    // The job id is repeated inside the data so the XML can be matched to its job.
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "JobId", this.settings.JobId);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "DisplayName", webApplication.DisplayName);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "Id", webApplication.Id.ToString());
                    Infrastructure.XmlElementWriter.WriteElement<long>(this.writer, "Version", webApplication.Version);
                    // Only one zone is reported: the first one present in the order Default,
                    // Custom, Extranet, Internet, Intranet. A web application with both Default
                    // and Internet zones reports only Default.
                    if (webApplication.IisSettings.ContainsKey(SPUrlZone.Default))
                    {
                        zone = "Default";
                        allowAnonomous = webApplication.IisSettings[SPUrlZone.Default].AllowAnonymous;
                        // The provider starts as "Kerberos" and becomes "NTLM" only when this zone
                        // has Kerberos disabled.
                        if (webApplication.IisSettings[SPUrlZone.Default].DisableKerberos)
                        {
                            authenticationProvider = "NTLM";
                        }
                        if (webApplication.IisSettings[SPUrlZone.Default].EnableClientIntegration)
                        {
                            enableClientIntegration = true;
                        }
                        if (webApplication.IisSettings[SPUrlZone.Default].UseBasicAuthentication)
                        {
                            useBasicAuthentication = true;
                        }
                        hostName = webApplication.GetResponseUri(SPUrlZone.Default).Host;
                        portNumber = webApplication.GetResponseUri(SPUrlZone.Default).Port;
                        // The URI is lowercased before the scheme test, so an upper-case scheme
                        // still counts as SSL.
                        useSecuritySocketLayer = webApplication.GetResponseUri(SPUrlZone.Default).AbsoluteUri.ToLower().StartsWith("https://");
                    }
                    else if (webApplication.IisSettings.ContainsKey(SPUrlZone.Custom))
                    {
                        // Same logic as the Default branch, applied to the Custom zone.
                        zone = "Custom";
                        allowAnonomous = webApplication.IisSettings[SPUrlZone.Custom].AllowAnonymous;
                        if (webApplication.IisSettings[SPUrlZone.Custom].DisableKerberos)
                        {
                            authenticationProvider = "NTLM";
                        }
                        if (webApplication.IisSettings[SPUrlZone.Custom].EnableClientIntegration)
                        {
                            enableClientIntegration = true;
                        }
                        if (webApplication.IisSettings[SPUrlZone.Custom].UseBasicAuthentication)
                        {
                            useBasicAuthentication = true;
                        }
                        hostName = webApplication.GetResponseUri(SPUrlZone.Custom).Host;
                        portNumber = webApplication.GetResponseUri(SPUrlZone.Custom).Port;
                        useSecuritySocketLayer = webApplication.GetResponseUri(SPUrlZone.Custom).AbsoluteUri.ToLower().StartsWith("https://");
                    }
                    else if (webApplication.IisSettings.ContainsKey(SPUrlZone.Extranet))
                    {
                        // Same logic as the Default branch, applied to the Extranet zone.
                        zone = "Extranet";
                        allowAnonomous = webApplication.IisSettings[SPUrlZone.Extranet].AllowAnonymous;
                        if (webApplication.IisSettings[SPUrlZone.Extranet].DisableKerberos)
                        {
                            authenticationProvider = "NTLM";
                        }
                        if (webApplication.IisSettings[SPUrlZone.Extranet].EnableClientIntegration)
                        {
                            enableClientIntegration = true;
                        }
                        if (webApplication.IisSettings[SPUrlZone.Extranet].UseBasicAuthentication)
                        {
                            useBasicAuthentication = true;
                        }
                        hostName = webApplication.GetResponseUri(SPUrlZone.Extranet).Host;
                        portNumber = webApplication.GetResponseUri(SPUrlZone.Extranet).Port;
                        useSecuritySocketLayer = webApplication.GetResponseUri(SPUrlZone.Extranet).AbsoluteUri.ToLower().StartsWith("https://");
                    }
                    else if (webApplication.IisSettings.ContainsKey(SPUrlZone.Internet))
                    {
                        // Same logic as the Default branch, applied to the Internet zone.
                        zone = "Internet";
                        allowAnonomous = webApplication.IisSettings[SPUrlZone.Internet].AllowAnonymous;
                        if (webApplication.IisSettings[SPUrlZone.Internet].DisableKerberos)
                        {
                            authenticationProvider = "NTLM";
                        }
                        if (webApplication.IisSettings[SPUrlZone.Internet].EnableClientIntegration)
                        {
                            enableClientIntegration = true;
                        }
                        if (webApplication.IisSettings[SPUrlZone.Internet].UseBasicAuthentication)
                        {
                            useBasicAuthentication = true;
                        }
                        hostName = webApplication.GetResponseUri(SPUrlZone.Internet).Host;
                        portNumber = webApplication.GetResponseUri(SPUrlZone.Internet).Port;
                        useSecuritySocketLayer = webApplication.GetResponseUri(SPUrlZone.Internet).AbsoluteUri.ToLower().StartsWith("https://");
                    }
                    else if (webApplication.IisSettings.ContainsKey(SPUrlZone.Intranet))
                    {
                        // Same logic as the Default branch, applied to the Intranet zone.
                        zone = "Intranet";
                        allowAnonomous = webApplication.IisSettings[SPUrlZone.Intranet].AllowAnonymous;
                        if (webApplication.IisSettings[SPUrlZone.Intranet].DisableKerberos)
                        {
                            authenticationProvider = "NTLM";
                        }
                        if (webApplication.IisSettings[SPUrlZone.Intranet].EnableClientIntegration)
                        {
                            enableClientIntegration = true;
                        }
                        if (webApplication.IisSettings[SPUrlZone.Intranet].UseBasicAuthentication)
                        {
                            useBasicAuthentication = true;
                        }
                        hostName = webApplication.GetResponseUri(SPUrlZone.Intranet).Host;
                        portNumber = webApplication.GetResponseUri(SPUrlZone.Intranet).Port;
                        useSecuritySocketLayer = webApplication.GetResponseUri(SPUrlZone.Intranet).AbsoluteUri.ToLower().StartsWith("https://");
                    }
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "Zone", zone);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "AllowAnonomous", allowAnonomous);
                    // Nothing assigns authenticationMode after its declaration, so this element is
                    // always empty.
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "AuthenticationMode", authenticationMode);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "AuthenticationProvider", authenticationProvider);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "HostName", hostName);
                    Infrastructure.XmlElementWriter.WriteElement<int>(this.writer, "PortNumber", portNumber);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "UseSecuritySocketLayer", useSecuritySocketLayer);
                    Infrastructure.XmlElementWriter.WriteElement<int>(this.writer, "DefaultTimeZone", webApplication.DefaultTimeZone);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "DefaultQuotaTemplate", webApplication.DefaultQuotaTemplate);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "AlertsEnabled", webApplication.AlertsEnabled);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "AlertsLimited", webApplication.AlertsLimited);
                    Infrastructure.XmlElementWriter.WriteElement<int>(this.writer, "MaximumAlerts", webApplication.AlertsMaximum);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "RSSFeedsEnabled", webApplication.SyndicationEnabled);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "BlogAPIEnabled", webApplication.MetaWeblogEnabled);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "BlogAPIAuthenticationEnabled", webApplication.MetaWeblogAuthenticationEnabled);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "EmailFromAddress", this.EmailFromAddress);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "EmailReplyToAddress", this.EmailReplyToAddress);
                    // The element name differs from the property it reads; the same property is
                    // written again later under its own name, InheritDataRetrievalSettings.
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "InheritCentralAdministrationApplicationSettings", webApplication.InheritDataRetrievalSettings);
                    // An empty string when the web application has no application pool.
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "ApplicationPoolId", (webApplication.ApplicationPool != null) ? webApplication.ApplicationPool.Id.ToString() : "");
                    // When there is no data retrieval provider, the same five element names are
                    // still written with empty values, so every output has the same element set.
                    if (webApplication.DataRetrievalProvider != null)
                    {
                        // Joins the OLE DB providers with a carriage return, a line feed and a
                        // comma, so ["a","b"] becomes "a\r\n,b". A null provider list gives an
                        // empty string.
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "DataRetrievalService", string.Join("\r\n,", (webApplication.DataRetrievalProvider.OleDbProviders != null) ? webApplication.DataRetrievalProvider.OleDbProviders.ToArray<string>() : new string[0]));
                        Infrastructure.XmlElementWriter.WriteElement<int>(this.writer, "LimitResponseSize", webApplication.DataRetrievalProvider.MaximumResponseSize);
                        Infrastructure.XmlElementWriter.WriteElement<int>(this.writer, "DataSouceTimeout", webApplication.DataRetrievalProvider.RequestTimeout);
                        Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "ServiceEnabled", webApplication.DataRetrievalProvider.Enabled);
                        Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "UpdateSupportEnabled", webApplication.DataRetrievalProvider.UpdateAllowed);
                    }
                    else
                    {
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "DataRetrievalService", "");
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "LimitResponseSize", "");
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "DataSouceTimeout", "");
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "ServiceEnabled", "");
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "UpdateSupportEnabled", "");
                    }
                    // Only the Days part of the period is written, so 30 days and 12 hours is
                    // written as 30. The full TimeSpan is written again further down as
                    // UnusedSiteNotificationPeriod.
                    Infrastructure.XmlElementWriter.WriteElement<int>(this.writer, "SendNotificationsAfter", webApplication.UnusedSiteNotificationPeriod.Days);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "UnconfirmedSiteCollectionDeletionEnabled", webApplication.AutomaticallyDeleteUnusedSiteCollections);
                    Infrastructure.XmlElementWriter.WriteElement<int>(this.writer, "NumberofNotificationBeforeDeletion", webApplication.UnusedSiteNotificationsBeforeDeletion);
                    // Like several others below, this element is written with a fixed empty value
                    // and no setting is read for it.
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "AllowSharePointDesignertobeusedinthisWebApplication", "");
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "AllowSiteCollectionAdministratorstoDetachPages", "");
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "AllowSiteCollectionAdministratorstoCustomizeMasterPagesandLayoutPages", "");
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "AllowSiteCollectionAdministratorstoseetheURLStructureoftheirWebSite", "");
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "SelfServiceSiteCreatingEnabled", webApplication.SelfServiceSiteCreationEnabled);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "RequireSecondaryContact", webApplication.RequireContactForSelfServiceSiteCreation);
                    // Reads RightsMask through the UserPermissions property, which is why
                    // currentWebApplication had to be set at the start.
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "UserPermission", this.UserPermissions.ToString());
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "AllowWebPartsToCommunicate", webApplication.AllowPartToPartCommunication);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "AllowAccessToWebPartCatalog", webApplication.AllowAccessToWebPartCatalog);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "AllowContributorsToEditScriptableWebParts", "");
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "AllowClientObjectModelRequiresUserRemoteAPIsPermission", "");
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "EnableClientIntegration", enableClientIntegration);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "AllowUseBasicAuthentication", useBasicAuthentication);
                    // Uses the same "\r\n," separator as the data retrieval providers.
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "BlockedFileTypes", string.Join("\r\n,", webApplication.BlockedFileExtensions.ToArray<string>()));
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "ChangeLogExpirationEnabled", webApplication.ChangeLogExpirationEnabled);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "DailyUnthrottledOperationsHour", "");
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "DailyUnthrottledOperationsMinute", "");
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "DailyUnthrottledOperationsDuration", "");
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "DefaultServerComment", webApplication.DefaultServerComment);
                    // DefaultTimeZone was already written above, so the output holds two elements
                    // with this name and the same value.
                    Infrastructure.XmlElementWriter.WriteElement<int>(this.writer, "DefaultTimeZone", webApplication.DefaultTimeZone);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "DisableCoauthoring", "");
                    Infrastructure.XmlElementWriter.WriteElement<ulong>(this.writer, "DiskSizeRequired", webApplication.DiskSizeRequired);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "DocumentLibraryCalloutOfficeWebAppPreviewersDisabled", this.DocumentLibraryCalloutOfficeWebAppPreviewersDisabled);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "EmailToNoPermissionWorkflowParticipantsEnabled", webApplication.EmailToNoPermissionWorkflowParticipantsEnabled);
                    Infrastructure.XmlElementWriter.WriteElement<TimeSpan>(this.writer, "EventLogRetentionPeriod", webApplication.EventLogRetentionPeriod);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "ExternalWorkflowParticipantsEnabled", webApplication.ExternalWorkflowParticipantsEnabled);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "ForceseekEnabled", this.ForceseekEnabled);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "IncomingEmailServerAddress", "");
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "InheritDataRetrievalSettings", webApplication.InheritDataRetrievalSettings);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "IsAdministrationWebApplication", webApplication.IsAdministrationWebApplication);
                    Infrastructure.XmlElementWriter.WriteElement<uint>(this.writer, "ListViewThresholdforAuditorsandAdministrators", webApplication.MaxItemsPerThrottledOperationOverride);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "ListViewLookupThreshold", "");
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "ListViewThreshold", "");
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "MaximumUniquePermissionsPerList", "");
                    Infrastructure.XmlElementWriter.WriteElement<int>(this.writer, "MaximumUploadSize", webApplication.MaximumFileSize);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "MaxQueryLookupFields", "");
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "MaxSizeForSelfServiceEvalSiteCreationMB", this.MaxSizeForSelfServiceEvalSiteCreationMB);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "NeedsUpgrade", webApplication.NeedsUpgrade);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "ObjectModelOverride", "");
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "OfficialFileName", webApplication.OfficialFileName);
                    Infrastructure.XmlElementWriter.WriteElement<Uri>(this.writer, "OfficialFileUrl", webApplication.OfficialFileUrl);
                    Infrastructure.XmlElementWriter.WriteElement<int>(this.writer, "OutboundMailCodePage", webApplication.OutboundMailCodePage);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "OutboundMailReplyToAddress", webApplication.OutboundMailReplyToAddress);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "OutboundMailSenderAddress", webApplication.OutboundMailSenderAddress);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "OutboundMmsServiceAccount", "");
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "OutboundSmsServiceAccount", "");
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "PresenceEnabled", webApplication.PresenceEnabled);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "ReadOnlyMaintenanceLink", this.ReadOnlyMaintenanceLink);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "RecycleBinCleanupEnabled", webApplication.RecycleBinCleanupEnabled);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "RecycleBinEnabled", webApplication.RecycleBinEnabled);
                    Infrastructure.XmlElementWriter.WriteElement<int>(this.writer, "RecycleBinRetentionPeriod", webApplication.RecycleBinRetentionPeriod);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "RenderingFromMetainfoEnabled", "");
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "ScopeExternalConnectionsToSiteSubscriptions", "");
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "SecurityValidationEnabled", webApplication.FormDigestSettings.Enabled);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "SecurityValidationExpires", webApplication.FormDigestSettings.Expires);
                    // Minutes is only the minutes part of the TimeSpan (0 to 59), so a timeout of
                    // 1 hour 30 minutes is written as 30.
                    Infrastructure.XmlElementWriter.WriteElement<int>(this.writer, "SecurityValidationTimeout", webApplication.FormDigestSettings.Timeout.Minutes);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "SendLoginCredentialsByEmail", webApplication.SendLoginCredentialsByEmail);
                    Infrastructure.XmlElementWriter.WriteElement<int>(this.writer, "SecondStageRecycleBinQuota", webApplication.SecondStageRecycleBinQuota);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "SelfServiceCreateIndividualSite", this.SelfServiceCreateIndividualSite);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "SelfServiceCreationParentSiteUrl", this.SelfServiceCreationParentSiteUrl);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "SelfServiceCreationQuotaTemplate", this.SelfServiceCreationQuotaTemplate);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "SelfServiceSiteCreationEnabled", webApplication.SelfServiceSiteCreationEnabled);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "SelfServiceSiteCustomFormUrl", this.SelfServiceSiteCustomFormUrl);
                    // SendLoginCredentialsByEmail was already written a few lines up, so this
                    // element appears twice.
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "SendLoginCredentialsByEmail", webApplication.SendLoginCredentialsByEmail);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "SendSiteUpgradeEmails", this.SendSiteUpgradeEmails);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "SendUnusedSiteCollectionNotifications", webApplication.SendUnusedSiteCollectionNotifications);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "ServiceApplicationProxyGroupName", "");
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "ShowStartASiteMenuItem", this.ShowStartASiteMenuItem);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "SiteDataServersCount", "");
                    // Counts the site collections from the Sites collection; the SPSite objects
                    // are not enumerated here.
                    Infrastructure.XmlElementWriter.WriteElement<int>(this.writer, "SitesCount", webApplication.Sites.Count);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "Status", webApplication.Status.ToString());
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "StorageMetricsProcessingDuration", "");
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "SuiteBarBrandingElementHtml", this.SuiteBarBrandingElementHtml);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "TypeName", webApplication.TypeName);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "UnthrottledPrivilegedOperationWindowEnabled", "");
                    Infrastructure.XmlElementWriter.WriteElement<TimeSpan>(this.writer, "UnusedSiteNotificationPeriod", webApplication.UnusedSiteNotificationPeriod);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "UpgradeEvalSitesRetentionDays", this.UpgradeEvalSitesRetentionDays);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "UpgradeMaintenanceLink", this.UpgradeMaintenanceLink);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "UpgradeReminderDelay", this.UpgradeReminderDelay);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "UseClaimsAuthentication", "");
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "UseExternalUrlZoneForAlerts", this.UseExternalUrlZoneForAlerts);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "UserDefinedWorkflowsEnabled", webApplication.UserDefinedWorkflowsEnabled);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "UserPhotoErrorExpiration", this.UserPhotoErrorExpiration);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "UserPhotoExpiration", this.UserPhotoExpiration);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "UserPhotoImportEnabled", this.UserPhotoImportEnabled);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "UserPhotoOnlineImportEnabled", this.UserPhotoOnlineImportEnabled);
                    // The last flat element; anything that throws up to this point lands in the
                    // outer catch and the method returns false.
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "WebServiceName", webApplication.WebService.DisplayName);
                    try
                    {
                        try
                        {
                            // This element has its own try and finally, so it is always closed,
                            // and a failure while enumerating alternate URLs is logged without
                            // making the method return false.
                            this.writer.WriteStartElement("AlterNateURLs");
                            if (webApplication.AlternateUrls != null && webApplication.AlternateUrls.Count > 0)
                            {
                                foreach (SPAlternateUrl sPAlternateUrl in webApplication.AlternateUrls)
                                {
                                    // One AlternateURL element is written per entry, holding its
                                    // incoming URL.
                                    Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "AlternateURL", sPAlternateUrl.IncomingUrl);
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebApplicationDataCollector", "Collecting WebApplication General data with AlterNateURLs ", new string[]
                            {
                        ex.Message
                            });
                        }
                    }
                    finally
                    {
                        this.writer.WriteEndElement();
                    }
                    // Reached after the alternate URLs block even when that block logged an error.
                    result = true;
                }
                catch (Exception ex2)
                {
                    // Elements written before the failure stay in the output, and no further
                    // general settings are added.
                    DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebApplicationDataCollector", "Collecting General data", new string[]
                    {
                ex2.Message
                    });
                }
            }
            return result;
        }

        /// <summary>
        /// Writes one ContentDatabase element per database inside a ContentDatabases element. It
        /// returns true on every path, including when enumeration fails.
        /// </summary>
        private bool CollectContentDatabases(SPContentDatabaseCollection contentDatabases)
        {
            try
            {
                // The finally block at the end closes this element even when enumeration throws,
                // so the nesting stays balanced.
                this.writer.WriteStartElement("ContentDatabases");
                foreach (SPContentDatabase sPContentDatabase in contentDatabases)
                {
                    try
                    {
                        // Opened inside the per-database try, and its finally block closes it, so
                        // a database whose properties fail to read leaves a partial element and
                        // the loop moves on.
                        this.writer.WriteStartElement("ContentDatabase");
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "Name", sPContentDatabase.Name);
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "Id", sPContentDatabase.Id.ToString());
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "Status", sPContentDatabase.Status.ToString());
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "Server", sPContentDatabase.Server);
                        // ExistsInFarm and AttachedToFarm are always written with empty values.
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "ExistsInFarm", "");
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "AttachedToFarm", "");
                        Infrastructure.XmlElementWriter.WriteElement<int>(this.writer, "SiteCount", sPContentDatabase.CurrentSiteCount);
                        Infrastructure.XmlElementWriter.WriteElement<int>(this.writer, "MaximumNumberofSites", sPContentDatabase.MaximumSiteCount);
                        // DiskSizeRequired is turned into text and parsed as a long, so values
                        // above long.MaxValue throw OverflowException, which the per-database
                        // catch logs.
                        Infrastructure.XmlElementWriter.WriteElement<long>(this.writer, "DiskSizeRequiredForBackup", long.Parse(sPContentDatabase.DiskSizeRequired.ToString()));
                    }
                    catch (Exception ex)
                    {
                        DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebApplicationDataCollector", "Collecting ContentDatabase data", new string[]
                        {
                    ex.Message
                        });
                    }
                    finally
                    {
                        // Closes the ContentDatabase element whether its fields succeeded or not.
                        this.writer.WriteEndElement();
                    }
                }
            }
            catch (Exception ex2)
            {
                DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebApplicationDataCollector", "Enumerating ContentDatabase", new string[]
                {
            ex2.Message
                });
            }
            finally
            {
                // Closes ContentDatabases after all databases, or after an enumeration failure.
                this.writer.WriteEndElement();
            }
            return true;
        }

        /// <summary>
        /// Writes the pool's identity, status, account and version inside an ApplicationPool
        /// element, and returns true on every path.
        /// </summary>
        private bool CollectApplicationPool(SPApplicationPool applicationPool)
        {
            try
            {
                // When applicationPool is null, the first property read after this line throws.
                // The catch logs it and the finally still closes the element, which leaves an
                // empty ApplicationPool element.
                this.writer.WriteStartElement("ApplicationPool");
                Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "Name", applicationPool.Name);
                Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "DisplayName", applicationPool.DisplayName);
                Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "Id", applicationPool.Id.ToString());
                Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "Status", applicationPool.Status.ToString());
                Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "UserName", applicationPool.Username);
                Infrastructure.XmlElementWriter.WriteElement<long>(this.writer, "Version", applicationPool.Version);
                Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "TypeName", applicationPool.TypeName);
            }
            catch (Exception ex)
            {
                DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebApplicationDataCollector", "AppPool", new string[]
                {
            ex.Message
                });
            }
            finally
            {
                // The element is closed in every case, so OnCollect's later stages are written at
                // the right nesting level.
                this.writer.WriteEndElement();
            }
            return true;
        }

        /// <summary>
        /// Writes one Feature element per activated feature, taking details from each feature's
        /// definition. Titles and descriptions are localized in the server's language. A null
        /// collection writes nothing, and the method returns true on every path.
        /// </summary>
        private bool CollectFeatures(SPFeatureCollection features)
        {
            if (features != null)
            {
                try
                {
                    this.writer.WriteStartElement("Features");
                    // The culture is built once from the server locale id and used for every
                    // GetDescription and GetTitle call below.
                    CultureInfo cultureInfo = new CultureInfo(this.GetServerLocaleId());
                    foreach (SPFeature sPFeature in features)
                    {
                        try
                        {
                            // Opened inside the per-feature try and closed in its finally block,
                            // so a feature that throws leaves a partial Feature element and the
                            // loop continues.
                            this.writer.WriteStartElement("Feature");
                            // Read inside the per-feature try. A feature whose definition cannot be
                            // loaded is logged and skipped, and the remaining features still run.
                            SPFeatureDefinition definition = sPFeature.Definition;
                            SPFeatureDependencyCollection activationDependencies = definition.ActivationDependencies;
                            Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "ActivateOnDefault", definition.ActivateOnDefault);
                            Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "AlwaysForceInstall", definition.AlwaysForceInstall.ToString());
                            Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "AutoActivateInCentralAdmin", definition.AutoActivateInCentralAdmin);
                            List<string> list = new List<string>();
                            foreach (SPFeatureDependency sPFeatureDependency in activationDependencies)
                            {
                                // Each activation dependency is looked up by FeatureId among the
                                // farm's feature definitions, and its display name is kept. Any
                                // exception during the lookup is caught per feature.
                                list.Add(definition.Farm.FeatureDefinitions[sPFeatureDependency.FeatureId].DisplayName);
                            }
                            // Dependency names are joined with "\r\n,"; a feature with no
                            // dependencies gets an empty string.
                            Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "ActivationDependencyFeature", string.Join("\r\n,", list.ToArray()));
                            Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "CompatibilityLevel", "");
                            Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "DefaultResourceFile", definition.DefaultResourceFile);
                            Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "DisplayName", definition.DisplayName);
                            Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "Description", definition.GetDescription(cultureInfo));
                            // FolderName takes the definition's DisplayName, the same value as the
                            // DisplayName element.
                            Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "FolderName", definition.DisplayName);
                            Infrastructure.XmlElementWriter.WriteElement<bool>(this.writer, "Hidden", definition.Hidden);
                            Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "Id", definition.Id.ToString());
                            Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "Name", definition.GetTitle(cultureInfo));
                            // Scope and CompatibilityLevel are always written empty.
                            Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "Scope", "");
                            Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "Status", definition.Status.ToString());
                            Infrastructure.XmlElementWriter.WriteElement<string>(this.writer, "Version", definition.Version.Major + "." + definition.Version.Minor);
                        }
                        catch (Exception ex)
                        {
                            DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebApplicationDataCollector", "Collecting Features data", new string[]
                            {
                        ex.Message
                            });
                        }
                        finally
                        {
                            // Closes the Feature element whether or not its fields were written.
                            this.writer.WriteEndElement();
                        }
                    }
                }
                catch (Exception ex2)
                {
                    DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebApplicationDataCollector", "Enumarating Features", new string[]
                    {
                ex2.Message
                    });
                }
                finally
                {
                    // Closes the Features element after every feature, or after an enumeration
                    // failure.
                    this.writer.WriteEndElement();
                }
            }
            return true;
        }

        /// <summary>
        /// Returns the SharePoint global server language LCID, such as 1033, and falls back to the
        /// current UI culture of the running thread when reading it throws.
        /// </summary>
        internal int GetServerLocaleId()
        {
            int result;
            try
            {
                result = SPRegionalSettings.GlobalServerLanguage.LCID;
            }
            catch (Exception ex)
            {
                // The fallback value is assigned before logging, so the caller always gets a
                // usable LCID for building a CultureInfo.
                result = CultureInfo.CurrentUICulture.LCID;
                DiagnosticsHost.ErrorLogHost.GetInstance().LogError("WebApplicationDataCollector", "GetSharePointLocaleID", new string[]
                {
            ex.Message
                });
            }
            return result;
        }
    }
}
