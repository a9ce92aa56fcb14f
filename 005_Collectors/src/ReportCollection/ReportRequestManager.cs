/*
 * Coordinates a report request. It keeps the request XML and hands itself to CollectorFactory, so
 * the chosen collector reads job values through the IReportManager properties.
 * GetTotalCountDetails walks a SharePoint site as a configured user. It adds to running site, list
 * and item counters, and which counters grow depends on the strings in _settings ("Full", "Sub
 * Sites", "Lists and Libraries", "List Content With Metadata"). Each counting step and each
 * ProcessUpdater call writes a small Data XML element into a fresh MemoryStream, rewinds it and
 * passes it to the callback's OnNotificationSend. Log writers are created per side, and
 * OnActivityLogUpdater hands the finished source log file to the callback.
 */
using System;
using System.Xml.XPath;
using System.Collections.Generic;
using System.Xml;
using System.IO;
using BririVan.Watchdog;
using BririVan.Core;
using Collectors;

namespace ReportCollection
{
    internal partial class ReportRequestManager : BririVan.Watchdog.IFSMessageListener, Reporting.IReportManager
    {
        /// <summary>
        /// Loads no document and sets no callback; ProcessRequest(XPathDocument) assigns the
        /// document before building the collector.
        /// </summary>
        internal ReportRequestManager()
        {
            // Lists start empty rather than null, so the Contains checks on _settings in the
            // counting methods return false instead of throwing.
            _scopes = new List<string>();
            _settings = new List<string>();
            _taskName = "";
            _auditUrls = new List<string>();
            _statusWriterSettings = new XmlWriterSettings();
            _adScope = new List<string>();
            _statusNotifier = new StatusNotifier(this);
        }

        /// <summary>
        /// The Constructor of the Data collector
        /// </summary>
        /// <param name="s">the XML input. The request XML is the same for all reports;
        /// the collector factory picks the collector from the job's Name attribute.</param>
        /// <param name="parent">the callback that receives notifications and activity logs.</param>
        internal ReportRequestManager(System.IO.Stream s, BririVan.IBroadcastServiceCallBack parent)
        {
            _scopes = new List<string>();
            _settings = new List<string>();
            _taskName = "";
            _auditUrls = new List<string>();
            _statusWriterSettings = new XmlWriterSettings();
            _adScope = new List<string>();
            _callback = parent;
            // XPathDocument parses the whole stream here, so the stream must be positioned at the
            // start of the XML, and malformed input throws from this constructor.
            _document = new XPathDocument(s);
        }
        /// <summary>
        /// Returns a new ReportMessage each call; InitializeStatusWriter uses it to replace
        /// _statusMessage.
        /// </summary>
        public ReportMessage CreateMessage()
        {
            ReportMessage mess = new ReportMessage();
            return mess;
        }

