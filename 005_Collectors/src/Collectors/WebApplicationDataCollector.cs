/*
 * Collects the configuration of one SharePoint web application and writes it as XML to the
 * collector's writer, reporting progress along the way. OnCollect looks up the web application
 * from the request's predicate and stores it in the webapplication field, which the forwarding
 * properties read. It then calls the helpers in a fixed order: general settings, then the
 * application pool, then content databases, features and site pages, with the last three only when
 * the requested purposes ask for them. Each helper wraps its work in its own try and logs
 * failures, so one failing section does not stop the next. Site pages are read straight from each
 * content database's AllDocs table over SQL. At the end the field is cleared, and the writer is
 * flushed and closed before the message stream is rewound.
 */
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint.MobileMessage;
using ReportCollection;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using System.Linq;

namespace Collectors
{
    /// <summary>
    /// Holds the web application being collected in a field so the forwarding properties and the
    /// helper methods all read the same object; settings come from the ReportRequestManager passed
    /// to the constructor.
    /// </summary>
    class WebApplicationDataCollector : CollectorBase
    {
        /// <summary>
        /// Null until OnCollect looks the web application up, and null again once OnCollect's inner
        /// finally runs. The properties below dereference it without a check, so reading any of
        /// them outside that window throws NullReferenceException.
        /// </summary>
        SPWebApplication webapplication = null;

        /// <summary>
        /// Each read-only property here returns the current value from the web application at the
        /// moment it is read. CollectWebApplication writes this one and several others through the
        /// property rather than the field, so both routes yield the same value.
        /// </summary>
        public bool DocumentLibraryCalloutOfficeWebAppPreviewersDisabled
        {
            get { return webapplication.DocumentLibraryCalloutOfficeWebAppPreviewersDisabled; }
        }

        public bool ForceseekEnabled
        {
            get { return webapplication.ForceseekEnabled; }
        }

        public Int64? MaxSizeForSelfServiceEvalSiteCreationMB
        {
            get { return webapplication.MaxSizeForSelfServiceEvalSiteCreationMB; }
        }

        public string ReadOnlyMaintenanceLink
        {
            get { return webapplication.ReadOnlyMaintenanceLink; }
        }

        public bool SelfServiceCreateIndividualSite
        {
            get { return webapplication.SelfServiceCreateIndividualSite; }
        }

        public string SelfServiceCreationParentSiteUrl
        {
            get { return webapplication.SelfServiceCreationParentSiteUrl; }
        }

        public string SelfServiceCreationQuotaTemplate
        {
            get { return webapplication.SelfServiceCreationQuotaTemplate; }
        }

        public string SelfServiceSiteCustomFormUrl
        {
            get { return webapplication.SelfServiceSiteCustomFormUrl; }
        }

        public bool SendSiteUpgradeEmails
        {
            get { return webapplication.SendSiteUpgradeEmails; }
        }

        public bool ShowStartASiteMenuItem
        {
            get { return webapplication.ShowStartASiteMenuItem; }
        }
        
        public string SuiteBarBrandingElementHtml
        { 
            get {  return webapplication.SuiteBarBrandingElementHtml; }
        }
        public Int32? UpgradeEvalSitesRetentionDays
        { 
            get {  return webapplication.UpgradeEvalSitesRetentionDays; }
        }
        public string UpgradeMaintenanceLink
        {
            get { return webapplication.UpgradeMaintenanceLink; }
        }
        public uint? UpgradeReminderDelay
        {
            get { return webapplication.UpgradeReminderDelay; }
        }
        public bool UseExternalUrlZoneForAlerts
        {
            get { return webapplication.UseExternalUrlZoneForAlerts; }
        }
        public double? UserPhotoErrorExpiration { get { return webapplication.UserPhotoErrorExpiration; } }
        public double? UserPhotoExpiration { get { return webapplication.UserPhotoExpiration; } }

        public bool UserPhotoImportEnabled { get { return webapplication.UserPhotoImportEnabled; } }

        public bool UserPhotoOnlineImportEnabled { get {  return webapplication.UserPhotoOnlineImportEnabled; } }

        /// <summary>
        /// Registers under the collector name WebApplicationDataCollector and keeps the request
        /// settings in program. OnCollect reads from it the web application key (predicate), the
        /// task count, the requested purposes and the JobId.
        /// </summary>
        internal WebApplicationDataCollector(ReportRequestManager settings) : base ("WebApplicationDataCollector",settings) { program = settings; }

        /// <summary>
        ///     Collecting Web Application Change Log Settings
        /// </summary>
        public TimeSpan? ChangeLogRetentionPeriod { get { return webapplication.ChangeLogRetentionPeriod; } }

        /// <summary>
        ///     Collecting Web Application User Settings
        /// </summary>
        public SPBasePermissions? UserPermissions { get { return webapplication.RightsMask; } }

        /// <summary>
        ///     Collecting Web Application Email Settings
        /// </summary>
        public string EmailFromAddress { get { return webapplication.OutboundMailSenderAddress; } }

        public string EmailReplyToAddress { get { return webapplication.OutboundMailReplyToAddress; } }

        /// <summary>
        /// Returns the outbound mail service instance bound to the web application, which may be
        /// null when none is configured; OutboundSMTPServer reads through it.
        /// </summary>
        public SPOutboundMailServiceInstance OutboundSMTPServerInstance { get { return webapplication.OutboundMailServiceInstance; } }

        /// <summary>
        /// Walks the instance, its Server and its Name with no null checks, so with no outbound
        /// mail instance this throws NullReferenceException rather than returning an empty string.
        /// </summary>
        public string OutboundSMTPServer { get { return OutboundSMTPServerInstance.Server.Name; } }

