/*
 * Turns an XML job request into a configured report collector, or into a completion notice when
 * the evaluation period has run out. The nested static factory reads the request document held by
 * the ReportRequestManager instance, copies dozens of optional values into that instance's fields,
 * and then walks each Job/@Name value, treating it as a method name. The first recognised name
 * decides which collector is built, after any per-case fields, the activity log writer and the
 * status writer are set up. The collector receives the same manager, so all the state gathered
 * here reaches it through that object. Unknown names, a caught exception and the expired path all
 * produce null.
 */
using System;
using System.Web;
using System.Data;
using System.Linq;
using System.Xml;
using System.Xml.XPath;
using System.Xml.Serialization;
using System.Collections.Generic;
using Microsoft.SharePoint;
using System.DirectoryServices;
using Reporting;
using System.IO;
using BririVan.Core;
using BririVan.Models;
using Collectors;


namespace ReportCollection
{
    internal partial class ReportRequestManager
    {
        internal static partial class CollectorFactory
        {
            /// <summary>
            /// Runs once, before the factory's first use, so every CreateCollector call shares one
            /// ProductDetails instance for the log folder path and short name.
            /// </summary>
            static CollectorFactory()
            {
                // The log-writer cases below read LogFilePath and ShortName from this shared
                // instance.
                _productDetails = new BririVan.Core.ProductDetails();
            }