        /// <summary>
        /// Processes the Request and Collects the Data
        /// Factory pattern
        /// </summary>
        public void ProcessRequest(XPathDocument doc)
        {
            // The document is stored before the factory runs because the factory receives this
            // manager, not the document, and reads the job from it.
            _document = doc;
            ReportCollector obj = CollectorFactory.CreateCollector(this);
            // When the factory returns null, nothing is collected and no error is raised.
            if (obj != null)
                obj.CollectData();
        }
        /// <summary>
        /// Works on whatever document is already held, such as the one loaded by the stream
        /// constructor.
        /// </summary>
        public void ProcessRequest()
        {
            ReportCollector obj = CollectorFactory.CreateCollector(this);
            if (obj != null)
                obj.CollectData();
        }
        public void CreateLogWriter(string path, string name, IDictionary<string, string> logHeaders)
        {
            // _isSource picks both the field that is filled and the file suffix, so name "job1"
            // becomes "job1source" or "job1target"; a call sets only one of the two writers.
            if (_isSource)
            {
                _sourceLogWriter = new ErrorLogHost.LogWriter(path, string.Concat(name, "source"), logHeaders);
            }
            else
            {
                _targetLogWriter = new ErrorLogHost.LogWriter(path, string.Concat(name, "target"), logHeaders);
            }
        }
        public void CreateReportLogWriter(string path, string name, IDictionary<string, string> logHeaders)
        {
            // The report log always takes the "source" suffix, whatever _isSource is.
            _reportLogger = new ErrorLogHost.LogWriter(path, string.Concat(name, "source"), logHeaders);
        }
        /// <summary>
        /// The first SPSite only resolves the user from the numeric _userId. Its UserToken then
        /// opens a second site, so counting runs with that user's permissions. A non-numeric id or
        /// any other failure ends the method in the empty catch, with no notification sent.
        /// </summary>
        public void GetTotalCountDetails(string taskName)
        {
            try
            {
                Microsoft.SharePoint.SPUser spUser;
                using (Microsoft.SharePoint.SPSite site = new Microsoft.SharePoint.SPSite(_siteUrl))
                {
                    using (Microsoft.SharePoint.SPWeb web = site.OpenWeb())
                    {
                        spUser = web.AllUsers.GetByID(Convert.ToInt32(_userId));
                    }
                }

                using (Microsoft.SharePoint.SPSite impSite = new Microsoft.SharePoint.SPSite(_siteUrl, spUser.UserToken))
                using (Microsoft.SharePoint.SPWeb curweb = impSite.OpenWeb())
                {
                    // The counters are not reset on entry, so they add to values left by earlier
                    // calls.
                    if (taskName == "Get-List")
                    {
                        Microsoft.SharePoint.SPList listTarget = curweb.Lists[_listId];
                        GetListItemsCount(listTarget, curweb.Title);
                        // This runs after GetListItemsCount has already sent its notification, so
                        // the notification carries the old _siteCount.
                        _siteCount = 0;
                    }
                    else
                        GetSubWebsCount(curweb);
                }
            }
            catch (Exception e)
            {

            }
        }
        /// <summary>
        /// Each web adds one to _siteCount before its lists are counted, so its notifications
        /// already include it. For example, a root with two subwebs under "Sub Sites" leaves
        /// _siteCount at 3; without "Sub Sites" or "Full" only the root is counted. Each recursive
        /// call has its own catch, so a failing subtree does not stop the loop over its siblings.
        /// </summary>
        public void GetSubWebsCount(Microsoft.SharePoint.SPWeb web)
        {
            try
            {
                _siteCount += 1;
                GetListAndItemsCount(web);
                if (_settings.Contains("Sub Sites") || _settings.Contains("Full"))
                {
                    foreach (Microsoft.SharePoint.SPWeb subWeb in web.Webs)
                    {
                        try
                        {
                            GetSubWebsCount(subWeb);
                        }
                        finally
                        {
                            // Every SPWeb taken from the Webs collection is disposed in finally,
                            // even when its subtree fails.
                            subWeb.Dispose();
                        }
                    }
                }
            }
            catch (Exception e)
            {

            }
        }