        /// <summary>
        /// Runs one collection pass. It resolves the web application, writes its sections into the
        /// XML writer in a fixed order and sends a progress status after each counted section. Once
        /// the lookup has succeeded it always flushes, closes and rewinds the output.
        /// </summary>
        protected override bool OnCollect()
        {
            // Each section overwrites this, so the final value is the return of the last helper
            // that completed. The pool, database and feature helpers return true whenever they
            // return, so the result is true once CollectAppPoolCollection has returned and
            // otherwise keeps CollectWebApplication's value; CollectSitePage's return is not
            // assigned.
            bool result = false;
            // Looks the web application up in the farm's content service by the request's
            // predicate. This line sits before both try blocks, so if the lookup throws, the
            // exception leaves OnCollect without the finally blocks flushing or closing the
            // writer.
            webapplication = (SPWebService.ContentService.WebApplications)[program.predicate];

            try
            {
                // Fixed share of progress per counted section. The expression tasks / 5 / tasks *
                // 100 cancels out the task count: with tasks = 10 it gives 10 / 5 = 2, then 2 / 10
                // = 0.2, then 0.2 * 100 = 20, and 20 for any non-zero count. With tasks = 0 the
                // float division gives NaN.
                float percentage = program.tasks / 5F / program.tasks * 100F;
                // Running progress total. It grows by 20 before each of the four counted sections,
                // giving 20, 40, 60 and 80. It grows even when the purposes filter skips a
                // section, so each section always reports the same figure.
                float steps = 0F;

                // Root element for this collector's output; Scope is written first, so it sits
                // beside the WebApplication element inside Data.
                writer.WriteStartElement("Data");
                XmlWriterHelper.WriteElement<string>(writer, "Scope", "WebApplication");

                try
                {
                    steps = steps + percentage;
                    // CollectWebApplication writes its values directly into this element. The
                    // application pool, content database, feature and site page elements that
                    // follow are nested inside it as well; the inner finally below closes it.
                    writer.WriteStartElement("WebApplication");
                    result = CollectWebApplication(webapplication);
                    // Progress is reported after the section has been written, passing the running
                    // total, the task count and the job id as strings.
                    SendProcessStatus("Collecting Web Application configuration settings...", steps.ToString(), program.tasks.ToString(), program.JobId);

                    steps = steps + percentage;
                    // Read here rather than inside the helper, so an exception from this getter
                    // lands in the catch below and skips every later section; a null pool is
                    // passed on and handled by the helper's own catch.
                    var applicationPool = webapplication.ApplicationPool;
                    result = CollectAppPoolCollection(applicationPool);
                    SendProcessStatus("Collecting applicationpool's in Web Application...", steps.ToString(), program.tasks.ToString(), program.JobId);

                    steps = steps + percentage;
                    // Content databases are collected only when the request's purposes contain
                    // Full or ContentDatabases; the same pattern gates features and site pages
                    // below.
                    if (program.purposes.Contains("Full") || program.purposes.Contains("ContentDatabases"))
                    {
                        var databases =  webapplication.ContentDatabases;
                        result = CollectContentDatabaseCollection(databases);
                        SendProcessStatus("Collecting content databases in Web Application...", steps.ToString(), program.tasks.ToString(), program.JobId);
                    }

                    steps = steps + percentage;
                    if (program.purposes.Contains("Full") || program.purposes.Contains("Features"))
                    {
                        var features = webapplication.Features;
                        result = CollectFeatureCollection(features);
                        SendProcessStatus("Collecting feature's in Web Application...", steps.ToString(), program.tasks.ToString(), program.JobId);

                    }
                    // Site pages get no progress increment and no status message; all their
                    // SitePage elements are grouped under one SitePages element.
                    if(program.purposes.Contains("Full") || program.purposes.Contains("SitePages"))
                    {
                        writer.WriteStartElement("SitePages");
                        var database = webapplication.ContentDatabases;
                        // For every content database the loop queries every site collection of the
                        // web application, so the number of SQL queries is databases times sites.
                        // Rows come back only where that database's AllDocs holds pages carrying
                        // the site's id.
                        foreach (SPContentDatabase databaseconnection in database)
                        {
                            // Read once per database and reused for each site's query against that
                            // database.
                            var connectionString = databaseconnection.DatabaseConnectionString;
                            // Each SPSite yielded here is disposed once its pages are collected.
                            foreach (SPSite sitecollection in webapplication.Sites)
                            {
                                try
                                {
                                    // Passes the site's id, absolute URL and server-relative URL.
                                    // The SQL uses only the id; the two URLs are copied into every
                                    // SitePage element written for this site.
                                    CollectSitePage(connectionString, sitecollection.ID, sitecollection.Url, sitecollection.ServerRelativeUrl);
                                }
                                finally
                                {
                                    sitecollection.Dispose();
                                }
                            }
                        }
                        writer.WriteEndElement();
                    }
                }
                catch (Exception ex)
                {
                    // Any failure in the sections above ends all remaining sections. Elements
                    // already written stay in the output and the error message is logged.
                    ErrorLogHost.ErrorLogger.GetInstance().LogError("WebApplicationDataCollector", "OnCollect", new string[] { ex.Message });
                }
                finally 
                {
                    // Clears the shared field after every run, successful or not, so the
                    // forwarding properties do not keep pointing at this web application.
                    webapplication = null;
                    // Ends the innermost open element, which after a normal run is the
                    // WebApplication element started above.
                    writer.WriteEndElement();
                }
            }
            catch (Exception ex)
            {
                // Catches failures from opening Data or writing Scope, and from the inner
                // finally's WriteEndElement.
                ErrorLogHost.ErrorLogger.GetInstance().LogError("All WebApplication Collection", "OnCollect", new string[] { ex.Message });
            }
            finally
            {
                // Runs whenever the lookup succeeded, so the buffered XML reaches the stream even
                // after a logged error.
                writer.Flush();
                writer.Close();
                // Rewinds the underlying message stream so the next reader starts at the beginning
                // of the XML just written.
                _stream.MessageStream.Position = 0;
            }

            return result;

        }