            /// <summary>
            /// Creates the DataCollector Object based on the Request.
            /// </summary>
            internal static ReportCollector CreateCollector(ReportRequestManager s)
            {
                // Every failure in the body, whether a missing node, a bad conversion or an I/O
                // error, is caught below, logged by message only, and turned into a null result.
                try
                {
                    // When the evaluation period has expired, no collector is built. The method
                    // only emits a small status document and returns null, so callers must be
                    // ready for a null result even on a well-formed request.
                    if (BririVan.Models.Product.IsEvalPeriodExpired)
                    {


                        // The status writer is initialised first. It is then rebuilt over a fresh
                        // MemoryStream owned by the status message, so the expired-status XML is
                        // written into that stream.
                        s.InitializeStatusWriter();
                        s._statusMessage.ProcessStatusStream = new MemoryStream();
                        XmlWriterSettings settings = new XmlWriterSettings();
                        s._statusWriter = XmlWriter.Create((Stream)s._statusMessage.ProcessStatusStream, settings);
                        // The document has the shape Data/Scope="Completed"/JobId/ReportName.
                        // JobId and ReportName are written even when they are empty strings.
                        s._statusWriter.WriteStartElement("Data");
                        XmlWriterHelper.WriteElement(s._statusWriter, "Scope", "Completed");
                        // "//JobId" matches the first JobId element anywhere in the request. If
                        // the node is absent, the local keeps its empty-string default.
                        XPathNavigator expiredNav = s._document.CreateNavigator();
                        string jbd = "";
                        string rpt = "";
                        if (expiredNav.SelectSingleNode("//JobId") != null)
                        {
                            jbd = expiredNav.SelectSingleNode("//JobId").Value;
                        }
                        XmlWriterHelper.WriteElement(s._statusWriter, "JobId", jbd);
                        if (expiredNav.SelectSingleNode("//ReportName") != null)
                        {
                            rpt = expiredNav.SelectSingleNode("//ReportName").Value;
                        }
                        XmlWriterHelper.WriteElement(s._statusWriter, "ReportName", rpt);
                        s._statusWriter.WriteEndElement();
                        // The writer must be flushed and closed before the stream is rewound.
                        // Otherwise buffered XML may not yet be in the stream that the callback
                        // reads.
                        s._statusWriter.Flush();
                        s._statusWriter.Close();
                        // The stream is rewound to position 0 so the notification consumer reads
                        // the document from its start rather than from the end left by the writer.
                        s._statusMessage.ProcessStatusStream.Position = 0;
                        // A notification is sent only when both JobId and ReportName were found
                        // and non-empty. For example, a request with JobId "12" but no ReportName
                        // writes the stream but sends nothing.
                        if (rpt != "" && jbd != "")
                            s._callback.OnNotificationSend(s._statusMessage.ProcessStatusStream);

                        return null;
                    }
                    // The factory is static, so this cancel id is shared by all calls. It is reset
                    // to "0" on each non-expired call and replaced only when a CancelJobId element
                    // is present.
                    _cancelJobId = "0";
                    // This iterator stays null unless at least one Job element has a Name
                    // attribute. In that case the foreach below throws, the catch logs it, and the
                    // method returns null.
                    XPathNodeIterator xpathNodeIterator = null;
                    // Each lookup below uses a "//" path, so it finds the first matching node
                    // anywhere in the document. An absent node leaves the target field untouched,
                    // keeping whatever value the manager already held.
                    XPathNavigator nav = s._document.CreateNavigator();
                    if (nav.SelectSingleNode("//Job/@Name") != null)
                    {
                        xpathNodeIterator = nav.Select("//Job/@Name");
                    }
                    if (nav.SelectSingleNode("//Scope") != null)
                    {
                        // The value is split on commas without trimming. "a, b" gives "a" and "
                        // b", and an empty value adds one empty string. AddRange appends to the
                        // existing list rather than replacing it.
                        s._scopes.AddRange(nav.SelectSingleNode("//Scope").Value.Split(','));
                    }
                    if (nav.SelectSingleNode("//Settings") != null)
                    {
                        s._settings.AddRange(nav.SelectSingleNode("//Settings").Value.Split(','));
                    }
                    if (nav.SelectSingleNode("//JobId") != null)
                    {
                        s._jobId = nav.SelectSingleNode("//JobId").Value;
                    }
                    if (nav.SelectSingleNode("//User") != null)
                    {
                        s._userId = nav.SelectSingleNode("//User").Value;
                    }
                    if (nav.SelectSingleNode("//ReportName") != null)
                    {
                        s._requestReportName = nav.SelectSingleNode("//ReportName").Value;
                    }
                    if (nav.SelectSingleNode("//ReportScope") != null)
                    {
                        // Convert.ToInt16 throws on non-numeric text, on an empty value, or on a
                        // number outside -32768..32767. For example, "40000" overflows and ends in
                        // the catch with a null result.
                        s._reportScope = Convert.ToInt16(nav.SelectSingleNode("//ReportScope").Value);
                    }
                    if (nav.SelectSingleNode("//Url") != null)
                    {
                        s._requestUrl = nav.SelectSingleNode("//Url").Value;
                    }
                    if (nav.SelectSingleNode("//ConString") != null)
                    {
                        // The stored connection string goes through two Decrypt passes. The output
                        // of the first pass has the literal "SPINSIGHT" removed, and only then is
                        // it decrypted again, so the order of these three steps matters.
                        s._requestConnectionString = nav.SelectSingleNode("//ConString").Value;
                        s._requestConnectionString = Utility.Decrypt(s._requestConnectionString);
                        s._requestConnectionString = Utility.Decrypt(s._requestConnectionString.Replace("SPINSIGHT", ""));
                    }
                    if (nav.SelectSingleNode("//DateRange") != null)
                    {
                        s._requestDateRange = nav.SelectSingleNode("//DateRange").Value;
                    }
                    if (nav.SelectSingleNode("//NoOfDays") != null)
                    {
                        // This is a 16-bit parse like ReportScope, so a day count above 32767
                        // throws and the method returns null.
                        s._requestDays = Convert.ToInt16(nav.SelectSingleNode("//NoOfDays").Value);
                    }
                    if (nav.SelectSingleNode("//ReportType") != null)
                    {
                        s._reportType = nav.SelectSingleNode("//ReportType").Value;
                    }

                    if (nav.SelectSingleNode("//AuditUrl") != null)
                    {
                        // The AuditUrl list is also comma-split and appended untrimmed. This
                        // branch also reads Job/@Name directly, so an AuditUrl without any named
                        // Job throws. The value stored in _jobName is later overwritten by the
                        // copy of _category.
                        s._auditUrls.AddRange(nav.SelectSingleNode("//AuditUrl").Value.Split(','));
                        s._jobName = nav.SelectSingleNode("//Job/@Name").Value;
                    }
                    if (nav.SelectSingleNode("//DoNotOverWrite") != null)
                    {
                        // Convert.ToBoolean accepts "True" or "false" in any letter case. Text
                        // such as "1" or "yes" throws FormatException, and the whole call then
                        // returns null. The same rule holds for every Check* flag below.
                        s._doNotOverwrite = Convert.ToBoolean(nav.SelectSingleNode("//DoNotOverWrite").Value);
                    }
                    if (nav.SelectSingleNode("//CheckView") != null)
                    {
                        s._checkView = Convert.ToBoolean(nav.SelectSingleNode("//CheckView").Value);
                    }
                    if (nav.SelectSingleNode("//CheckEdit") != null)
                    {
                        s._checkEdit = Convert.ToBoolean(nav.SelectSingleNode("//CheckEdit").Value);
                    }

                    if (nav.SelectSingleNode("//CheckCheckIn") != null)
                    {
                        s._checkCheckIn = Convert.ToBoolean(nav.SelectSingleNode("//CheckCheckIn").Value);
                    }
                    if (nav.SelectSingleNode("//CheckCopy") != null)
                    {
                        s._checkCopy = Convert.ToBoolean(nav.SelectSingleNode("//CheckCopy").Value);
                    }
                    if (nav.SelectSingleNode("//CheckDelete") != null)
                    {
                        s._checkDelete = Convert.ToBoolean(nav.SelectSingleNode("//CheckDelete").Value);
                    }
                    if (nav.SelectSingleNode("//CheckEditContent") != null)
                    {
                        s._checkEditContent = Convert.ToBoolean(nav.SelectSingleNode("//CheckEditContent").Value);
                    }
                    if (nav.SelectSingleNode("//CheckSearch") != null)
                    {
                        s._checkSearch = Convert.ToBoolean(nav.SelectSingleNode("//CheckSearch").Value);
                    }
                    if (nav.SelectSingleNode("//CheckEditUser") != null)
                    {
                        s._checkEditUser = Convert.ToBoolean(nav.SelectSingleNode("//CheckEditUser").Value);
                    }
                    if (nav.SelectSingleNode("//AuditLogTrim") != null)
                    {
                        s._auditLogTrim = Convert.ToBoolean(nav.SelectSingleNode("//AuditLogTrim").Value);
                    }
                    if (nav.SelectSingleNode("//RetentionPeriod") != null)
                    {
                        // The retention period is parsed as a 32-bit integer, so its range is
                        // wider than ReportScope and NoOfDays.
                        s._retentionPeriod = Convert.ToInt32(nav.SelectSingleNode("//RetentionPeriod").Value);
                    }
                    if (nav.SelectSingleNode("//AuditLogLocation") != null)
                    {
                        s._auditLogLocation = nav.SelectSingleNode("//AuditLogLocation").Value;
                    }
                    if (nav.SelectSingleNode("//StartDate") != null)
                    {
                        // Convert.ToDateTime parses with the current culture, so a date such as
                        // "03/04/2020" can be read as either day-first or month-first depending on
                        // the machine settings.
                        s._startDate = Convert.ToDateTime(nav.SelectSingleNode("//StartDate").Value);
                    }
                    if (nav.SelectSingleNode("//EndDate") != null)
                    {
                        s._endDate = Convert.ToDateTime(nav.SelectSingleNode("//EndDate").Value);
                    }
                    // The site URL prefers the Job element's SiteURL attribute and falls back to
                    // the Url element. If neither is present, _siteUrl keeps its previous value.
                    if (nav.SelectSingleNode("//Job/@SiteURL") != null)
                    {
                        s._siteUrl = nav.SelectSingleNode("//Job/@SiteURL").Value;
                    }

                    else if (nav.SelectSingleNode("//Url") != null)
                    {
                        s._siteUrl = nav.SelectSingleNode("//Url").Value;
                    }

                    if (nav.SelectSingleNode("//ReportADScope") != null)
                    {
                        // Unlike the AddRange lists above, this replaces _adScope with a new list
                        // built from the comma-split value.
                        s._adScope = nav.SelectSingleNode("//ReportADScope").Value.Split(',').ToList();
                    }
                    if (nav.SelectSingleNode("//ReportADUsers") != null)
                    {
                        s._adUsers = nav.SelectSingleNode("//ReportADUsers").Value;
                    }
                    if (nav.SelectSingleNode("//ListTemplates") != null)
                    {
                        s._listTemplates = nav.SelectSingleNode("//ListTemplates").Value;
                    }
                    if (nav.SelectSingleNode("//CancelJobId") != null)
                    {
                        _cancelJobId = nav.SelectSingleNode("//CancelJobId").Value;
                    }

                    if (nav.SelectSingleNode("//ReportCancel") != null)
                    {
                        // IsCancelNeeded is not a field on the manager. This method sets it only
                        // when ReportCancel is present, so without that element it is left as it
                        // was.
                        IsCancelNeeded = Convert.ToBoolean(nav.SelectSingleNode("//ReportCancel").Value);
                    }

                    if (nav.SelectSingleNode("//ADServerName") != null)
                    {
                        s._adServerName = nav.SelectSingleNode("//ADServerName").Value;
                    }

                    if (nav.SelectSingleNode("//IsLastVisitedDateNeeded") != null)
                    {
                        s._isLastVisitedDateNeeded = Convert.ToBoolean(nav.SelectSingleNode("//IsLastVisitedDateNeeded").Value);
                    }

                    if (nav.SelectSingleNode("//agentName") != null)
                    {
                        s._agentName = nav.SelectSingleNode("//agentName").Value;
                    }
                    // From here, request-level values are copied into the working fields that the
                    // collectors use. The progress maximum is fixed at 100.
                    s._progressMaximum = 100.0f;
                    s._url = s._requestUrl;
                    s._reportName = s._requestReportName;
                    s._scope = s._reportScope;
                    s._connectionString = s._requestConnectionString;
                    s._dateRange = s._requestDateRange;
                    s._days = s._requestDays;
                    // These copies are taken before the per-method cases run. Cases that later
                    // re-read ReportName into _requestReportName do not change _reportName, which
                    // keeps the value copied here.
                    s._reportJobId = s._jobId;
                    s._reportUserId = s._userId;
                    // _webId is copied before Get-SnapshotWeb, Get-SiteCollection, Get-Web or
                    // Get-List assign it. _reportWebId therefore holds whatever _webId held before
                    // this call.
                    s._reportWebId = s._webId;
                    // _jobName takes _category as it stands before the loop, meaning the previous
                    // call's category or its initial value. This replaces any Job/@Name stored by
                    // the AuditUrl branch.
                    s._jobName = s._category;

                    // Each Job/@Name value is tried in document order. The first one that matches
                    // a case returns a collector. Names that match no case fall through to the
                    // next Job, and if none match, the loop ends and null is returned.
                    foreach (XPathNavigator itr in xpathNodeIterator)
                    {
                        // _category is updated for every Job name visited, including names that
                        // match no case.
                        s._category = itr.Value.ToString();
                        // A fresh header dictionary is created per Job name. Each case adds
                        // distinct keys, so Dictionary.Add does not hit a duplicate key.
                        Dictionary<string, string> logHeaders = new Dictionary<string, string>();
                        string method = itr.Value;
                        // By operator precedence the URL check applies only to Get-List.
                        // Get-SnapshotWeb and Get-SiteCollection always enter, while Get-List
                        // enters only when _siteUrl was set earlier, for example from Job/@SiteURL
                        // or Url.
                        if ((s._siteUrl != null && method == "Get-List") || method == "Get-SnapshotWeb" || method == "Get-SiteCollection")
                        {
                            if (nav.SelectSingleNode("//Job/@ListId") != null)
                            {
                                // new Guid throws FormatException on an empty or malformed ListId
                                // here, because this block checks only for presence. The Get-List
                                // case below also checks for an empty value.
                                s._listId = new Guid(nav.SelectSingleNode("//Job/@ListId").Value);
                            }
                            if (nav.SelectSingleNode("//Job/@isSource") != null)
                            {
                                s._countIsSource = Convert.ToBoolean(nav.SelectSingleNode("//Job/@isSource").Value);
                            }
                            // The total count is requested before the switch assigns the
                            // case-specific _siteUrl and _webId, so it sees the values gathered by
                            // the earlier lookups.
                            s.GetTotalCountDetails(method);
                        }
                        switch (method)
                        {
                            case "Get-UsageReports":
                                {

                                    // Logs go into an ActivityLog subfolder of the product log
                                    // path. CreateDirectory also creates any missing parent
                                    // folders, so the Exists check only avoids a redundant call.
                                    string logfile = String.Concat(_productDetails.LogFilePath, @"\ActivityLog");
                                    if (!Directory.Exists(logfile))
                                    {
                                        Directory.CreateDirectory(logfile);
                                    }
                                    // Usage reports are logged against _siteUrl, which may come
                                    // from Job/@SiteURL. The other report cases log _requestUrl,
                                    // which comes only from the Url element.
                                    logHeaders.Add("SiteUrl", s._siteUrl);
                                    logHeaders.Add("JobId", s._jobId);
                                    // The log writer is set up before the status writer, and both
                                    // are in place before the collector is constructed with the
                                    // manager.
                                    s.CreateReportLogWriter(logfile, _productDetails.ShortName, logHeaders);


                                    s.InitializeStatusWriter();
                                    return new UsageDataCollector(s);
                                }
                            case "Get-SecurityReports":
                                {

                                    string logfile = String.Concat(_productDetails.LogFilePath, @"\ActivityLog");
                                    if (!Directory.Exists(logfile))
                                    {
                                        Directory.CreateDirectory(logfile);
                                    }
                                    logHeaders.Add("SiteUrl", s._requestUrl);
                                    logHeaders.Add("JobId", s._jobId);
                                    s.CreateReportLogWriter(logfile, _productDetails.ShortName, logHeaders);

                                    s.InitializeStatusWriter();

                                    return new SecurityDataCollectorManager(s);
                                }
                            case "Get-AuditReports":
                                {

                                    string logfile = String.Concat(_productDetails.LogFilePath, @"\ActivityLog");
                                    if (!Directory.Exists(logfile))
                                    {
                                        Directory.CreateDirectory(logfile);
                                    }
                                    logHeaders.Add("SiteUrl", s._requestUrl);
                                    logHeaders.Add("JobId", s._jobId);
                                    s.CreateReportLogWriter(logfile, _productDetails.ShortName, logHeaders);

                                    s.InitializeStatusWriter();
                                    return new AuditReportCollector(s);
                                }
                            case "Get-PolicyReports":
                                {

                                    string logfile = String.Concat(_productDetails.LogFilePath, @"\ActivityLog");
                                    if (!Directory.Exists(logfile))
                                    {
                                        Directory.CreateDirectory(logfile);
                                    }
                                    logHeaders.Add("SiteUrl", s._requestUrl);
                                    logHeaders.Add("JobId", s._jobId);
                                    s.CreateReportLogWriter(logfile, _productDetails.ShortName, logHeaders);

                                    s.InitializeStatusWriter();
                                    return new PolicySettingsDispatchCollector(s);
                                }
                            case "Get-ConfigurationReports":
                                {

                                    string logfile = String.Concat(_productDetails.LogFilePath, @"\ActivityLog");
                                    if (!Directory.Exists(logfile))
                                    {
                                        Directory.CreateDirectory(logfile);
                                    }
                                    logHeaders.Add("SiteUrl", s._requestUrl);
                                    logHeaders.Add("JobId", s._jobId);
                                    s.CreateReportLogWriter(logfile, _productDetails.ShortName, logHeaders);

                                    s.InitializeStatusWriter();
                                    return new ConfigurationReportCollector(s);
                                }
                            case "Get-WebInstanceID":
                                {

                                    string logfile = String.Concat(_productDetails.LogFilePath, @"\ActivityLog");
                                    if (!Directory.Exists(logfile))
                                    {
                                        Directory.CreateDirectory(logfile);
                                    }
                                    logHeaders.Add("SiteUrl", s._requestUrl);
                                    logHeaders.Add("JobId", s._jobId);
                                    s.CreateReportLogWriter(logfile, _productDetails.ShortName, logHeaders);

                                    // This case sets up the report log writer but does not call
                                    // InitializeStatusWriter before returning its collector.
                                    return new WebInstanceCollector(s);
                                }
                            case "Get-MigrationPlanning":
                                {

                                    string logfile = String.Concat(_productDetails.LogFilePath, @"\ActivityLog");
                                    if (!Directory.Exists(logfile))
                                    {
                                        Directory.CreateDirectory(logfile);
                                    }
                                    logHeaders.Add("SiteUrl", s._requestUrl);
                                    logHeaders.Add("JobId", s._jobId);
                                    s.CreateReportLogWriter(logfile, _productDetails.ShortName, logHeaders);

                                    s.InitializeStatusWriter();
                                    return new InventoryDispatchCollector(s);
                                }
                            case "IISAutoConfigSettings":
                                {

                                    string logfile = String.Concat(_productDetails.LogFilePath, @"\ActivityLog");
                                    if (!Directory.Exists(logfile))
                                    {
                                        Directory.CreateDirectory(logfile);
                                    }
                                    logHeaders.Add("SiteUrl", s._requestUrl);
                                    logHeaders.Add("JobId", s._jobId);
                                    s.CreateReportLogWriter(logfile, _productDetails.ShortName, logHeaders);

                                    s.InitializeStatusWriter();
                                    return new IisSettingsCollector(s);
                                }
                            case "DetectTopSiteUsers":
                                {

                                    string logfile = String.Concat(_productDetails.LogFilePath, @"\ActivityLog");
                                    if (!Directory.Exists(logfile))
                                    {
                                        Directory.CreateDirectory(logfile);
                                    }
                                    logHeaders.Add("SiteUrl", s._requestUrl);
                                    logHeaders.Add("JobId", s._jobId);
                                    s.CreateReportLogWriter(logfile, _productDetails.ShortName, logHeaders);

                                    s.InitializeStatusWriter();
                                    return new DetectTopSiteUsersCollector(s);
                                }
                            case "Initiate-HeartbeatService":
                                {
                                    // The heartbeat collector is returned with no log folder, log
                                    // writer or status writer set up by this factory.
                                    return new HeartbeatCollector(s);
                                }
                            case "Get-All":
                                {
                                    // JobType and ReportName are read without null checks. A
                                    // request missing either element throws here, and the method
                                    // returns null through the catch.
                                    s._jobType = nav.SelectSingleNode("//JobType").Value;
                                    s._requestReportName = nav.SelectSingleNode("//ReportName").Value;

                                    // The informational message goes through LogError, so it
                                    // appears in the error log alongside real failures.
                                    ErrorLogHost.ErrorLogger.GetInstance().LogError("DataCollectorFactory", "CreateDataCollector", "Initialize heart beat service.");

                                    return new InitializationCollector(s);
                                }
                            case "Get-Farm":
                                {
                                    ErrorLogHost.ErrorLogger.GetInstance().LogError("DataCollectorFactory", "CreateDataCollector", "Data Collection for Farm level is started.");
                                    return new FarmDataCollector(s);
                                }
                            case "Get-WebApplication":
                                {
                                    ErrorLogHost.ErrorLogger.GetInstance().LogError("DataCollectorFactory", "CreateDataCollector", "Data Collection for WebApplication level is started.");
                                    // Job/@SiteURL is required here. If it is absent, reading its
                                    // value throws and the call ends in the catch with a null
                                    // result.
                                    s._siteUrl = nav.SelectSingleNode("//Job/@SiteURL").Value;
                                    return new WebApplicationTreeCollector(s);
                                }
                            case "Get-SnapshotWeb":
                                {
                                    // Get-SnapshotWeb requires Job/@SiteURL, JobType and a
                                    // parseable Job/@WebId. Any missing or malformed value throws
                                    // before a collector is created.
                                    s._siteUrl = nav.SelectSingleNode("//Job/@SiteURL").Value;
                                    s._taskName = method;
                                    s._jobType = nav.SelectSingleNode("//JobType").Value;
                                    s._webId = new Guid(nav.SelectSingleNode("//Job/@WebId").Value);
                                    ErrorLogHost.ErrorLogger.GetInstance().LogError("DataCollectorFactory", "CreateDataCollector", "Data Collection for Web level is started.");
                                    // If the IsRootWeb attribute is absent, _isRootWeb keeps its
                                    // prior value, and that value still decides which collector is
                                    // returned below.
                                    if (nav.SelectSingleNode("//Job/@IsRootWeb") != null)
                                    {
                                        s._isRootWeb = Convert.ToBoolean(nav.SelectSingleNode("//Job/@IsRootWeb").Value);
                                    }

                                    string logPath = String.Concat(_productDetails.LogFilePath, @"\ActivityLog");
                                    if (!Directory.Exists(logPath))
                                    {
                                        Directory.CreateDirectory(logPath);
                                    }
                                    logHeaders.Add("SiteUrl", s._siteUrl);
                                    logHeaders.Add("JobId", s._jobId);
                                    logHeaders.Add("IsRootWeb", s._isRootWeb.ToString());
                                    // These page-level cases use CreateLogWriter rather than
                                    // CreateReportLogWriter, and add an IsRootWeb header, for
                                    // example "True" or "False", next to SiteUrl and JobId.
                                    s.CreateLogWriter(logPath, _productDetails.ShortName, logHeaders);

                                    // A root web gets the site-collection collector and any other
                                    // web gets the web-level one. For example, IsRootWeb="true"
                                    // returns SiteCollectionDataCollector.
                                    if (s._isRootWeb)
                                    {
                                        return new SiteCollectionDataCollector(s);
                                    }
                                    else
                                    {
                                        return new WebBaseDataCollector(s);
                                    }
                                }
                            case "Get-SiteCollection":
                                {
                                    ErrorLogHost.ErrorLogger.GetInstance().LogError("DataCollectorFactory", "CreateDataCollector", "Data Collection for SiteCollection level is started.");
                                    // Get-SiteCollection requires JobType, Job/@SiteURL and
                                    // Job/@WebId. The isSource and IsRootWeb attributes are
                                    // optional and keep prior values when absent.
                                    s._jobType = nav.SelectSingleNode("//JobType").Value;
                                    s._taskName = method;
                                    if (nav.SelectSingleNode("//Job/@isSource") != null)
                                    {
                                        s._isSource = Convert.ToBoolean(nav.SelectSingleNode("//Job/@isSource").Value);
                                    }
                                    s._siteUrl = nav.SelectSingleNode("//Job/@SiteURL").Value;
                                    s._webId = new Guid(nav.SelectSingleNode("//Job/@WebId").Value);
                                    if (nav.SelectSingleNode("//Job/@IsRootWeb") != null)
                                    {
                                        s._isRootWeb = Convert.ToBoolean(nav.SelectSingleNode("//Job/@IsRootWeb").Value);
                                    }

                                    string logPath = String.Concat(_productDetails.LogFilePath, @"\ActivityLog");
                                    if (!Directory.Exists(logPath))
                                    {
                                        Directory.CreateDirectory(logPath);
                                    }
                                    logHeaders.Add("SiteUrl", s._siteUrl);
                                    logHeaders.Add("JobId", s._jobId);
                                    logHeaders.Add("IsRootWeb", s._isRootWeb.ToString());
                                    s.CreateLogWriter(logPath, _productDetails.ShortName, logHeaders);

                                    // The same root-web rule as Get-SnapshotWeb picks between the
                                    // site-collection and web-level collectors.
                                    if (s._isRootWeb)
                                    {
                                        return new SiteCollectionDataCollector(s);
                                    }
                                    else
                                    {
                                        return new WebBaseDataCollector(s);
                                    }
                                }
                            case "Get-Web":
                                {
                                    ErrorLogHost.ErrorLogger.GetInstance().LogError("DataCollectorFactory", "CreateDataCollector", "Data Collection for Web level is started.");
                                    // Unlike the other page-level cases, Get-Web reads standalone
                                    // SiteURL and WebId elements instead of Job attributes, and it
                                    // sets up no log writer.
                                    s._siteUrl = nav.SelectSingleNode("//SiteURL").Value;
                                    s._webId = new Guid(nav.SelectSingleNode("//WebId").Value);
                                    return new WebDataCollector(s);
                                }
                            case "Get-List":
                                {
                                    ErrorLogHost.ErrorLogger.GetInstance().LogError("DataCollectorFactory", "CreateDataCollector", "Data Collection for List level is started.");
                                    s._siteUrl = nav.SelectSingleNode("//Job/@SiteURL").Value;
                                    s._jobType = nav.SelectSingleNode("//JobType").Value;
                                    // WebId and ListId are parsed only when present and non-empty,
                                    // so an empty attribute leaves the previous Guid in place
                                    // instead of throwing.
                                    if (nav.SelectSingleNode("//Job/@WebId") != null && nav.SelectSingleNode("//Job/@WebId").Value != "")
                                    {
                                        s._webId = new Guid(nav.SelectSingleNode("//Job/@WebId").Value);
                                    }
                                    if (nav.SelectSingleNode("//Job/@ListId") != null && nav.SelectSingleNode("//Job/@ListId").Value != "")
                                    {
                                        s._listId = new Guid(nav.SelectSingleNode("//Job/@ListId").Value);
                                    }
                                    // A Job/@UserId attribute replaces the user id read from the
                                    // User element. _reportUserId already holds the earlier copy
                                    // and does not change.
                                    if (nav.SelectSingleNode("//Job/@UserId") != null)
                                    {
                                        s._userId = nav.SelectSingleNode("//Job/@UserId").Value;
                                    }
                                    if (nav.SelectSingleNode("//Job/@isSource") != null && nav.SelectSingleNode("//Job/@isSource").Value != "")
                                    {
                                        s._isSource = Convert.ToBoolean(nav.SelectSingleNode("//Job/@isSource").Value);
                                    }

                                    string logPath = String.Concat(_productDetails.LogFilePath, @"\ActivityLog");
                                    if (!Directory.Exists(logPath))
                                    {
                                        Directory.CreateDirectory(logPath);
                                    }
                                    logHeaders.Add("SiteUrl", s._siteUrl);
                                    logHeaders.Add("JobId", s._jobId);
                                    // The IsRootWeb header uses whatever _isRootWeb holds, because
                                    // this case never reads the attribute.
                                    logHeaders.Add("IsRootWeb", s._isRootWeb.ToString());
                                    s.CreateLogWriter(logPath, _productDetails.ShortName, logHeaders);
                                    return new ListBaseDataCollector(s);
                                }
                            case "Get-Provision":
                                {
                                    ErrorLogHost.ErrorLogger.GetInstance().LogError("Provision", "Provision", "Provisioning is started.");
                                    // ServerName and Port are mandatory for provisioning, while
                                    // FarmType is optional. This case and Re-Provision differ only
                                    // in the mode string stored and the log text.
                                    s._serverName = nav.SelectSingleNode("//ServerName").Value;
                                    s._port = nav.SelectSingleNode("//Port").Value;
                                    if (nav.SelectSingleNode("//FarmType") != null)
                                    {
                                        s._farmType = nav.SelectSingleNode("//FarmType").Value;
                                    }
                                    s._provisionMode = "Provision";
                                    return new ProvisionDataCollector(s);
                                }
                            case "Re-Provision":
                                {
                                    ErrorLogHost.ErrorLogger.GetInstance().LogError("REProvision", "REProvision", "REProvisioning is started.");
                                    s._serverName = nav.SelectSingleNode("//ServerName").Value;
                                    s._port = nav.SelectSingleNode("//Port").Value;
                                    if (nav.SelectSingleNode("//FarmType") != null)
                                    {
                                        s._farmType = nav.SelectSingleNode("//FarmType").Value;
                                    }
                                    // The same collector type serves both modes. _provisionMode is
                                    // the only value this factory sets differently between
                                    // provisioning and re-provisioning.
                                    s._provisionMode = "REProvision";
                                    return new ProvisionDataCollector(s);
                                }
                            case "Get-ContentType":
                                {
                                    // This and the following cases that return
                                    // ListBaseDataCollector all require JobType, ReportName and
                                    // Job/@SiteURL. Some also require Exceptional or
                                    // DirectoryServerName, and none of them sets up a log writer.
                                    s._jobType = nav.SelectSingleNode("//JobType").Value;
                                    s._requestReportName = nav.SelectSingleNode("//ReportName").Value;

                                    ErrorLogHost.ErrorLogger.GetInstance().LogError("DataCollectorFactory", "CreateDataCollector", "Data Collection for SiteCollection level is started.");
                                    s._siteUrl = nav.SelectSingleNode("//Job/@SiteURL").Value;
                                    return new ListBaseDataCollector(s);
                                }
                            case "Get-SiteColumns":
                                {
                                    s._jobType = nav.SelectSingleNode("//JobType").Value;
                                    s._requestReportName = nav.SelectSingleNode("//ReportName").Value;

                                    ErrorLogHost.ErrorLogger.GetInstance().LogError("DataCollectorFactory", "SiteColumns", "Data Collection for SiteColumns scope is started.");
                                    return new SiteColumnsCollector(s);
                                }
                            case "Get-SubSite":
                                {
                                    s._jobType = nav.SelectSingleNode("//JobType").Value;
                                    // Get-SubSite and Get-Lists also require an Exceptional
                                    // element. Its absence throws and produces a null result.
                                    s._exceptional = nav.SelectSingleNode("//Exceptional").Value;
                                    s._requestReportName = nav.SelectSingleNode("//ReportName").Value;

                                    ErrorLogHost.ErrorLogger.GetInstance().LogError("DataCollectorFactory", "CreateDataCollector", "Data Collection for SiteCollection level is started.");
                                    s._siteUrl = nav.SelectSingleNode("//Job/@SiteURL").Value;
                                    return new ListBaseDataCollector(s);

                                }
                            case "Get-SiteTemplate":
                                {
                                    s._jobType = nav.SelectSingleNode("//JobType").Value;
                                    s._requestReportName = nav.SelectSingleNode("//ReportName").Value;

                                    ErrorLogHost.ErrorLogger.GetInstance().LogError("DataCollectorFactory", "CreateDataCollector", "Data Collection for SiteCollection level is started.");
                                    s._siteUrl = nav.SelectSingleNode("//Job/@SiteURL").Value;
                                    return new ListBaseDataCollector(s);
                                }
                            case "Get-SitePermission":
                                {
                                    s._jobType = nav.SelectSingleNode("//JobType").Value;
                                    s._requestReportName = nav.SelectSingleNode("//ReportName").Value;
                                    // The permission cases also require a DirectoryServerName
                                    // element before the collector is created.
                                    s._directoryServerName = nav.SelectSingleNode("//DirectoryServerName").Value;
                                    ErrorLogHost.ErrorLogger.GetInstance().LogError("DataCollectorFactory", "CreateDataCollector", "Data Collection for SiteCollection level is started.");
                                    s._siteUrl = nav.SelectSingleNode("//Job/@SiteURL").Value;
                                    return new ListBaseDataCollector(s);
                                }
                            case "Get-WebPart":
                                {
                                    s._jobType = nav.SelectSingleNode("//JobType").Value;
                                    s._requestReportName = nav.SelectSingleNode("//ReportName").Value;

                                    ErrorLogHost.ErrorLogger.GetInstance().LogError("DataCollectorFactory", "CreateDataCollector", "Data Collection for SiteCollection level is started.");
                                    s._siteUrl = nav.SelectSingleNode("//Job/@SiteURL").Value;
                                    return new ListBaseDataCollector(s);
                                }
                            case "Get-Lists":
                                {
                                    s._jobType = nav.SelectSingleNode("//JobType").Value;
                                    s._requestReportName = nav.SelectSingleNode("//ReportName").Value;
                                    s._exceptional = nav.SelectSingleNode("//Exceptional").Value;
                                    ErrorLogHost.ErrorLogger.GetInstance().LogError("DataCollectorFactory", "CreateDataCollector", "Data Collection for SiteCollection level is started.");
                                    s._siteUrl = nav.SelectSingleNode("//Job/@SiteURL").Value;
                                    return new ListBaseDataCollector(s);
                                }
                            case "Get-ListPermission":
                                {
                                    s._jobType = nav.SelectSingleNode("//JobType").Value;
                                    s._requestReportName = nav.SelectSingleNode("//ReportName").Value;
                                    s._directoryServerName = nav.SelectSingleNode("//DirectoryServerName").Value;

                                    ErrorLogHost.ErrorLogger.GetInstance().LogError("DataCollectorFactory", "CreateDataCollector", "Data Collection for ListPermission level is started.");
                                    s._siteUrl = nav.SelectSingleNode("//Job/@SiteURL").Value;
                                    return new ListBaseDataCollector(s);
                                }
                            case "Get-ListColumns":
                                {
                                    s._jobType = nav.SelectSingleNode("//JobType").Value;
                                    s._requestReportName = nav.SelectSingleNode("//ReportName").Value;

                                    ErrorLogHost.ErrorLogger.GetInstance().LogError("DataCollectorFactory", "CreateDataCollector", "Data Collection for List level is started.");
                                    s._siteUrl = nav.SelectSingleNode("//Job/@SiteURL").Value;
                                    return new ListBaseDataCollector(s);
                                }
                            case "Get-ListTemplate":
                                {
                                    s._jobType = nav.SelectSingleNode("//JobType").Value;
                                    s._requestReportName = nav.SelectSingleNode("//ReportName").Value;

                                    ErrorLogHost.ErrorLogger.GetInstance().LogError("DataCollectorFactory", "CreateDataCollector", "Data Collection for List level is started.");
                                    s._siteUrl = nav.SelectSingleNode("//Job/@SiteURL").Value;
                                    return new ListBaseDataCollector(s);
                                }
                            case "Get-ListContentType":
                                {
                                    s._jobType = nav.SelectSingleNode("//JobType").Value;
                                    s._requestReportName = nav.SelectSingleNode("//ReportName").Value;

                                    ErrorLogHost.ErrorLogger.GetInstance().LogError("DataCollectorFactory", "CreateDataCollector", "Data Collection for List level is started.");
                                    s._siteUrl = nav.SelectSingleNode("//Job/@SiteURL").Value;
                                    return new ListBaseDataCollector(s);
                                }
                            // "Audit" and "AuditSettings" run the same steps: the report log
                            // writer with SiteUrl and JobId headers, then an
                            // AuditSettingsCollector. Unlike the report cases, they use _siteUrl
                            // and do not initialise a status writer.
                            case "Audit":
                                {
                                    string logPath = _productDetails.LogFilePath + @"\ActivityLog";
                                    if (!Directory.Exists(logPath))
                                    {
                                        Directory.CreateDirectory(logPath);
                                    }
                                    logHeaders.Add("SiteUrl", s._siteUrl);
                                    logHeaders.Add("JobId", s._jobId);
                                    s.CreateReportLogWriter(logPath, _productDetails.ShortName, logHeaders);

                                    ErrorLogHost.ErrorLogger.GetInstance().LogError("DataCollectorFactory", "CreateDataCollector", "Update Audit settings - started.");
                                    return new AuditSettingsCollector(s);
                                }
                            case "AuditSettings":
                                {
                                    string logPath = _productDetails.LogFilePath + @"\ActivityLog";
                                    if (!Directory.Exists(logPath))
                                    {
                                        Directory.CreateDirectory(logPath);
                                    }
                                    logHeaders.Add("SiteUrl", s._siteUrl);
                                    logHeaders.Add("JobId", s._jobId);
                                    s.CreateReportLogWriter(logPath, _productDetails.ShortName, logHeaders);

                                    ErrorLogHost.ErrorLogger.GetInstance().LogError("DataCollectorFactory", "CreateDataCollector", "Update Audit settings - started.");
                                    return new AuditSettingsCollector(s);
                                }
                        }
                    }
                }
                catch (Exception e)
                {
                    // Only the exception message is logged, without its type or stack trace, and
                    // the method falls through to the shared null return.
                    ErrorLogHost.ErrorLogger.GetInstance().LogError("DataCollectorFactory", "CreateDataCollector", e.Message);
                }
                // Null is returned when a caught exception occurred or when no Job name matched a
                // case. The expired-evaluation path returns null earlier.
                return null;
            }
        }
    }
}