        /// <summary>
        /// Adds exactly one list, and adds items only under the metadata setting. The ulong
        /// counters are cast to int in the default unchecked context, so a value above int.MaxValue
        /// wraps to a negative number.
        /// </summary>
        public void GetListItemsCount(Microsoft.SharePoint.SPList list, string webTitle)
        {
            _listCount += 1;
            if (_settings.Contains("List Content With Metadata") || _settings.Contains("Full"))
                _listItemCount += (ulong)list.ItemCount;
            ProcessUpdaterForCalculateCount(webTitle, list.Title, (int)_siteCount, (int)_listCount, (int)_listItemCount);
        }
        /// <summary>
        /// A web's whole list count is added before its lists are iterated, so each per-list
        /// notification reports that total while the item count grows. For example, three lists of
        /// 10, 5 and 0 items, starting from zero, send ListCount 3 each time with ListItemCount 10,
        /// 15, 15. Without the metadata setting, no notification is sent for the web.
        /// </summary>
        public void GetListAndItemsCount(Microsoft.SharePoint.SPWeb web)
        {
            try
            {
                if (_settings.Contains("Lists and Libraries") || _settings.Contains("Full"))
                {
                    _listCount += (ulong)web.Lists.Count;
                    if (_settings.Contains("List Content With Metadata") || _settings.Contains("Full"))
                    {
                        foreach (Microsoft.SharePoint.SPList list in web.Lists)
                        {
                            _listItemCount += (ulong)list.ItemCount;
                            ProcessUpdaterForCalculateCount(web.Title, list.Title, (int)_siteCount, (int)_listCount, (int)_listItemCount);
                        }
                    }
                }
            }

            catch (Exception e)
            {

            }
        }
        public void ProcessUpdaterForCalculateCount(string webTitle, string listName, int currentSiteCount, int currentListCount, int currentListItemCount)
        {
            try
            {
                // Gives each notification a new ReportMessage, so this stream is not shared with
                // the previous message.
                InitializeStatusWriter();
                _statusMessage.ProcessStatusStream = new System.IO.MemoryStream();
                XmlWriterSettings settings = new XmlWriterSettings();
                _statusWriter = XmlWriter.Create((Stream)_statusMessage.ProcessStatusStream, settings);
                _statusWriter.WriteStartElement("Data");
                XmlWriterHelper.WriteElement(_statusWriter, "Scope", "CalculateCountStatus");
                // _countIsSource marks which side of the job these counts belong to.
                XmlWriterHelper.WriteElement(_statusWriter, "IsSource", _countIsSource);

                XmlWriterHelper.WriteElement(_statusWriter, "JobId", _jobId);
                XmlWriterHelper.WriteElement(_statusWriter, "WebTitle", webTitle);
                XmlWriterHelper.WriteElement(_statusWriter, "ListName", listName);
                XmlWriterHelper.WriteElement(_statusWriter, "SiteCount", currentSiteCount);
                XmlWriterHelper.WriteElement(_statusWriter, "ListCount", currentListCount);
                XmlWriterHelper.WriteElement(_statusWriter, "ListItemCount", currentListItemCount);

                _statusWriter.WriteEndElement();
                _statusWriter.Flush();
                // XmlWriterSettings leaves CloseOutput false by default, so closing the writer
                // ends the document but keeps the MemoryStream readable.
                _statusWriter.Close();
                // The stream is rewound so the callback reads the XML from its start rather than
                // from the end.
                _statusMessage.ProcessStatusStream.Position = 0;

                _callback.OnNotificationSend(_statusMessage.ProcessStatusStream);
            }
            catch (Exception e)
            {
                // Failures are logged rather than rethrown, so counting carries on after a failed
                // notification.
                ErrorLogHost.ErrorLogger.GetInstance().LogError("RequestManager", "ProcessUpdater", e.Message);
            }
        }

        #region IReportManager Members

        /// <summary>
        /// Within this region only Category, TotalListCount and TotalSiteCount are writable; the
        /// other members are read-only views of fields.
        /// </summary>
        public string Category
        {
            set { _category = value; }
            get { return _category; }

        }
        public string ReportName
        {
            get { return _reportName; }
        }

        public string Url
        {
            get { return _url; }
        }

        public int Scope
        {
            get { return _scope; }
        }

        public string ConnectionString
        {
            get { return _connectionString; }
        }

        public string DateRange
        {
            get { return _dateRange; }
        }

        public int Days
        {
            get { return _days; }

        }

        public DateTime EndDate
        {
            get { return _endDate; }
        }

        public DateTime StartDate
        {
            get { return _startDate; }

        }

        public string ADServerName
        {
            get { return _adServerName; }
        }

        public string JobID
        {
            get { return _reportJobId; }
        }
        public string UserID
        {
            get { return _reportUserId; }
        }

        public System.Guid WebID
        {
            get { return _reportWebId; }
        }
        /// <summary>
        /// Explicit interface members are reachable only through an IReportManager reference; this
        /// returns the live list, so a caller's edits change _adScope.
        /// </summary>
        List<string> Reporting.IReportManager.ADScope
        {
            get { return _adScope; }
        }

        string Reporting.IReportManager.ADUsers
        {
            get { return _adUsers; }
        }

        /// <summary>
        /// These totals are stored apart from the running _siteCount and _listCount counters used
        /// while counting.
        /// </summary>
        int Reporting.IReportManager.TotalListCount
        {
            set { _totalListCount = value; }
            get { return _totalListCount; }
        }

        int Reporting.IReportManager.TotalSiteCount
        {
            set { _totalSiteCount = value; }
            get { return _totalSiteCount; }
        }

        string Reporting.IReportManager.ListTemplates
        {
            get { return _listTemplates; }
        }
        