        private bool CollectSitePage(string connectionString, Guid siteId, string siteCollectionUrl, string relativeUrl)
        {
            // Never set to true in this method, so every path returns false; OnCollect discards
            // the return value.
            bool result = false;
            try
            {

                {
                    // Connects with the content database's own connection string, and the using
                    // block closes the connection even when the query or a row fails.
                    using (SqlConnection conn = new SqlConnection(connectionString))
                    {
                        // Selects the .aspx entries of AllDocs for one site, with the site id
                        // bound as a parameter rather than concatenated. DISTINCT applies to the
                        // whole selected row, so it removes only rows identical in every listed
                        // column.
                        SqlCommand cmd = new SqlCommand("SELECT distinct DirName, LeafName,SetupPathUser,TimeCreated,TimeLastModified,Size, SiteId,WebId,Extension,Id FROM AllDocs WHERE (Extension = 'aspx') and (SiteId=@SiteId)", conn);
                        cmd.Parameters.AddWithValue("@SiteId", siteId);
                        conn.Open();
                        // Fill runs the command on the already open connection and loads the rows
                        // into a new DataSet.
                        SqlDataAdapter sda = new SqlDataAdapter(cmd);
                        DataSet ds = new DataSet();
                        sda.Fill(ds);
                        // A single SELECT yields one table, but the loop handles however many the
                        // DataSet holds.
                        foreach (DataTable dt in ds.Tables)
                        {
                            foreach (DataRow row in dt.Rows)
                            {
                                // Columns are read by position and must stay in step with the
                                // SELECT list: 0 DirName, 1 LeafName, 2 SetupPathUser, 3
                                // TimeCreated, 4 TimeLastModified, 5 Size, 7 WebId and 9 Id.
                                // Positions 6 (SiteId) and 8 (Extension) are not read; the site id
                                // comes from the parameter instead. Reordering the query would
                                // shift these values without any error.
                                string siteurl = row[0].ToString();
                                string title = row[1].ToString();
                                string auhtor = row[2].ToString();
                                string createdon = row[3].ToString();
                                string modifiedon = row[4].ToString();
                                string webid = row[7].ToString();
                                string id = row[9].ToString();
                                // Converts the byte size to kilobytes. Convert.ToInt32 throws on a
                                // DBNull Size, before this row's SitePage element is started, and
                                // the catch below then ends the remaining rows for this site.
                                double sizeKB = (Convert.ToInt32(row[5]) / 1024.0);
                                // Rounds to two decimals: a 5000-byte page gives 5000 / 1024.0 =
                                // 4.8828125, written as 4.88.
                                double size = Math.Round(sizeKB, 2);

                                writer.WriteStartElement("SitePage");
                                XmlWriterHelper.WriteElement<string>(writer, "Id",id);
                                // Keeps the text before the first dot, so Home.aspx becomes Home
                                // and my.page.aspx becomes my.
                                XmlWriterHelper.WriteElement<string>(writer, "SitePageTitle", title.Split('.')[0]);
                                // Joins the directory and the leaf name with a slash. For example,
                                // DirName sites/team/SitePages and LeafName Home.aspx give
                                // sites/team/SitePages/Home.aspx; no host is added.
                                XmlWriterHelper.WriteElement<string>(writer,"SitePageUrl",string.Format("{0}/{1}",siteurl,title));
                                XmlWriterHelper.WriteElement<string>(writer, "Author", auhtor);
                                XmlWriterHelper.WriteElement<string>(writer, "CreatedOn",createdon);
                                XmlWriterHelper.WriteElement<string>(writer, "LastModified",modifiedon);
                                XmlWriterHelper.WriteElement<string>(writer, "Size", size.ToString());
                                // SiteId is the caller's parameter, which equals the filter value.
                                // ServerRelativeUrl and SiteCollectionUrl below are also the
                                // caller's values, so they are identical for every row of this
                                // call.
                                XmlWriterHelper.WriteElement<Guid>(writer, "SiteId", siteId);
                                XmlWriterHelper.WriteElement<string>(writer, "WebId", webid);
                                XmlWriterHelper.WriteElement<string>(writer, "ServerRelativeUrl", relativeUrl);
                                XmlWriterHelper.WriteElement<string>(writer, "SiteCollectionUrl", siteCollectionUrl);
                                writer.WriteEndElement();
                            }
                            // Tables and the DataSet are disposed as each one is finished; the
                            // using block still owns the connection.
                            dt.Dispose();
                        }
                        ds.Dispose();
                        conn.Close();
                    }
                }

            }
            catch (Exception ex)
            {
                // Errors are logged and swallowed so the caller moves on to the next site;
                // SitePage elements written before the failure remain.
                ErrorLogHost.ErrorLogger.GetInstance().LogError("SiteCollectionDataCollector", "Collecting Site pages", new string[] { ex.Message });
            }
            return result;
        }

        #region helper methods
            
