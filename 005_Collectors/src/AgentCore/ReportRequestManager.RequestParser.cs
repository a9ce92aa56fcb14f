/*
 * Turns an XML job request held by a ReportRequestManager into the collector that will run it.
 * Parse first checks the evaluation period; when it has expired, it builds a Completed status
 * message, sends it through the callback only if both JobId and ReportName are present, and
 * returns null. Otherwise it copies each optional request element into fields of the same manager
 * and mirrors some of them into the fields that the IReportManager properties return. It then
 * walks the Job/@Name values and returns a collector for the first one the switch recognizes,
 * after preparing the ActivityLog folder and the log or status writers that collector expects. The
 * collector receives the manager itself, so all parsed state travels through that shared object,
 * and any exception is logged and becomes a null result that ProcessRequest treats as nothing to
 * run.
 */
using System;
using System.IO;
using System.Xml;
using System.Xml.XPath;
using System.Collections.Generic;
using System.Linq;
using BririVan.Models;
using BririVan.Core;
using DataCollection;

namespace AgentCore
{
    partial class ReportRequestManager
    {
        internal static partial class RequestParser
        {
            /// <summary>
            /// Returns the collector for the request already loaded into messageObj._document. It
            /// returns null when the evaluation period has expired, when no job name matches a
            /// case, or when any step throws. Results are written into messageObj and into two
            /// static fields, so the returned collector and later IReportManager calls read the
            /// state set here.
            /// </summary>
            internal static ICollector Parse(ReportRequestManager messageObj)
            {
                
                // One catch covers the whole method. A missing required node (Value read on null),
                // a bad number, date, boolean or Guid all end in the log entry at the bottom and a
                // null result.
                try
                {
                    // An expired evaluation short-circuits everything else: no request field is
                    // parsed and no collector is created.
                    if (Product.IsEvalPeriodExpired)
                    {
                        // InitializeStatusWriter creates a new processStatusMessage. Its writer is
                        // then replaced by one over a fresh MemoryStream, so the message carries
                        // only the XML written below.
                        messageObj.InitializeStatusWriter();
                        messageObj.processStatusMessage.ProcessStatusStream = new MemoryStream();
                        XmlWriterSettings expiredSettings = new XmlWriterSettings();
                        messageObj.processStatusWriter = XmlWriter.Create(messageObj.processStatusMessage.ProcessStatusStream, expiredSettings);
                        // The message has the shape Data/Scope=Completed, JobId, ReportName. JobId
                        // and ReportName are empty strings when the request lacks those nodes.
                        messageObj.processStatusWriter.WriteStartElement("Data");
                        XmlWriterExtensions.WriteElement<string>(messageObj.processStatusWriter, "Scope", "Completed");
                        // A separate navigator is created here because the main one is only
                        // created after this branch.
                        XPathNavigator expiredNav = messageObj._document.CreateNavigator();
                        string expiredJobId = "";
                        string expiredReportName = "";
                        if (expiredNav.SelectSingleNode("//JobId") != null)
                        {
                            expiredJobId = expiredNav.SelectSingleNode("//JobId").Value;
                        }
                        XmlWriterExtensions.WriteElement<string>(messageObj.processStatusWriter, "JobId", expiredJobId);
                        if (expiredNav.SelectSingleNode("//ReportName") != null)
                        {
                            expiredReportName = expiredNav.SelectSingleNode("//ReportName").Value;
                        }
                        XmlWriterExtensions.WriteElement<string>(messageObj.processStatusWriter, "ReportName", expiredReportName);
                        messageObj.processStatusWriter.WriteEndElement();
                        // Flush and Close push the buffered XML into the stream. Position is reset
                        // to 0 so the callback reads the message from its start.
                        messageObj.processStatusWriter.Flush();
                        messageObj.processStatusWriter.Close();
                        messageObj.processStatusMessage.ProcessStatusStream.Position = 0;
                        // Both values must be non-empty to notify. For example, a request with
                        // JobId 12 but no ReportName builds the message and sends nothing.
                        if (expiredReportName != "" && expiredJobId != "")
                        {
                            // _callBack is assigned only by the constructor that takes a stream
                            // and a callback. With the parameterless constructor this call throws,
                            // and the catch returns null.
                            messageObj._callBack.OnNotificationSend(messageObj.processStatusMessage.ProcessStatusStream);
                        }
                        // A null result makes ProcessRequest skip CollectData.
                        return null;
                    }


                    // CancelJobId is static, so it is shared by every manager. After this reset,
                    // IsCancelRequested matches only "0", unless this request carries a
                    // CancelJobId node (read further down).
                    ReportRequestManager.CancelJobId = "0";
                    // scopes stays null when the request has no Job/@Name. The foreach below then
                    // throws, and the catch turns that into a null result.
                    XPathNodeIterator scopes = null;
                    // Every lookup below uses //, so the first matching node anywhere in the
                    // document wins, whatever its parent element.
                    XPathNavigator nav = messageObj._document.CreateNavigator();
                    
                    //get job type
                    if (nav.SelectSingleNode("//Job/@Name") != null)
                    {
                        // Select yields every Job/@Name in document order. The loop below returns
                        // on the first one that matches a case.
                        scopes = nav.Select("//Job/@Name");
                    }
                    if (nav.SelectSingleNode("//Scope") != null)
                    {
                        // Split keeps spaces and empty parts, and AddRange appends to whatever the
                        // list already holds. For example, "A, B,,C" adds "A", " B", "" and "C".
                        // Settings is later tested with exact Contains checks such as "Full", so a
                        // stray space changes the outcome.
                        messageObj.ScopeInfo.AddRange(nav.SelectSingleNode("//Scope").Value.Split(new char[] { ',' }));
                    }
                    if (nav.SelectSingleNode("//Settings") != null)
                    {
                        messageObj.Settings.AddRange(nav.SelectSingleNode("//Settings").Value.Split(new char[] { ',' }));
                    }
                    if (nav.SelectSingleNode("//JobId") != null)
                    {
                        // strJobId feeds the JobId log header in most cases below and the JobId of
                        // count notifications.
                        messageObj.strJobId = nav.SelectSingleNode("//JobId").Value;
                    }
                    if (nav.SelectSingleNode("//User") != null)
                    {
                        // userId is later converted with Convert.ToInt32 by GetTotalCountDetails
                        // to look up the user whose token opens the site. Get-List may replace it
                        // with the Job/@UserId attribute.
                        messageObj.userId = nav.SelectSingleNode("//User").Value;
                    }
                    if (nav.SelectSingleNode("//ReportName") != null)
                    {
                        // This value reaches ReportName through the copy after parsing. Several
                        // cases re-read ReportName later, but that happens after the copy.
                        messageObj.initializationrequestReportName = nav.SelectSingleNode("//ReportName").Value;
                    }
                    if (nav.SelectSingleNode("//ReportScope") != null)
                    {
                        // Convert.ToInt16 throws for text that is not a number or lies outside
                        // -32768..32767, for example "40000". Either failure ends parsing through
                        // the catch.
                        messageObj.tReportScope = Convert.ToInt16(nav.SelectSingleNode("//ReportScope").Value);
                    }
                    if (nav.SelectSingleNode("//Url") != null)
                    {
                        // Url is also the fallback for siteUrl when Job has no SiteURL attribute.
                        // It is copied unchanged into reportUrl for the Url property.
                        messageObj.initializationrequestUrl = nav.SelectSingleNode("//Url").Value;
                    }
                    if (nav.SelectSingleNode("//ConString") != null)
                    {
                        messageObj.initializationcongString = nav.SelectSingleNode("//ConString").Value;

                        // The value is decrypted, the literal text given to Replace is removed
                        // from the result, and the remainder is decrypted again. The plain result
                        // ends up in initializationcongString and later in connectionString.
                        messageObj.initializationcongString = Pelvera.SPInsight.Core.Models.Utility.Decrypt(messageObj.initializationcongString);
                        messageObj.initializationcongString = Pelvera.SPInsight.Core.Models.Utility.Decrypt(messageObj.initializationcongString.Replace("SPINSIGHT", ""));
                    }
                    if (nav.SelectSingleNode("//DateRange") != null)
                    {
                        messageObj.initializationrequestDateRange = nav.SelectSingleNode("//DateRange").Value;
                    }
                    if (nav.SelectSingleNode("//NoOfDays") != null)
                    {
                        // NoOfDays uses the same Int16 range as ReportScope.
                        messageObj.initializationrequestNoOfDays = Convert.ToInt16(nav.SelectSingleNode("//NoOfDays").Value);

                    }
                    if (nav.SelectSingleNode("//ReportType") != null)
                    {
                        messageObj.reportType = nav.SelectSingleNode("//ReportType").Value;
                    }

                    if (nav.SelectSingleNode("//AuditUrl") != null)
                    {
                        // AuditUrls is appended to, not replaced. Reading Job/@Name here throws
                        // when a request has AuditUrl but no Job/@Name. The jobName set here is
                        // overwritten by the copy step below.
                        messageObj.AuditUrls.AddRange(nav.SelectSingleNode("//AuditUrl").Value.Split(new char[] { ',' }));                    
                        messageObj.jobName = nav.SelectSingleNode("//Job/@Name").Value;
                    }

                    if (nav.SelectSingleNode("//DoNotOverWrite") != null)
                    {
                        // Convert.ToBoolean accepts only "True" or "False" in any letter case,
                        // with surrounding white space allowed. Values such as "1" or "yes" throw
                        // and end parsing. The same holds for every boolean flag that follows.
                        messageObj.initializeDoNotOverWrite = Convert.ToBoolean(nav.SelectSingleNode("//DoNotOverWrite").Value);

                    }
                    if (nav.SelectSingleNode("//CheckView") != null)
                    {
                        messageObj.initializeCheckView = Convert.ToBoolean(nav.SelectSingleNode("//CheckView").Value);

                    }
                    if (nav.SelectSingleNode("//CheckEdit") != null)
                    {
                        messageObj.initializeCheckEdit = Convert.ToBoolean(nav.SelectSingleNode("//CheckEdit").Value);

                    }
                    if (nav.SelectSingleNode("//CheckCheckIn") != null)
                    {
                        messageObj.initializeCheckCheckIn = Convert.ToBoolean(nav.SelectSingleNode("//CheckCheckIn").Value);

                    }
                    if (nav.SelectSingleNode("//CheckCopy") != null)
                    {
                        messageObj.initializeCheckCopy = Convert.ToBoolean(nav.SelectSingleNode("//CheckCopy").Value);

                    }
                    if (nav.SelectSingleNode("//CheckDelete") != null)
                    {
                        messageObj.initializeCheckDelete = Convert.ToBoolean(nav.SelectSingleNode("//CheckDelete").Value);

                    }
                    if (nav.SelectSingleNode("//CheckEditContent") != null)
                    {
                        messageObj.initializeCheckEditContent = Convert.ToBoolean(nav.SelectSingleNode("//CheckEditContent").Value);

                    }
                    if (nav.SelectSingleNode("//CheckSearch") != null)
                    {
                        messageObj.initializeCheckSearch = Convert.ToBoolean(nav.SelectSingleNode("//CheckSearch").Value);

                    }
                    if (nav.SelectSingleNode("//CheckEditUser") != null)
                    {
                        messageObj.initializeCheckEditUserPermission = Convert.ToBoolean(nav.SelectSingleNode("//CheckEditUser").Value);

                    }
                    if (nav.SelectSingleNode("//AuditLogTrim") != null)
                    {
                        // AuditLogTrim and RetentionPeriod only fill fields; any trimming based on
                        // them is left to the collector that reads them.
                        messageObj.initializeRequestAuditTrim = Convert.ToBoolean(nav.SelectSingleNode("//AuditLogTrim").Value);

                    }
                    if (nav.SelectSingleNode("//RetentionPeriod") != null)
                    {
                        // RetentionPeriod uses the full Int32 range, unlike the Int16 fields
                        // above.
                        messageObj.initializeRetentionPeriod = Convert.ToInt32(nav.SelectSingleNode("//RetentionPeriod").Value);

                    }
                    if (nav.SelectSingleNode("//AuditLogLocation") != null)
                    {
                        messageObj.initializeAuditLogLocation = nav.SelectSingleNode("//AuditLogLocation").Value;

                    }

                    if (nav.SelectSingleNode("//StartDate") != null)
                    {
                        // Convert.ToDateTime parses with the current culture, so the same day and
                        // month text can be read differently on machines with different regional
                        // settings.
                        messageObj.initializationrequestStartDate = Convert.ToDateTime(nav.SelectSingleNode("//StartDate").Value);
                    }
                    if (nav.SelectSingleNode("//EndDate") != null)
                    {
                        messageObj.initializationrequestEndDate = Convert.ToDateTime(nav.SelectSingleNode("//EndDate").Value);

                    }
                    // siteUrl prefers the SiteURL attribute on Job and falls back to the Url
                    // element. Several cases below read the attribute again and overwrite siteUrl.
                    if (nav.SelectSingleNode("//Job/@SiteURL") != null)
                    {
                        messageObj.siteUrl = nav.SelectSingleNode("//Job/@SiteURL").Value;

                    }
                    else if (nav.SelectSingleNode("//Url") != null)
                    {
                        messageObj.siteUrl = nav.SelectSingleNode("//Url").Value;
                    }
                    if (nav.SelectSingleNode("//ReportADScope") != null)
                    {
                        // ADScope is replaced by a new list. ScopeInfo, Settings and AuditUrls are
                        // appended to instead, so on a reused manager they accumulate across
                        // calls.
                        messageObj.ADScope = nav.SelectSingleNode("//ReportADScope").Value.Split(new char[] { ',' }).ToList();
                    }
                    if (nav.SelectSingleNode("//ReportADUsers") != null)
                    {
                        messageObj.initializationrequestADUsers = nav.SelectSingleNode("//ReportADUsers").Value;

                    }
                    if (nav.SelectSingleNode("//ListTemplates") != null)
                    {
                        messageObj.initializationrequestListTemplates = nav.SelectSingleNode("//ListTemplates").Value;
                    }
                    if (nav.SelectSingleNode("//CancelJobId") != null)
                    {
                        // The static value is visible to every manager. A running collector can
                        // compare its own id with it through IsCancelRequested.
                        ReportRequestManager.CancelJobId = nav.SelectSingleNode("//CancelJobId").Value;
                    }
                    if (nav.SelectSingleNode("//ReportCancel") != null)
                    {
                        // IsCancelNeeded is assigned only when ReportCancel is present, so
                        // otherwise it keeps the static value left by earlier requests.
                        ReportRequestManager.IsCancelNeeded = Convert.ToBoolean(nav.SelectSingleNode("//ReportCancel").Value);

                    }
                    if (nav.SelectSingleNode("//ADServerName") != null)
                    {
                        messageObj.initializationrequestADServerName = nav.SelectSingleNode("//ADServerName").Value;

                    }
                    if (nav.SelectSingleNode("//IsLastVisitedDateNeeded") != null)
                    {
                        messageObj.isLastVisitedDateNeeded = Convert.ToBoolean(nav.SelectSingleNode("//IsLastVisitedDateNeeded").Value);
                    }
                    if(nav.SelectSingleNode("//agentName") != null)
                    {
                       messageObj.agentName = nav.SelectSingleNode("//agentName").Value;
                    }
                    // The assignments below copy parsed values into the fields that the
                    // IReportManager properties return (ReportName, Url, Scope, ConnectionString,
                    // Days, JobID, UserID, WebID). They run before the switch, so values the cases
                    // set later, such as webId, a Job/@UserId, or a re-read ReportName, do not
                    // reach these copies.
                    messageObj.initializationreportProgress = 100;
                    messageObj.reportUrl = messageObj.initializationrequestUrl;
                    messageObj.reportName = messageObj.initializationrequestReportName;
                    messageObj.reportScope = messageObj.tReportScope;
                    messageObj.connectionString = messageObj.initializationcongString;
                    messageObj.dateRange = messageObj.initializationrequestDateRange;
                    messageObj.days = messageObj.initializationrequestNoOfDays;
                    messageObj.initializeStrJobId = messageObj.strJobId;
                    messageObj.initializationUserId = messageObj.userId;
                    // webId still holds its value from before this call here. The Get-SnapshotWeb,
                    // Get-SiteCollection, Get-Web and Get-List cases assign it only afterwards.
                    messageObj.initializationWebId = messageObj.webId;
                    // category still holds its value from before this call, because the loop below
                    // is what sets it. jobName therefore loses any Job/@Name value assigned in the
                    // AuditUrl block.
                    messageObj.jobName = messageObj.category;

                    // Each Job/@Name value is tried in turn. A name that matches no case lets the
                    // loop continue, and if none match, the method falls through to return null.
                    foreach (XPathNavigator nav2 in scopes)
                    {
                        // category is set for every name tried, so after a fall-through it holds
                        // the last name.
                        messageObj.category = nav2.Value.ToString();

                        // A fresh header dictionary is made per name. Each case adds distinct keys
                        // once, so Add never meets a duplicate.
                        Dictionary<string, string> logHeader = new Dictionary<string, string>();

                        string scopeValue = nav2.Value;
                        // && binds tighter than ||, so the siteUrl check applies only to Get-List.
                        // For example, with siteUrl null, Get-SiteCollection and Get-SnapshotWeb
                        // still run the count but Get-List does not.
                        if (messageObj.siteUrl != null && scopeValue == "Get-List" || scopeValue == "Get-SnapshotWeb" || scopeValue == "Get-SiteCollection")
                        {
                            if (nav.SelectSingleNode("//Job/@ListId") != null)
                            {
                                // An empty or malformed ListId makes new Guid throw here, before
                                // the Get-List case below is reached.
                                messageObj.currentListId = new Guid(nav.SelectSingleNode("//Job/@ListId").Value);
                            }
                            if (nav.SelectSingleNode("//Job/@isSource") != null)
                            {
                                // countIsSource only fills the IsSource element of the count
                                // notifications. isSource, which chooses the log writer, is set
                                // separately inside the cases.
                                messageObj.countIsSource = Convert.ToBoolean(nav.SelectSingleNode("//Job/@isSource").Value);
                            }
                            // GetTotalCountDetails opens the site as the user from userId and
                            // sends CalculateCountStatus notifications through the callback. It
                            // swallows its own exceptions, so a failed count does not stop the
                            // collector from being created.
                            messageObj.GetTotalCountDetails(scopeValue);
                        }               

                        // The report cases from usage through top site users share one pattern.
                        // Each ensures Global.LogFilePath\ActivityLog exists, writes SiteUrl and
                        // JobId headers, opens the report log writer, creates a fresh status
                        // message, and hands messageObj to the collector.
                        switch (scopeValue)
                        {
                            case "Get-UsageReports":
                                string usageLogPath=Path.Combine(Global.LogFilePath, "ActivityLog");
                                if(!Directory.Exists(usageLogPath))
                                {
                                    Directory.CreateDirectory(usageLogPath);
                                }
                                // The usage header uses the resolved siteUrl (attribute or Url
                                // fallback). The other report cases use the raw Url element value
                                // instead.
                                logHeader.Add("SiteUrl", messageObj.siteUrl);
                                logHeader.Add("JobId", messageObj.strJobId);
                                
                                // CreateReportLogWriter sets reportLogWriter with a file name
                                // built from Global.ShortName plus "source", whatever isSource
                                // holds.
                                messageObj.CreateReportLogWriter(usageLogPath, Global.ShortName, logHeader);
                                // The status message must exist before the collector starts,
                                // because progress updates write into processStatusMessage.
                                messageObj.InitializeStatusWriter();

                                return new ReportDataCollector(messageObj);

                            case "Get-SecurityReports":
                                string securityLogPath = Path.Combine(Global.LogFilePath, "ActivityLog");
                                if (!Directory.Exists(securityLogPath))
                                {
                                    Directory.CreateDirectory(securityLogPath);
                                }
                                logHeader.Add("SiteUrl", messageObj.initializationrequestUrl);
                                logHeader.Add("JobId", messageObj.strJobId);
                                
                                messageObj.CreateReportLogWriter(securityLogPath, Global.ShortName, logHeader);
                                messageObj.InitializeStatusWriter();

                                return new SecurityDataCollectorManager(messageObj);

                            case "Get-AuditReports":
                                string auditLogPath = Path.Combine(Global.LogFilePath, "ActivityLog");
                                if (!Directory.Exists(auditLogPath))
                                {
                                    Directory.CreateDirectory(auditLogPath);
                                }
                                logHeader.Add("SiteUrl", messageObj.initializationrequestUrl);
                                logHeader.Add("JobId", messageObj.strJobId);
                                
                                messageObj.CreateReportLogWriter(auditLogPath, Global.ShortName, logHeader);

                                messageObj.InitializeStatusWriter();

                                return new ReportCollectionRunner(messageObj);

                            case "Get-PolicyReports":
                                string policyLogPath = Path.Combine(Global.LogFilePath, "ActivityLog");
                                if (!Directory.Exists(policyLogPath))
                                {
                                    Directory.CreateDirectory(policyLogPath);
                                }
                                logHeader.Add("SiteUrl", messageObj.initializationrequestUrl);
                                logHeader.Add("JobId", messageObj.strJobId);
                                
                                messageObj.CreateReportLogWriter(policyLogPath, Global.ShortName, logHeader);

                                messageObj.InitializeStatusWriter();

                                return new PolicyCollectorManager(messageObj);

                            case "Get-ConfigurationReports":
                                string confLogPath = Path.Combine(Global.LogFilePath, "ActivityLog");
                                if (!Directory.Exists(confLogPath))
                                {
                                    Directory.CreateDirectory(confLogPath);
                                }
                                logHeader.Add("SiteUrl", messageObj.initializationrequestUrl);
                                logHeader.Add("JobId", messageObj.strJobId);
                                
                                messageObj.CreateReportLogWriter(confLogPath, Global.ShortName, logHeader);

                                messageObj.InitializeStatusWriter();

                                return new ConfigurationDataCollectorManager(messageObj);

                            // This case opens a report log but does not call
                            // InitializeStatusWriter, so processStatusMessage keeps whatever an
                            // earlier step left there.
                            case "Get-WebInstanceID":
                                string instanceLogPath = Path.Combine(Global.LogFilePath, "ActivityLog");

                                if (!Directory.Exists(instanceLogPath))
                                {
                                    Directory.CreateDirectory(instanceLogPath);
                                }
                                logHeader.Add("SiteUrl", messageObj.initializationrequestUrl);
                                logHeader.Add("JobId", messageObj.strJobId);
                                
                                messageObj.CreateReportLogWriter(instanceLogPath, Global.ShortName, logHeader);

                                return new WebInstanceCollector(messageObj);

                         

                            // Migration planning follows the shared report pattern and runs
                            // InventoryCollectorManager.
                            case "Get-MigrationPlanning":
                                string MigrationLogPath = Path.Combine(Global.LogFilePath, "ActivityLog");

                                if (!Directory.Exists(MigrationLogPath))
                                {
                                    Directory.CreateDirectory(MigrationLogPath);
                                }
                                logHeader.Add("SiteUrl", messageObj.initializationrequestUrl);
                                logHeader.Add("JobId", messageObj.strJobId);
                                
                                messageObj.CreateReportLogWriter(MigrationLogPath, Global.ShortName, logHeader);

                                messageObj.InitializeStatusWriter();

                                return new InventoryCollectorManager(messageObj);

                            // The IIS settings and top site users cases also follow the shared
                            // report pattern, differing only in the collector returned.
                            case "IISAutoConfigSettings":
                                string autoConfigSetLogPath = Path.Combine(Global.LogFilePath, "ActivityLog");

                                if (!Directory.Exists(autoConfigSetLogPath))
                                {
                                    Directory.CreateDirectory(autoConfigSetLogPath);
                                }
                                logHeader.Add("SiteUrl", messageObj.initializationrequestUrl);
                                logHeader.Add("JobId", messageObj.strJobId);
                                
                                messageObj.CreateReportLogWriter(autoConfigSetLogPath, Global.ShortName, logHeader);

                                messageObj.InitializeStatusWriter();

                                return new IISSettingsCollector(messageObj);

                            case "DetectTopSiteUsers":
                                string topUserLogPath = Path.Combine(Global.LogFilePath, "ActivityLog");

                                if (!Directory.Exists(topUserLogPath))
                                {
                                    Directory.CreateDirectory(topUserLogPath);
                                }
                                logHeader.Add("SiteUrl", messageObj.initializationrequestUrl);
                                logHeader.Add("JobId", messageObj.strJobId);

                                messageObj.CreateReportLogWriter(topUserLogPath, Global.ShortName, logHeader);
                                messageObj.InitializeStatusWriter();

                                return new TopSiteUsersDetector(messageObj);

                            // The heartbeat and farm cases create no log writer and no status
                            // message. Their collectors work only with what messageObj already
                            // holds.
                            case "Initiate-HeartbeatService":
                                return new HealthDataCollector(messageObj);

                            case "Get-All":
                                // JobType and ReportName are required here; a missing node makes
                                // Value throw on null and the request ends as null.
                                messageObj.jobType = nav.SelectSingleNode("//JobType").Value;
                                messageObj.initializationrequestReportName = nav.SelectSingleNode("//ReportName").Value;                            
                                ErrorLogHost.ErrorLogger.GetForExecution().Log("DataCollectorFactory", "CreateDataCollector", "Initialize heart beat service.");                            
                                string allLogPath = Path.Combine(Global.LogFilePath, "ActivityLog");
                                // CreateDirectory succeeds when the folder already exists, so
                                // calling it without the Exists check gives the same result as the
                                // other cases.
                                Directory.CreateDirectory(allLogPath);
                                logHeader.Add("JobId", messageObj.strJobId);
                                // CreateLogWriter picks the source or target writer from isSource.
                                // This case does not set isSource, so its earlier value decides
                                // which file is written.
                                messageObj.CreateLogWriter(allLogPath, Global.ShortName, logHeader);
                                return new AllScopeCollector(messageObj);

                            case "Get-Farm":
                                ErrorLogHost.ErrorLogger.GetForExecution().Log("DataCollectorFactory", "CreateDataCollector", "Data Collection for Farm level is started.");
                                return new FarmDataCollector(messageObj);

                            case "Get-WebApplication":
                                ErrorLogHost.ErrorLogger.GetForExecution().Log("DataCollectorFactory", "CreateDataCollector", "Data Collection for WebApplication level is started.");
                                // The SiteURL attribute is required here and replaces the siteUrl
                                // resolved before the loop.
                                messageObj.siteUrl = nav.SelectSingleNode("//Job/@SiteURL").Value;
                                string webAppLogPath = Path.Combine(Global.LogFilePath, "ActivityLog");
                                Directory.CreateDirectory(webAppLogPath);
                                logHeader.Add("SiteUrl", messageObj.siteUrl);
                                logHeader.Add("JobId", messageObj.strJobId);
                                messageObj.CreateLogWriter(webAppLogPath, Global.ShortName, logHeader);
                                return new WebApplicationDataCollector2(messageObj);

                            case "Get-SnapshotWeb":
                                // Snapshot requires SiteURL, JobType and a WebId attribute that
                                // parses as a Guid. A missing node or malformed Guid throws and
                                // ends as null.
                                messageObj.siteUrl = nav.SelectSingleNode("//Job/@SiteURL").Value;
                                messageObj.currentScope = scopeValue;
                                messageObj.jobType = nav.SelectSingleNode("//JobType").Value;
                                messageObj.webId = new Guid(nav.SelectSingleNode("//Job/@WebId").Value);
                                ErrorLogHost.ErrorLogger.GetForExecution().Log("DataCollectorFactory", "CreateDataCollector", "Data Collection for Web level is started.");
                                // IsRootWeb is optional. When it is absent, isRootWeb keeps its
                                // current value, which then picks the collector below.
                                if (nav.SelectSingleNode("//Job/@IsRootWeb") != null)
                                    messageObj.isRootWeb = Convert.ToBoolean(nav.SelectSingleNode("//Job/@IsRootWeb").Value);

                                string webLogPath = Path.Combine(Global.LogFilePath, "ActivityLog");
                                if (!Directory.Exists(webLogPath))
                                {
                                    Directory.CreateDirectory(webLogPath);
                                }
                                logHeader.Add("SiteUrl", messageObj.siteUrl);
                                logHeader.Add("JobId", messageObj.strJobId);
                                // The header records the root-web flag as "True" or "False", the
                                // bool.ToString form.
                                logHeader.Add("IsRootWeb", messageObj.isRootWeb.ToString());
                                messageObj.CreateLogWriter(webLogPath, Global.ShortName, logHeader);
                                // A root web is collected as a site collection and any other web
                                // by the web collector. Get-SiteCollection below makes the same
                                // choice.
                                if(messageObj.isRootWeb)
                                    return new SiteCollectionBaseDataCollector(messageObj);

                                return new WebBaseDataCollector(messageObj);

                            case "Get-SiteCollection":
                                ErrorLogHost.ErrorLogger.GetForExecution().Log("DataCollectorFactory", "CreateDataCollector", "Data Collection for SiteCollection level is started.");
                                // Unlike the snapshot case, JobType is read before SiteURL and
                                // WebId, but all three are still required.
                                messageObj.jobType = nav.SelectSingleNode("//JobType").Value;
                                messageObj.currentScope = scopeValue;
                                // isSource is read before CreateLogWriter runs, so the attribute
                                // decides between the source and target log files. When it is
                                // absent, the earlier value decides.
                                if (nav.SelectSingleNode("//Job/@isSource") != null)
                                {
                                    messageObj.isSource = Convert.ToBoolean(nav.SelectSingleNode("//Job/@isSource").Value);
                                }
                                messageObj.siteUrl = nav.SelectSingleNode("//Job/@SiteURL").Value;
                                messageObj.webId = new Guid(nav.SelectSingleNode("//Job/@WebId").Value);
                                if (nav.SelectSingleNode("//Job/@IsRootWeb") != null)
                                    messageObj.isRootWeb = Convert.ToBoolean(nav.SelectSingleNode("//Job/@IsRootWeb").Value);

                                string siteLogPath = Path.Combine(Global.LogFilePath, "ActivityLog");
                                if (!Directory.Exists(siteLogPath))
                                {
                                    Directory.CreateDirectory(siteLogPath);
                                }
                                logHeader.Add("SiteUrl", messageObj.siteUrl);
                                logHeader.Add("JobId", messageObj.strJobId);
                                logHeader.Add("IsRootWeb", messageObj.isRootWeb.ToString());
                                messageObj.CreateLogWriter(siteLogPath, Global.ShortName, logHeader);
                                if (messageObj.isRootWeb)
                                    return new SiteCollectionBaseDataCollector(messageObj);

                                return new WebBaseDataCollector(messageObj);

                            case "Get-Web":
                                ErrorLogHost.ErrorLogger.GetForExecution().Log("DataCollectorFactory", "CreateDataCollector", "Data Collection for Web level is started.");
                                // Get-Web reads SiteURL and WebId as elements anywhere in the
                                // document, not as attributes of Job like the other cases.
                                messageObj.siteUrl = nav.SelectSingleNode("//SiteURL").Value;
                                messageObj.webId = new Guid(nav.SelectSingleNode("//WebId").Value);
                                string webReportLogPath = Path.Combine(Global.LogFilePath, "ActivityLog");
                                Directory.CreateDirectory(webReportLogPath);
                                logHeader.Add("SiteUrl", messageObj.siteUrl);
                                logHeader.Add("JobId", messageObj.strJobId);
                                messageObj.CreateLogWriter(webReportLogPath, Global.ShortName, logHeader);
                                // This case writes no IsRootWeb header and always returns
                                // SiteReportCollector.
                                return new SiteReportCollector(messageObj);

                            case "Get-List":
                                ErrorLogHost.ErrorLogger.GetForExecution().Log("DataCollectorFactory", "CreateDataCollector", "Data Collection for List level is started.");
                                messageObj.siteUrl = nav.SelectSingleNode("//Job/@SiteURL").Value;
                                messageObj.jobType = nav.SelectSingleNode("//JobType").Value;
                                // In this case WebId, ListId and isSource are skipped when missing
                                // or empty, so their Guid and boolean conversions cannot fail on
                                // empty text here.
                                if (nav.SelectSingleNode("//Job/@WebId") != null && nav.SelectSingleNode("//Job/@WebId").Value != "")
                                {
                                    messageObj.webId = new Guid(nav.SelectSingleNode("//Job/@WebId").Value);
                                }                           
                                if (nav.SelectSingleNode("//Job/@ListId") != null && nav.SelectSingleNode("//Job/@ListId").Value != "")
                                {
                                    messageObj.currentListId = new Guid(nav.SelectSingleNode("//Job/@ListId").Value);
                                }
                                if (nav.SelectSingleNode("//Job/@UserId") != null)
                                    messageObj.userId = nav.SelectSingleNode("//Job/@UserId").Value;
                                if (nav.SelectSingleNode("//Job/@isSource") != null && nav.SelectSingleNode("//Job/@isSource").Value != "")
                                    messageObj.isSource = Convert.ToBoolean(nav.SelectSingleNode("//Job/@isSource").Value);

                                string listLogPath = Path.Combine(Global.LogFilePath, "ActivityLog");
                                if (!Directory.Exists(listLogPath))
                                {
                                    Directory.CreateDirectory(listLogPath);
                                }
                                logHeader.Add("SiteUrl", messageObj.siteUrl);
                                logHeader.Add("JobId", messageObj.strJobId);
                                // isRootWeb is not read for this case, so the header shows
                                // whatever value the field already holds.
                                logHeader.Add("IsRootWeb", messageObj.isRootWeb.ToString());
                                messageObj.CreateLogWriter(listLogPath, Global.ShortName, logHeader);

                                // Get-List and the content type, sub site, template, permission,
                                // web part, lists and column cases below all return
                                // ListBaseDataCollector. They differ only in which nodes they read
                                // into messageObj before that.
                                return new ListBaseDataCollector(messageObj);
                            case "Get-Provision":
                                ErrorLogHost.ErrorLogger.GetForExecution().Log("Provision", "Provision", "Provisioning is started.");
                                // ServerName and Port are required; a missing node throws and ends
                                // as null. FarmType is optional and otherwise keeps its prior
                                // value.
                                messageObj.initializationServerName = nav.SelectSingleNode("//ServerName").Value;
                                messageObj.initializationPort = nav.SelectSingleNode("//Port").Value;
                                if (nav.SelectSingleNode("//FarmType") != null)
                                    messageObj.FarmType = nav.SelectSingleNode("//FarmType").Value;
                                // provisionRequestName is the only value that differs between
                                // Provision and Re-Provision; both use ProvisionDataCollector.
                                messageObj.provisionRequestName = "Provision";
                                return new ProvisionDataCollector(messageObj);

                            case "Re-Provision":
                                ErrorLogHost.ErrorLogger.GetForExecution().Log("REProvision", "REProvision", "REProvisioning is started.");
                                messageObj.initializationServerName = nav.SelectSingleNode("//ServerName").Value;
                                messageObj.initializationPort = nav.SelectSingleNode("//Port").Value;
                                if (nav.SelectSingleNode("//FarmType") != null)
                                    messageObj.FarmType = nav.SelectSingleNode("//FarmType").Value;
                                messageObj.provisionRequestName = "REProvision";
                                return new ProvisionDataCollector(messageObj);

                            // Site columns need JobType and ReportName, and the log header carries
                            // only JobId.
                            case "Get-SiteColumns":
                                messageObj.jobType = nav.SelectSingleNode("//JobType").Value;
                                messageObj.initializationrequestReportName = nav.SelectSingleNode("//ReportName").Value;
                                ErrorLogHost.ErrorLogger.GetForExecution().Log("DataCollectorFactory", "SiteColumns", "Data Collection for SiteColumns scope is started.");
                                string siteColumnsLogPath = Path.Combine(Global.LogFilePath, "ActivityLog");
                                Directory.CreateDirectory(siteColumnsLogPath);
                                logHeader.Add("JobId", messageObj.strJobId);
                                messageObj.CreateLogWriter(siteColumnsLogPath, Global.ShortName, logHeader);
                                return new SiteTreeDataCollector(messageObj);
                            case "Get-ContentType":
                                messageObj.jobType = nav.SelectSingleNode("//JobType").Value;
                                messageObj.initializationrequestReportName = nav.SelectSingleNode("//ReportName").Value;
                                ErrorLogHost.ErrorLogger.GetForExecution().Log("DataCollectorFactory", "CreateDataCollector", "Data Collection for SiteCollection level is started.");
                                // The content type, template, web part and column cases all
                                // require the SiteURL attribute, which also goes into the SiteUrl
                                // header.
                                messageObj.siteUrl = nav.SelectSingleNode("//Job/@SiteURL").Value;
                                string contentTypeLogPath = Path.Combine(Global.LogFilePath, "ActivityLog");
                                Directory.CreateDirectory(contentTypeLogPath);
                                logHeader.Add("SiteUrl", messageObj.siteUrl);
                                logHeader.Add("JobId", messageObj.strJobId);
                                messageObj.CreateLogWriter(contentTypeLogPath, Global.ShortName, logHeader);
                                return new ListBaseDataCollector(messageObj);

                            case "Get-SubSite":
                                messageObj.jobType = nav.SelectSingleNode("//JobType").Value;
                                // Sub sites additionally require an Exceptional node, stored in
                                // SubSiteException; Get-Lists below reads the same node.
                                messageObj.SubSiteException = nav.SelectSingleNode("//Exceptional").Value;
                                messageObj.initializationrequestReportName = nav.SelectSingleNode("//ReportName").Value;
                                ErrorLogHost.ErrorLogger.GetForExecution().Log("DataCollectorFactory", "CreateDataCollector", "Data Collection for SiteCollection level is started.");
                                messageObj.siteUrl = nav.SelectSingleNode("//Job/@SiteURL").Value;
                                string subSiteLogPath = Path.Combine(Global.LogFilePath, "ActivityLog");
                                Directory.CreateDirectory(subSiteLogPath);
                                logHeader.Add("SiteUrl", messageObj.siteUrl);
                                logHeader.Add("JobId", messageObj.strJobId);
                                messageObj.CreateLogWriter(subSiteLogPath, Global.ShortName, logHeader);
                                return new ListBaseDataCollector(messageObj);

                            case "Get-SiteTemplate":
                                messageObj.jobType = nav.SelectSingleNode("//JobType").Value;
                                messageObj.initializationrequestReportName = nav.SelectSingleNode("//ReportName").Value;
                                ErrorLogHost.ErrorLogger.GetForExecution().Log("DataCollectorFactory", "CreateDataCollector", "Data Collection for SiteCollection level is started.");
                                messageObj.siteUrl = nav.SelectSingleNode("//Job/@SiteURL").Value;                            
                                string siteTemplateLogPath = Path.Combine(Global.LogFilePath, "ActivityLog");
                                Directory.CreateDirectory(siteTemplateLogPath);
                                logHeader.Add("SiteUrl", messageObj.siteUrl);
                                logHeader.Add("JobId", messageObj.strJobId);
                                messageObj.CreateLogWriter(siteTemplateLogPath, Global.ShortName, logHeader);
                                return new ListBaseDataCollector(messageObj);

                            case "Get-SitePermission":
                                messageObj.jobType = nav.SelectSingleNode("//JobType").Value;
                                messageObj.initializationrequestReportName = nav.SelectSingleNode("//ReportName").Value;
                                // The permission cases also require DirectoryServerName, stored in
                                // directoryServerName for the collector.
                                messageObj.directoryServerName = nav.SelectSingleNode("//DirectoryServerName").Value;
                                ErrorLogHost.ErrorLogger.GetForExecution().Log("DataCollectorFactory", "CreateDataCollector", "Data Collection for SiteCollection level is started.");
                                messageObj.siteUrl = nav.SelectSingleNode("//Job/@SiteURL").Value;
                                string sitePermissionLogPath = Path.Combine(Global.LogFilePath, "ActivityLog");
                                Directory.CreateDirectory(sitePermissionLogPath);
                                logHeader.Add("SiteUrl", messageObj.siteUrl);
                                logHeader.Add("JobId", messageObj.strJobId);
                                messageObj.CreateLogWriter(sitePermissionLogPath, Global.ShortName, logHeader);
                                return new ListBaseDataCollector(messageObj);

                            case "Get-WebPart":
                                messageObj.jobType = nav.SelectSingleNode("//JobType").Value;
                                messageObj.initializationrequestReportName = nav.SelectSingleNode("//ReportName").Value;
                                ErrorLogHost.ErrorLogger.GetForExecution().Log("DataCollectorFactory", "CreateDataCollector", "Data Collection for SiteCollection level is started.");
                                messageObj.siteUrl = nav.SelectSingleNode("//Job/@SiteURL").Value;
                                string webPartLogPath = Path.Combine(Global.LogFilePath, "ActivityLog");
                                Directory.CreateDirectory(webPartLogPath);
                                logHeader.Add("SiteUrl", messageObj.siteUrl);
                                logHeader.Add("JobId", messageObj.strJobId);
                                messageObj.CreateLogWriter(webPartLogPath, Global.ShortName, logHeader);
                                return new ListBaseDataCollector(messageObj);

                            case "Get-Lists":
                                messageObj.jobType = nav.SelectSingleNode("//JobType").Value;
                                messageObj.initializationrequestReportName = nav.SelectSingleNode("//ReportName").Value;
                                messageObj.SubSiteException = nav.SelectSingleNode("//Exceptional").Value;
                                ErrorLogHost.ErrorLogger.GetForExecution().Log("DataCollectorFactory", "CreateDataCollector", "Data Collection for SiteCollection level is started.");
                                messageObj.siteUrl = nav.SelectSingleNode("//Job/@SiteURL").Value;
                                string listsLogPath = Path.Combine(Global.LogFilePath, "ActivityLog");
                                Directory.CreateDirectory(listsLogPath);
                                logHeader.Add("SiteUrl", messageObj.siteUrl);
                                logHeader.Add("JobId", messageObj.strJobId);
                                messageObj.CreateLogWriter(listsLogPath, Global.ShortName, logHeader);
                                return new ListBaseDataCollector(messageObj);
                            case "Get-ListPermission":
                                messageObj.jobType = nav.SelectSingleNode("//JobType").Value;
                                messageObj.initializationrequestReportName = nav.SelectSingleNode("//ReportName").Value;
                                messageObj.directoryServerName = nav.SelectSingleNode("//DirectoryServerName").Value;
                                ErrorLogHost.ErrorLogger.GetForExecution().Log("DataCollectorFactory", "CreateDataCollector", "Data Collection for ListPermission level is started.");
                                messageObj.siteUrl = nav.SelectSingleNode("//Job/@SiteURL").Value;
                                string listPermissionLogPath = Path.Combine(Global.LogFilePath, "ActivityLog");
                                Directory.CreateDirectory(listPermissionLogPath);
                                logHeader.Add("SiteUrl", messageObj.siteUrl);
                                logHeader.Add("JobId", messageObj.strJobId);
                                messageObj.CreateLogWriter(listPermissionLogPath, Global.ShortName, logHeader);
                                return new ListBaseDataCollector(messageObj);

                            case "Get-ListColumns":
                                messageObj.jobType = nav.SelectSingleNode("//JobType").Value;
                                messageObj.initializationrequestReportName = nav.SelectSingleNode("//ReportName").Value;
                                ErrorLogHost.ErrorLogger.GetForExecution().Log("DataCollectorFactory", "CreateDataCollector", "Data Collection for List level is started.");
                                messageObj.siteUrl = nav.SelectSingleNode("//Job/@SiteURL").Value;
                                string listColumnsLogPath = Path.Combine(Global.LogFilePath, "ActivityLog");
                                Directory.CreateDirectory(listColumnsLogPath);
                                logHeader.Add("SiteUrl", messageObj.siteUrl);
                                logHeader.Add("JobId", messageObj.strJobId);
                                messageObj.CreateLogWriter(listColumnsLogPath, Global.ShortName, logHeader);
                                return new ListBaseDataCollector(messageObj);

                            case "Get-ListTemplate":
                                messageObj.jobType = nav.SelectSingleNode("//JobType").Value;
                                messageObj.initializationrequestReportName = nav.SelectSingleNode("//ReportName").Value;
                                ErrorLogHost.ErrorLogger.GetForExecution().Log("DataCollectorFactory", "CreateDataCollector", "Data Collection for List level is started.");
                                messageObj.siteUrl = nav.SelectSingleNode("//Job/@SiteURL").Value;
                                string listTemplateLogPath = Path.Combine(Global.LogFilePath, "ActivityLog");
                                Directory.CreateDirectory(listTemplateLogPath);
                                logHeader.Add("SiteUrl", messageObj.siteUrl);
                                logHeader.Add("JobId", messageObj.strJobId);
                                messageObj.CreateLogWriter(listTemplateLogPath, Global.ShortName, logHeader);
                                return new ListBaseDataCollector(messageObj);

                            case "Get-ListContentType":
                                messageObj.jobType = nav.SelectSingleNode("//JobType").Value;
                                messageObj.initializationrequestReportName = nav.SelectSingleNode("//ReportName").Value;
                                ErrorLogHost.ErrorLogger.GetForExecution().Log("DataCollectorFactory", "CreateDataCollector", "Data Collection for List level is started.");
                                messageObj.siteUrl = nav.SelectSingleNode("//Job/@SiteURL").Value;
                                string listContentTypeLogPath = Path.Combine(Global.LogFilePath, "ActivityLog");
                                Directory.CreateDirectory(listContentTypeLogPath);
                                logHeader.Add("SiteUrl", messageObj.siteUrl);
                                logHeader.Add("JobId", messageObj.strJobId);
                                messageObj.CreateLogWriter(listContentTypeLogPath, Global.ShortName, logHeader);
                                return new ListBaseDataCollector(messageObj);

                            // Audit and AuditSettings share one case. As in the usage case, the
                            // header uses the resolved siteUrl.
                            case "Audit":
                            case "AuditSettings":
                                string  path = Path.Combine(Global.LogFilePath, "ActivityLog");
                                if (!Directory.Exists(path))
                                {
                                    Directory.CreateDirectory(path);
                                }
                                logHeader.Add("SiteUrl", messageObj.siteUrl);
                                logHeader.Add("JobId", messageObj.strJobId);
                                // Audit settings use the report log writer, so isSource has no
                                // effect on the file name.
                                messageObj.CreateReportLogWriter(path, Global.ShortName, logHeader);
                              ErrorLogHost.ErrorLogger.GetForExecution().Log("DataCollectorFactory", "CreateDataCollector", "Update Audit settings - started.");
                                return new AuditSettingsUpdater(messageObj);
                        }

                    }

                }
                catch (Exception ex)
                {
                    // Only ex.Message is logged. The caller receives null and cannot tell a
                    // failure from an unmatched job name.
                    ErrorLogHost.ErrorLogger.GetForExecution().Log("DataCollectorFactory", "CreateDataCollector", ex.Message);
                }

               
                // Reached after an exception, or when no Job/@Name value matches a case.
                return null;
            }

            /// <summary>
            /// Runs once before RequestParser is first used, so Global, whose LogFilePath and
            /// ShortName build every log path and file name above, is ready for each Parse call.
            /// </summary>
            static RequestParser()
            {
                Global = new ProductDetails();
            }
        }
    }
}