        #endregion
        public string JobIdForCancellation
        {
            get { return _cancelJobId; }
        }
        public DateTime DataAvailableSince
        {
            set { _dataAvailableSince = value; }
            get { return _dataAvailableSince; }
        }

        /// <summary>
        /// Uses case-sensitive ordinal string equality. A match means cancellation, and two null
        /// ids also compare equal.
        /// </summary>
        public bool IsCancelRequested(string CancelId)
        {
            try
            {
                if (_cancelJobId == CancelId)
                {
                    return true;
                }
                return false;
            }
            catch (Exception e)
            {

            }
            return false;
        }

        public void OnActivityLogUpdater()
        {
            // Only CreateLogWriter with _isSource true sets _sourceLogWriter. The writer is
            // disposed before its file is reopened read-only and cannot be used afterwards.
            string sourcePath = _sourceLogWriter.GetFilePath();

            ((IDisposable)_sourceLogWriter).Dispose();

            FileStream fileStream = new FileStream(sourcePath, FileMode.Open, FileAccess.Read);

            // The FileStream passes to the callback; with no callback it is left open.
            if (_callback != null)
            {
                _callback.OnActivityLog(fileStream);
            }
        }
        /// <summary>
        /// Uses the same field as CreateReportLogWriter, so either can replace the report logger.
        /// </summary>
        ErrorLogHost.Logger Reporting.IReportManager._reportLogWriter
        {
            set { _reportLogger = value; }
            get { return _reportLogger; }
        }

        /// <summary>
        /// Returns silently once the evaluation period has expired. It reuses _statusMessage
        /// without creating one, so a message must already be set, as InitializeStatusWriter does.
        /// The jobId comes from the caller rather than _jobId.
        /// </summary>
        public void ProcessUpdater(string webTitle, string listName, string listItemName, int totalSiteCount, int currentSiteCount, int totalListCount, int currentListCount, string jobId)
        {
            try
            {
                if (BririVan.Models.Product.IsEvalPeriodExpired)
                    return;

                _statusMessage.ProcessStatusStream = new System.IO.MemoryStream();
                XmlWriterSettings settings = new XmlWriterSettings();
                _statusWriter = XmlWriter.Create((Stream)_statusMessage.ProcessStatusStream, settings);
                _statusWriter.WriteStartElement("Data");
                XmlWriterHelper.WriteElement(_statusWriter, "Scope", "ReportStatus");
                XmlWriterHelper.WriteElement(_statusWriter, "JobId", jobId);
                XmlWriterHelper.WriteElement(_statusWriter, "WebTitle", webTitle);
                XmlWriterHelper.WriteElement(_statusWriter, "ListName", listName);
                XmlWriterHelper.WriteElement(_statusWriter, "ListItemName", listItemName);
                XmlWriterHelper.WriteElement(_statusWriter, "TotalSiteCount", totalSiteCount);
                XmlWriterHelper.WriteElement(_statusWriter, "ProcessedSiteCount", currentSiteCount);
                XmlWriterHelper.WriteElement(_statusWriter, "TotalListCount", totalListCount);
                XmlWriterHelper.WriteElement(_statusWriter, "ProcessedListCount", currentListCount);
                _statusWriter.WriteEndElement();
                _statusWriter.Flush();
                _statusWriter.Close();
                _statusMessage.ProcessStatusStream.Position = 0;

                _callback.OnNotificationSend(_statusMessage.ProcessStatusStream);
            }
            catch (Exception e)
            {
                ErrorLogHost.ErrorLogger.GetInstance().LogError("RequestManager", "ProcessUpdater", e.Message);
            }
        }
        /// <summary>
        /// Replaces _statusMessage first. If the new message's ProcessStatusStream is null,
        /// XmlWriter.Create throws ArgumentNullException, which is logged, and the new message is
        /// kept.
        /// </summary>
        internal void InitializeStatusWriter()
        {
            try
            {
                _statusMessage = CreateMessage();
                _statusWriter = XmlWriter.Create((Stream)_statusMessage.ProcessStatusStream, _statusWriterSettings);
            }
            catch (Exception e)
            {
                ErrorLogHost.ErrorLogger.GetInstance().LogError("RequestManager", "initializeReportStatusWriter", e.Message);
            }
        }
    }
}