        /// <summary>
        ///     Collecting Web Application Configuration Settings
        /// </summary>
        /// <param name="webapplication"></param>
        /// <returns></returns>
        private bool CollectWebApplication(SPWebApplication webapplication)
        {
            // Stays false for a null web application or when the main block throws. It is set true
            // only after every element has been written, including the alternate URL block.
            bool result = false;
            // With a null web application nothing is written and false is returned.
            if (webapplication != null)
            {
                try
                {

                    // Points the shared field at the argument so the forwarding properties read
                    // below, such as EmailFromAddress and UserPermissions, report this same web
                    // application.
                    this.webapplication = webapplication;

                    // Defaults that are written when none of the five zones is present in
                    // IisSettings: empty zone and host, port 0, every flag false and Kerberos as
                    // the provider.
                    bool allowanonomous=false;
                    bool enableclientintergration = false;
                    bool allowbasicauthentication = false;
                    bool remoteapispermission = false;
                    bool sslsetting = false;
                    int portnumber = 0;
                    string zone = "";
                    // Nothing below assigns mode, so AuthenticationMode is always written as an
                    // empty string.
                    string mode = "";
                    // Stays Kerberos unless the chosen zone's IIS settings disable Kerberos, in
                    // which case NTLM is written.
                    string authmethod = "Kerberos";
                    string hostname = "";

                    //If Central Administration - Need the following special handling
                    if (webapplication.IsAdministrationWebApplication)
                    {
                        // For Central Administration the title comes from the root web of the site
                        // at the Default zone's response URL, and the using blocks dispose both
                        // the SPSite and the SPWeb. Other web applications use their Name.
                        using (SPSite site = new SPSite(webapplication.GetResponseUri(SPUrlZone.Default).ToString()))
                        {
                            using (SPWeb caWeb = site.OpenWeb())
                            {
                                XmlWriterHelper.WriteElement<string>(writer, "Title", caWeb.Title);
                            }
                        }
                    }
                    else
                    {
                        XmlWriterHelper.WriteElement<string>(writer, "Title", webapplication.Name);
                    }

                    // JobId ties this block to the request; DisplayName, Id and Version come from
                    // the web application object.
                    XmlWriterHelper.WriteElement<string>(writer, "JobId", program.JobId);
                    XmlWriterHelper.WriteElement<string>(writer, "DisplayName", webapplication.DisplayName);
                    XmlWriterHelper.WriteElement<string>(writer, "Id", webapplication.Id.ToString());
                    XmlWriterHelper.WriteElement<Int64>(writer, "Version", webapplication.Version);
                    
                    // Only one zone is reported: the first one present in the order Default,
                    // Custom, Extranet, Internet, Intranet. A web application with both Default
                    // and Internet zones reports only the Default zone's settings, host and port.
                    if (webapplication.IisSettings.ContainsKey(SPUrlZone.Default))
                    {
                        zone = "Default";
                        allowanonomous = webapplication.IisSettings[SPUrlZone.Default].AllowAnonymous;
                        remoteapispermission = webapplication.IisSettings[SPUrlZone.Default].ClientObjectModelRequiresUseRemoteAPIsPermission;
                        if (webapplication.IisSettings[SPUrlZone.Default].DisableKerberos)
                        {
                            authmethod = "NTLM";
                        }
                        if (webapplication.IisSettings[SPUrlZone.Default].EnableClientIntegration)
                        {
                            enableclientintergration = true;
                        }
                        if (webapplication.IisSettings[SPUrlZone.Default].UseBasicAuthentication)
                        {
                            allowbasicauthentication = true;
                        }
                        hostname = webapplication.GetResponseUri(SPUrlZone.Default).Host;
                        portnumber = webapplication.GetResponseUri(SPUrlZone.Default).Port;
                        sslsetting = webapplication.GetResponseUri(SPUrlZone.Default).AbsoluteUri.ToLower().StartsWith("https://");
                    }
                    else if (webapplication.IisSettings.ContainsKey(SPUrlZone.Custom))
                    {
                        // Same reads as the Default branch, taken from the Custom zone; reached
                        // only when Default is absent.
                        zone = "Custom";
                        allowanonomous = webapplication.IisSettings[SPUrlZone.Custom].AllowAnonymous;
                        remoteapispermission = webapplication.IisSettings[SPUrlZone.Custom].ClientObjectModelRequiresUseRemoteAPIsPermission;
                        if (webapplication.IisSettings[SPUrlZone.Custom].DisableKerberos)
                        {
                            authmethod = "NTLM";
                        }
                        if (webapplication.IisSettings[SPUrlZone.Custom].EnableClientIntegration)
                        {
                            enableclientintergration = true;
                        }
                        if (webapplication.IisSettings[SPUrlZone.Custom].UseBasicAuthentication)
                        {
                            allowbasicauthentication = true;
                        }
                        hostname = webapplication.GetResponseUri(SPUrlZone.Custom).Host;
                        portnumber = webapplication.GetResponseUri(SPUrlZone.Custom).Port;
                        sslsetting = webapplication.GetResponseUri(SPUrlZone.Custom).AbsoluteUri.ToLower().StartsWith("https://");
                    }
                    else if (webapplication.IisSettings.ContainsKey(SPUrlZone.Extranet))
                    {
                        // Extranet is used only when both Default and Custom are absent.
                        zone = "Extranet";
                        allowanonomous = webapplication.IisSettings[SPUrlZone.Extranet].AllowAnonymous;
                        remoteapispermission = webapplication.IisSettings[SPUrlZone.Extranet].ClientObjectModelRequiresUseRemoteAPIsPermission;
                        if (webapplication.IisSettings[SPUrlZone.Extranet].DisableKerberos)
                        {
                            authmethod = "NTLM";
                        }
                        if (webapplication.IisSettings[SPUrlZone.Extranet].EnableClientIntegration)
                        {
                            enableclientintergration = true;
                        }
                        if (webapplication.IisSettings[SPUrlZone.Extranet].UseBasicAuthentication)
                        {
                            allowbasicauthentication = true;
                        }
                        hostname = webapplication.GetResponseUri(SPUrlZone.Extranet).Host;
                        portnumber = webapplication.GetResponseUri(SPUrlZone.Extranet).Port;
                        sslsetting = webapplication.GetResponseUri(SPUrlZone.Extranet).AbsoluteUri.ToLower().StartsWith("https://");
                    }
                    else if (webapplication.IisSettings.ContainsKey(SPUrlZone.Internet))
                    {
                        // Internet is checked after Default, Custom and Extranet have all been
                        // found missing.
                        zone = "Internet";
                        allowanonomous = webapplication.IisSettings[SPUrlZone.Internet].AllowAnonymous;
                        remoteapispermission = webapplication.IisSettings[SPUrlZone.Internet].ClientObjectModelRequiresUseRemoteAPIsPermission;
                        if (webapplication.IisSettings[SPUrlZone.Internet].DisableKerberos)
                        {
                            authmethod = "NTLM";
                        }
                        if (webapplication.IisSettings[SPUrlZone.Internet].EnableClientIntegration)
                        {
                            enableclientintergration = true;
                        }
                        if (webapplication.IisSettings[SPUrlZone.Internet].UseBasicAuthentication)
                        {
                            allowbasicauthentication = true;
                        }
                        hostname = webapplication.GetResponseUri(SPUrlZone.Internet).Host;
                        portnumber = webapplication.GetResponseUri(SPUrlZone.Internet).Port;
                        sslsetting = webapplication.GetResponseUri(SPUrlZone.Internet).AbsoluteUri.ToLower().StartsWith("https://");
                    }
                    else if (webapplication.IisSettings.ContainsKey(SPUrlZone.Intranet))
                    {
                        // Intranet is the last zone tried; if it is missing too, the defaults set
                        // above are written.
                        zone = "Intranet";
                        allowanonomous = webapplication.IisSettings[SPUrlZone.Intranet].AllowAnonymous;
                        remoteapispermission = webapplication.IisSettings[SPUrlZone.Intranet].ClientObjectModelRequiresUseRemoteAPIsPermission;
                        if (webapplication.IisSettings[SPUrlZone.Intranet].DisableKerberos)
                        {
                            authmethod = "NTLM";
                        }
                        if (webapplication.IisSettings[SPUrlZone.Intranet].EnableClientIntegration)
                        {
                            enableclientintergration = true;
                        }
                        if (webapplication.IisSettings[SPUrlZone.Intranet].UseBasicAuthentication)
                        {
                            allowbasicauthentication = true;
                        }
                        hostname = webapplication.GetResponseUri(SPUrlZone.Intranet).Host;
                        portnumber = webapplication.GetResponseUri(SPUrlZone.Intranet).Port;
                        sslsetting = webapplication.GetResponseUri(SPUrlZone.Intranet).AbsoluteUri.ToLower().StartsWith("https://");
                    }

                    // Zone details are written once, after the branches, so every path produces
                    // the same element names, including the case with no zone at all.
                    XmlWriterHelper.WriteElement<string>(writer, "Zone", zone);
                    XmlWriterHelper.WriteElement<bool>(writer, "AllowAnonomous", allowanonomous);
                    XmlWriterHelper.WriteElement<string>(writer, "AuthenticationMode", mode);
                    XmlWriterHelper.WriteElement<string>(writer, "AuthenticationProvider", authmethod);
                    XmlWriterHelper.WriteElement<string>(writer, "HostName", hostname);
                    XmlWriterHelper.WriteElement<Int32>(writer, "PortNumber", portnumber);
                    XmlWriterHelper.WriteElement<bool>(writer, "UseSecuritySocketLayer", sslsetting);
                    

                    // DefaultTimeZone is written again under the same name in the general settings
                    // further down, so the element appears twice in the output.
                    XmlWriterHelper.WriteElement<Int32>(writer, "DefaultTimeZone", webapplication.DefaultTimeZone);
                    XmlWriterHelper.WriteElement<string>(writer, "DefaultQuotaTemplate", webapplication.DefaultQuotaTemplate);
                    XmlWriterHelper.WriteElement<bool>(writer, "AlertsEnabled", webapplication.AlertsEnabled);
                    XmlWriterHelper.WriteElement<bool>(writer, "AlertsLimited", webapplication.AlertsLimited);
                    XmlWriterHelper.WriteElement<Int32>(writer, "MaximumAlerts", webapplication.AlertsMaximum);
                    XmlWriterHelper.WriteElement<bool>(writer, "RSSFeedsEnabled", webapplication.SyndicationEnabled);
                    XmlWriterHelper.WriteElement<bool>(writer, "BlogAPIEnabled", webapplication.MetaWeblogEnabled);
                    XmlWriterHelper.WriteElement<bool>(writer, "BlogAPIAuthenticationEnabled", webapplication.MetaWeblogAuthenticationEnabled);
                    // Read through the class properties. The same two addresses are also written
                    // further down as OutboundMailSenderAddress and OutboundMailReplyToAddress.
                    XmlWriterHelper.WriteElement<string>(writer, "EmailFromAddress", EmailFromAddress);
                    XmlWriterHelper.WriteElement<string>(writer, "EmailReplyToAddress", EmailReplyToAddress);
                    // The InheritDataRetrievalSettings value is written here under the name
                    // InheritCentralAdministrationApplicationSettings, and again later under its
                    // own name.
                    XmlWriterHelper.WriteElement<bool>(writer, "InheritCentralAdministrationApplicationSettings", webapplication.InheritDataRetrievalSettings);

                    // An application pool id is written only when a pool is assigned; otherwise
                    // the element is empty.
                    XmlWriterHelper.WriteElement<string>(writer, "ApplicationPoolId", webapplication.ApplicationPool != null ? webapplication.ApplicationPool.Id.ToString() : "");
                    // When there is no data retrieval provider, the same five element names are
                    // written with empty strings, so the element set matches the populated case.
                    if (webapplication.DataRetrievalProvider != null)
                    {
                        // OLE DB provider names are joined with a CR LF followed by a comma, so
                        // providers A and B become A, CR LF, a comma, then B. A null list yields
                        // an empty string.
                        XmlWriterHelper.WriteElement<string>(writer, "DataRetrievalService", string.Join("\r\n,", webapplication.DataRetrievalProvider.OleDbProviders != null ? webapplication.DataRetrievalProvider.OleDbProviders.ToArray() : new string[] { }));
                        XmlWriterHelper.WriteElement<Int32>(writer, "LimitResponseSize", webapplication.DataRetrievalProvider.MaximumResponseSize);
                        XmlWriterHelper.WriteElement<Int32>(writer, "DataSouceTimeout", webapplication.DataRetrievalProvider.RequestTimeout);
                        XmlWriterHelper.WriteElement<bool>(writer, "ServiceEnabled", webapplication.DataRetrievalProvider.Enabled);
                        XmlWriterHelper.WriteElement<bool>(writer, "UpdateSupportEnabled", webapplication.DataRetrievalProvider.UpdateAllowed);
                    }
                    else
                    {
                        XmlWriterHelper.WriteElement<string>(writer, "DataRetrievalService", "");
                        XmlWriterHelper.WriteElement<string>(writer, "LimitResponseSize", "");
                        XmlWriterHelper.WriteElement<string>(writer, "DataSouceTimeout", "");
                        XmlWriterHelper.WriteElement<string>(writer, "ServiceEnabled", "");
                        XmlWriterHelper.WriteElement<string>(writer, "UpdateSupportEnabled", "");
                    }
                    
                    // Only the days component of the period is written, so 30 days 12 hours
                    // becomes 30; the full TimeSpan is written later as
                    // UnusedSiteNotificationPeriod.
                    XmlWriterHelper.WriteElement<Int32>(writer, "SendNotificationsAfter", webapplication.UnusedSiteNotificationPeriod.Days);
                    XmlWriterHelper.WriteElement<bool>(writer, "UnconfirmedSiteCollectionDeletionEnabled", webapplication.AutomaticallyDeleteUnusedSiteCollections);
                    XmlWriterHelper.WriteElement<Int32>(writer, "NumberofNotificationBeforeDeletion", webapplication.UnusedSiteNotificationsBeforeDeletion);
                    XmlWriterHelper.WriteElement<bool>(writer, "AllowSharePointDesignertobeusedinthisWebApplication", webapplication.AllowDesigner);
                    XmlWriterHelper.WriteElement<bool>(writer, "AllowSiteCollectionAdministratorstoDetachPages", webapplication.AllowRevertFromTemplate);
                    XmlWriterHelper.WriteElement<bool>(writer, "AllowSiteCollectionAdministratorstoCustomizeMasterPagesandLayoutPages", webapplication.AllowMasterPageEditing);
                    XmlWriterHelper.WriteElement<bool>(writer, "AllowSiteCollectionAdministratorstoseetheURLStructureoftheirWebSite", webapplication.ShowURLStructure);
                    XmlWriterHelper.WriteElement<bool>(writer, "SelfServiceSiteCreatingEnabled", webapplication.SelfServiceSiteCreationEnabled);
                    XmlWriterHelper.WriteElement<bool>(writer, "RequireSecondaryContact", webapplication.RequireContactForSelfServiceSiteCreation);
                    // UserPermissions is the nullable RightsMask. A null value converts to an
                    // empty string; otherwise the enum's ToString text is written.
                    XmlWriterHelper.WriteElement<string>(writer, "UserPermission", UserPermissions.ToString());

                    XmlWriterHelper.WriteElement<bool>(writer, "AllowWebPartsToCommunicate", webapplication.AllowPartToPartCommunication);
                    XmlWriterHelper.WriteElement<bool>(writer, "AllowAccessToWebPartCatalog",webapplication.AllowAccessToWebPartCatalog);
                    XmlWriterHelper.WriteElement<bool>(writer, "AllowContributorsToEditScriptableWebParts", webapplication.AllowContributorsToEditScriptableParts);

                    XmlWriterHelper.WriteElement<bool>(writer, "AllowClientObjectModelRequiresUserRemoteAPIsPermission", remoteapispermission);
                    XmlWriterHelper.WriteElement<bool>(writer, "EnableClientIntegration", enableclientintergration);
                    XmlWriterHelper.WriteElement<bool>(writer, "AllowUseBasicAuthentication", allowbasicauthentication);
                    // Blocked extensions use the same separator as the provider list: a CR LF
                    // followed by a comma.
                    XmlWriterHelper.WriteElement<string>(writer, "BlockedFileTypes", string.Join("\r\n,", webapplication.BlockedFileExtensions.ToArray()));

                    //Writing Web application change log settings
                    XmlWriterHelper.WriteElement<bool>(writer, "ChangeLogExpirationEnabled", webapplication.ChangeLogExpirationEnabled);

                    //Writing day waindow till database is locked
                    XmlWriterHelper.WriteElement<uint>(writer, "DailyUnthrottledOperationsHour", webapplication.DailyStartUnthrottledPrivilegedOperationsHour);
                    XmlWriterHelper.WriteElement<uint>(writer, "DailyUnthrottledOperationsMinute", webapplication.DailyStartUnthrottledPrivilegedOperationsMinute);
                    XmlWriterHelper.WriteElement<uint>(writer, "DailyUnthrottledOperationsDuration", webapplication.DailyUnthrottledPrivilegedOperationsDuration);

                    //Writing web application general setting
                    XmlWriterHelper.WriteElement<string>(writer, "DefaultServerComment", webapplication.DefaultServerComment);
                    // Second DefaultTimeZone element, with the same value as the one written
                    // earlier.
                    XmlWriterHelper.WriteElement<int>(writer, "DefaultTimeZone", webapplication.DefaultTimeZone);
                    XmlWriterHelper.WriteElement<bool>(writer, "DisableCoauthoring", webapplication.DisableCoauthoring);
                    // Written as UInt64, which keeps the full unsigned value, whereas the content
                    // database size further down is parsed into Int64.
                    XmlWriterHelper.WriteElement<UInt64>(writer, "DiskSizeRequired", webapplication.DiskSizeRequired);
                    XmlWriterHelper.WriteElement<bool>(writer, "DocumentLibraryCalloutOfficeWebAppPreviewersDisabled",DocumentLibraryCalloutOfficeWebAppPreviewersDisabled);
                    XmlWriterHelper.WriteElement<bool>(writer, "EmailToNoPermissionWorkflowParticipantsEnabled", webapplication.EmailToNoPermissionWorkflowParticipantsEnabled);
                    XmlWriterHelper.WriteElement<TimeSpan>(writer, "EventLogRetentionPeriod", webapplication.EventLogRetentionPeriod);
                    XmlWriterHelper.WriteElement<bool>(writer, "ExternalWorkflowParticipantsEnabled", webapplication.ExternalWorkflowParticipantsEnabled);
                    XmlWriterHelper.WriteElement<bool>(writer, "ForceseekEnabled", ForceseekEnabled);
                    XmlWriterHelper.WriteElement<string>(writer, "IncomingEmailServerAddress", webapplication.IncomingEmailServerAddress);
                    XmlWriterHelper.WriteElement<bool>(writer, "InheritDataRetrievalSettings", webapplication.InheritDataRetrievalSettings);
                    XmlWriterHelper.WriteElement<bool>(writer, "IsAdministrationWebApplication", webapplication.IsAdministrationWebApplication);
                    // The list view thresholds come from the throttling settings.
                    // ListViewLookupThreshold and MaxQueryLookupFields below both read
                    // MaxQueryLookupFields, so they always carry the same number.
                    XmlWriterHelper.WriteElement<uint>(writer, "ListViewThresholdforAuditorsandAdministrators", webapplication.MaxItemsPerThrottledOperationOverride);
                    XmlWriterHelper.WriteElement<uint>(writer, "ListViewLookupThreshold", webapplication.MaxQueryLookupFields);
                    XmlWriterHelper.WriteElement<uint>(writer, "ListViewThreshold", webapplication.MaxItemsPerThrottledOperation);
                    XmlWriterHelper.WriteElement<uint>(writer, "MaximumUniquePermissionsPerList", webapplication.MaxUniquePermScopesPerList);
                    XmlWriterHelper.WriteElement<int>(writer, "MaximumUploadSize", webapplication.MaximumFileSize);
                    XmlWriterHelper.WriteElement<uint>(writer, "MaxQueryLookupFields", webapplication.MaxQueryLookupFields);
                    // Written through the nullable overload, so an unset value stays null rather
                    // than becoming zero. The same holds for the upgrade and user photo values
                    // further down.
                    XmlWriterHelper.WriteElement<Int64?>(writer, "MaxSizeForSelfServiceEvalSiteCreationMB", MaxSizeForSelfServiceEvalSiteCreationMB);
                    XmlWriterHelper.WriteElement<bool>(writer, "NeedsUpgrade", webapplication.NeedsUpgrade);
                    XmlWriterHelper.WriteElement<bool>(writer, "ObjectModelOverride", webapplication.AllowOMCodeOverrideThrottleSettings);
                    XmlWriterHelper.WriteElement<string>(writer, "OfficialFileName", webapplication.OfficialFileName);
                    XmlWriterHelper.WriteElement<Uri>(writer, "OfficialFileUrl", webapplication.OfficialFileUrl);
                    XmlWriterHelper.WriteElement<Int32>(writer, "OutboundMailCodePage", webapplication.OutboundMailCodePage);
                    XmlWriterHelper.WriteElement<string>(writer, "OutboundMailReplyToAddress", webapplication.OutboundMailReplyToAddress);
                    XmlWriterHelper.WriteElement<string>(writer, "OutboundMailSenderAddress", webapplication.OutboundMailSenderAddress);
                    XmlWriterHelper.WriteElement<SPMobileMessagingAccount>(writer, "OutboundMmsServiceAccount", webapplication.OutboundMmsServiceAccount);
                    XmlWriterHelper.WriteElement<SPMobileMessagingAccount>(writer, "OutboundSmsServiceAccount", webapplication.OutboundSmsServiceAccount);
                    XmlWriterHelper.WriteElement<bool>(writer, "PresenceEnabled", webapplication.PresenceEnabled);
                    XmlWriterHelper.WriteElement<string>(writer, "ReadOnlyMaintenanceLink", ReadOnlyMaintenanceLink);
                    XmlWriterHelper.WriteElement<bool>(writer, "RecycleBinCleanupEnabled", webapplication.RecycleBinCleanupEnabled);
                    XmlWriterHelper.WriteElement<bool>(writer, "RecycleBinEnabled", webapplication.RecycleBinEnabled);
                    XmlWriterHelper.WriteElement<Int32>(writer, "RecycleBinRetentionPeriod", webapplication.RecycleBinRetentionPeriod);
                    XmlWriterHelper.WriteElement<bool>(writer, "RenderingFromMetainfoEnabled", webapplication.RenderingFromMetainfoEnabled);
                    XmlWriterHelper.WriteElement<bool>(writer, "ScopeExternalConnectionsToSiteSubscriptions", webapplication.ScopeExternalConnectionsToSiteSubscriptions);
                    // Of the form digest settings, SecurityValidationTimeout takes only the
                    // minutes component of Timeout, so a 90-minute timeout (1 hour 30 minutes) is
                    // written as 30.
                    XmlWriterHelper.WriteElement<bool>(writer, "SecurityValidationEnabled",webapplication.FormDigestSettings.Enabled);
                    XmlWriterHelper.WriteElement<bool>(writer, "SecurityValidationExpires",webapplication.FormDigestSettings.Expires);
                    XmlWriterHelper.WriteElement<Int32>(writer, "SecurityValidationTimeout", webapplication.FormDigestSettings.Timeout.Minutes);
                    XmlWriterHelper.WriteElement<bool>(writer, "SendLoginCredentialsByEmail", webapplication.SendLoginCredentialsByEmail);
                    XmlWriterHelper.WriteElement<Int32>(writer, "SecondStageRecycleBinQuota", webapplication.SecondStageRecycleBinQuota);
                    XmlWriterHelper.WriteElement<bool>(writer, "SelfServiceCreateIndividualSite", SelfServiceCreateIndividualSite);
                    XmlWriterHelper.WriteElement<string>(writer, "SelfServiceCreationParentSiteUrl", SelfServiceCreationParentSiteUrl);
                    XmlWriterHelper.WriteElement<string>(writer, "SelfServiceCreationQuotaTemplate", SelfServiceCreationQuotaTemplate);
                    XmlWriterHelper.WriteElement<bool>(writer, "SelfServiceSiteCreationEnabled", webapplication.SelfServiceSiteCreationEnabled);
                    XmlWriterHelper.WriteElement<string>(writer, "SelfServiceSiteCustomFormUrl", SelfServiceSiteCustomFormUrl);
                    // SendLoginCredentialsByEmail is written a second time here with the same
                    // value as the earlier element.
                    XmlWriterHelper.WriteElement<bool>(writer, "SendLoginCredentialsByEmail", webapplication.SendLoginCredentialsByEmail);
                    XmlWriterHelper.WriteElement<bool>(writer, "SendSiteUpgradeEmails",SendSiteUpgradeEmails);
                    XmlWriterHelper.WriteElement<bool>(writer, "SendUnusedSiteCollectionNotifications",webapplication.SendUnusedSiteCollectionNotifications);
                    // The proxy group is dereferenced without a null check. Any exception here, or
                    // elsewhere in this block, jumps to the outer catch; the remaining elements
                    // and the alternate URLs are then skipped and the result stays false.
                    XmlWriterHelper.WriteElement<string>(writer, "ServiceApplicationProxyGroupName",webapplication.ServiceApplicationProxyGroup.Name);
                    XmlWriterHelper.WriteElement<bool>(writer, "ShowStartASiteMenuItem",ShowStartASiteMenuItem);
                    XmlWriterHelper.WriteElement<int>(writer, "SiteDataServersCount",webapplication.SiteDataServers.Count);
                    // SitesCount is the size of the web application's site collection list;
                    // OnCollect later enumerates the same list when site pages are requested.
                    XmlWriterHelper.WriteElement<int>(writer, "SitesCount",webapplication.Sites.Count);
                    XmlWriterHelper.WriteElement<string>(writer, "Status",webapplication.Status.ToString());
                    XmlWriterHelper.WriteElement<int>(writer, "StorageMetricsProcessingDuration",webapplication.StorageMetricsProcessingDuration);
                    XmlWriterHelper.WriteElement<string>(writer, "SuiteBarBrandingElementHtml", SuiteBarBrandingElementHtml);
                    XmlWriterHelper.WriteElement<string>(writer, "TypeName", webapplication.TypeName);
                    XmlWriterHelper.WriteElement<bool>(writer, "UnthrottledPrivilegedOperationWindowEnabled",webapplication.UnthrottledPrivilegedOperationWindowEnabled);
                    XmlWriterHelper.WriteElement<TimeSpan>(writer, "UnusedSiteNotificationPeriod", webapplication.UnusedSiteNotificationPeriod);
                    XmlWriterHelper.WriteElement<Int32?>(writer, "UpgradeEvalSitesRetentionDays", UpgradeEvalSitesRetentionDays);
                    XmlWriterHelper.WriteElement<string>(writer, "UpgradeMaintenanceLink", UpgradeMaintenanceLink);
                    XmlWriterHelper.WriteElement<uint?>(writer, "UpgradeReminderDelay", UpgradeReminderDelay);
                    XmlWriterHelper.WriteElement<bool>(writer, "UseClaimsAuthentication", webapplication.UseClaimsAuthentication);
                    XmlWriterHelper.WriteElement<bool>(writer, "UseExternalUrlZoneForAlerts", UseExternalUrlZoneForAlerts);
                    XmlWriterHelper.WriteElement<bool>(writer, "UserDefinedWorkflowsEnabled", webapplication.UserDefinedWorkflowsEnabled);
                    XmlWriterHelper.WriteElement<double?>(writer, "UserPhotoErrorExpiration", UserPhotoErrorExpiration);
                    XmlWriterHelper.WriteElement<double?>(writer, "UserPhotoExpiration", UserPhotoExpiration);
                    XmlWriterHelper.WriteElement<bool>(writer, "UserPhotoImportEnabled", UserPhotoImportEnabled);
                    XmlWriterHelper.WriteElement<bool>(writer, "UserPhotoOnlineImportEnabled", UserPhotoOnlineImportEnabled);
                    // WebServiceName is the last general setting, taken from the display name of
                    // the parent web service.
                    XmlWriterHelper.WriteElement<string>(writer, "WebServiceName",webapplication.WebService.DisplayName);
                    
                    try
                    {
                        // AlterNateURLs is always written, and stays empty when there are no
                        // alternate URLs; its finally closes it even if reading the URLs throws.
                        writer.WriteStartElement("AlterNateURLs");
                        if (webapplication.AlternateUrls != null && webapplication.AlternateUrls.Count > 0)
                        {
                            // One AlternateURL element per entry, holding its incoming URL.
                            foreach (SPAlternateUrl alterNateUrl in webapplication.AlternateUrls)
                                XmlWriterHelper.WriteElement<string>(writer, "AlternateURL", alterNateUrl.IncomingUrl);
                        }
                    }
                    catch (Exception ex)
                    {
                        // A failure while listing alternate URLs is only logged; the general
                        // settings above stay written and the result still becomes true.
                        ErrorLogHost.ErrorLogger.GetInstance().LogError("WebApplicationDataCollector", "Collecting WebApplication General data with AlterNateURLs ", new string[] { ex.Message });
                    }
                    finally
                    {
                        writer.WriteEndElement();
                    }

                    result = true;
                }
                catch (Exception ex)
                {
                    // Logs with the step name; OnCollect still goes on to the application pool and
                    // later sections.
                    ErrorLogHost.ErrorLogger.GetInstance().LogError("WebApplicationDataCollector", "Collecting General data", new string[] { ex.Message });
                }
            }
            return result;
        }

        /// <summary>
        ///     Collecting Web Application Content Database Collection
        /// </summary>
        /// <param name="databases"></param>
        /// <returns></returns>
        private bool CollectContentDatabaseCollection(SPContentDatabaseCollection databases)
        {
            // Always returns true, with failures logged at either level. The outer finally closes
            // ContentDatabases even if enumeration fails, and each database's finally closes its
            // ContentDatabase element, so the XML nesting stays balanced.
            try
            {
                writer.WriteStartElement("ContentDatabases");
                // A failure on one database is logged inside the loop, so the later databases are
                // still written.
                foreach (SPContentDatabase database in databases)
                {
                    try
                    {
                        writer.WriteStartElement("ContentDatabase");
                        XmlWriterHelper.WriteElement<string>(writer, "Name", database.Name);
                        XmlWriterHelper.WriteElement<string>(writer, "Id", database.Id.ToString());
                        XmlWriterHelper.WriteElement<string>(writer, "Status", database.Status.ToString());
                        XmlWriterHelper.WriteElement<string>(writer, "Server", database.Server);
                        XmlWriterHelper.WriteElement<bool>(writer, "ExistsInFarm", database.ExistsInFarm);
                        XmlWriterHelper.WriteElement<bool>(writer, "AttachedToFarm", database.IsAttachedToFarm);
                        XmlWriterHelper.WriteElement<int>(writer, "SiteCount", database.CurrentSiteCount);
                        XmlWriterHelper.WriteElement<int>(writer, "MaximumNumberofSites", database.MaximumSiteCount);
                        // DiskSizeRequired is turned into text and parsed back as Int64. A value
                        // above Int64.MaxValue makes Parse throw OverflowException; the
                        // per-database catch logs it, and the elements already written for that
                        // database remain.
                        XmlWriterHelper.WriteElement<Int64>(writer, "DiskSizeRequiredForBackup", Int64.Parse(database.DiskSizeRequired.ToString()));
                    }
                    catch (Exception ex)
                    {
                        ErrorLogHost.ErrorLogger.GetInstance().LogError("WebApplicationDataCollector", "Collecting ContentDatabase data", new string[] { ex.Message });
                    }
                    finally
                    {
                        writer.WriteEndElement();
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.GetInstance().LogError("WebApplicationDataCollector", "Enumerating ContentDatabase", new string[] { ex.Message });
            }
            finally 
            {
                writer.WriteEndElement();
            }
            return true;
        }

        /// <summary>
        ///     Collecting Web Application Application Pool Collection
        /// </summary>
        /// <param name="pool"></param>
        /// <returns></returns>
        private bool CollectAppPoolCollection(SPApplicationPool pool)
        {
            // Always returns true. A null pool throws at pool.Name after the ApplicationPool
            // element has started; the catch logs it and the finally closes the element, leaving
            // it empty.
            try
            {
                writer.WriteStartElement("ApplicationPool");
                XmlWriterHelper.WriteElement<string>(writer, "Name", pool.Name);
                XmlWriterHelper.WriteElement<string>(writer, "DisplayName", pool.DisplayName);
                XmlWriterHelper.WriteElement<string>(writer, "Id", pool.Id.ToString());
                XmlWriterHelper.WriteElement<string>(writer, "Status", pool.Status.ToString());
                XmlWriterHelper.WriteElement<string>(writer, "UserName", pool.Username);
                XmlWriterHelper.WriteElement<Int64>(writer, "Version", pool.Version);
                XmlWriterHelper.WriteElement<string>(writer, "TypeName", pool.TypeName);
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.GetInstance().LogError("WebApplicationDataCollector", "AppPool", new string[] { ex.Message });
            }
            finally 
            {
                writer.WriteEndElement();
            }

            return true;
        }
        
        /// <summary>
        ///     Collecting Web Application Feature Collection
        /// </summary>
        /// <param name="features"></param>
        /// <returns></returns>
        private bool CollectFeatureCollection(SPFeatureCollection features)
        {
            // A null collection writes no Features element at all; the method returns true either
            // way.
            if (features != null)
            {
                try
                {
                    writer.WriteStartElement("Features");

                    // Titles and descriptions are resolved in the server's language from
                    // GetLocaleId, so one culture object serves every feature. An LCID that
                    // CultureInfo rejects lands in the outer catch.
                    CultureInfo culture = new CultureInfo(GetLocaleId());

                    foreach (SPFeature f in features)
                    {
                        
                        try
                        {
                            // Per-feature Feature element; the finally below closes it whether or
                            // not the feature's values could be read.
                            writer.WriteStartElement("Feature");

                            // Read inside the per-feature try. A feature whose definition cannot be
                            // loaded is logged and skipped, and the remaining features still run.
                            SPFeatureDefinition definition = f.Definition;
                            SPFeatureDependencyCollection dependencycollection = definition.ActivationDependencies;

                            XmlWriterHelper.WriteElement<bool>(writer, "ActivateOnDefault", definition.ActivateOnDefault);
                            // AlwaysForceInstall is written as text through ToString, unlike the
                            // neighbouring flags, which are written as bool.
                            XmlWriterHelper.WriteElement<string>(writer, "AlwaysForceInstall", definition.AlwaysForceInstall.ToString());
                            XmlWriterHelper.WriteElement<bool>(writer, "AutoActivateInCentralAdmin", definition.AutoActivateInCentralAdmin);
                            List<string> dependencyNames = new List<string>();
                            // Each activation dependency is looked up by its FeatureId in the
                            // farm's feature definitions to get a display name. A failure while
                            // resolving one ends this feature's element early through the catch,
                            // and its remaining values are not written.
                            foreach (SPFeatureDependency dependency in dependencycollection)
                            {
                                dependencyNames.Add(definition.Farm.FeatureDefinitions[dependency.FeatureId].DisplayName);
                            }
                            // Names are joined with a CR LF followed by a comma; a feature with no
                            // dependencies gets an empty string.
                            XmlWriterHelper.WriteElement<string>(writer, "ActivationDependencyFeature", string.Join("\r\n,", dependencyNames.ToArray()));

                            XmlWriterHelper.WriteElement<string>(writer, "CompatibilityLevel", definition.CompatibilityLevel.ToString());
                            XmlWriterHelper.WriteElement<string>(writer, "DefaultResourceFile", definition.DefaultResourceFile);

                            XmlWriterHelper.WriteElement<string>(writer, "DisplayName", definition.DisplayName);
                            XmlWriterHelper.WriteElement<string>(writer, "Description", definition.GetDescription(culture));
                            // FolderName carries the DisplayName as well, so the two elements hold
                            // the same text.
                            XmlWriterHelper.WriteElement<string>(writer, "FolderName", definition.DisplayName);
                            XmlWriterHelper.WriteElement<bool>(writer, "Hidden", definition.Hidden);
                            XmlWriterHelper.WriteElement<string>(writer, "Id", definition.Id.ToString());
                            XmlWriterHelper.WriteElement<string>(writer, "Name", definition.GetTitle(culture));
                            // Scope is read from the activated feature, while the other values
                            // come from its definition.
                            XmlWriterHelper.WriteElement<string>(writer, "Scope", f.FeatureDefinitionScope.ToString());
                            XmlWriterHelper.WriteElement<string>(writer, "Status", definition.Status.ToString());
                            XmlWriterHelper.WriteElement<string>(writer, "Version", definition.Version.Major + "." + definition.Version.Minor);

                        }
                        catch (Exception ex)
                        {
                            ErrorLogHost.ErrorLogger.GetInstance().LogError("WebApplicationDataCollector", "Collecting Features data", new string[] { ex.Message });
                        }
                        finally
                        {
                            writer.WriteEndElement();
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Catches failures from creating the culture or from enumerating the
                    // collection itself; the finally closes Features.
                    ErrorLogHost.ErrorLogger.GetInstance().LogError("WebApplicationDataCollector", "Enumarating Features", new string[] { ex.Message });
                }
                finally 
                {
                    writer.WriteEndElement();
                }
            }
            return true;
        }

        /// <summary>
        /// Retrieves SharePOint Sever Locale ID
        /// </summary>
        /// <returns></returns>
        internal int GetLocaleId()
        {
            // Every path assigns the LCID, so the initial 0 is never returned.
            int localeid = 0;
            try
            {
                // Prefers the farm-wide server language, for example 1033.
                localeid = SPRegionalSettings.GlobalServerLanguage.LCID;
            }
            catch (Exception ex)
            {
                // If the server language cannot be read, falls back to the current thread's UI
                // culture and logs the error, so the caller still gets an LCID.
                localeid = System.Threading.Thread.CurrentThread.CurrentUICulture.LCID;
                ErrorLogHost.ErrorLogger.GetInstance().LogError("WebApplicationDataCollector", "GetSharePointLocaleID", new string[] { ex.Message });
            }
            return localeid;
        }
        #endregion

    }
}
