using System;
using System.IO;
using System.Xml;
using System.Xml.XPath;
using System.Collections.Generic;
using Microsoft.SharePoint;
using BririVan.Models;
using BririVan.Watchdog;
using Reporting;
using DataCollection;
using FileWatching;

namespace AgentCore
{
    /// <summary>
    /// Handles the incoming messages from broadcast service and calls appropriate data collectors
    /// </summary>
    internal partial class ReportRequestManager : IFSMessageListener, IReportManager
    {


        /// <summary>
        /// Constructor.
        /// </summary>
        internal ReportRequestManager()
        {
            ScopeInfo = new List<string>();
            Settings = new List<string>();
            currentScope = "";
            AuditUrls = new List<string>();
            xmlSettings = new XmlWriterSettings();
            ADScope = new List<string>();
            folderWatcher = new FolderWatcher(this);
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="streamMessage">Stream message object</param>
        internal ReportRequestManager(Stream streamMessage, Pelvera.SPInsight.Core.Communication.IBroadcastServiceCallback callBack)
        {
           
            ScopeInfo = new List<string>();
            Settings = new List<string>();
            currentScope = "";
            AuditUrls = new List<string>();
            xmlSettings = new XmlWriterSettings();
            ADScope = new List<string>();
            _callBack = callBack;
            _document = new XPathDocument(streamMessage);
        }
        #region iForSysFrameworkMessageListener Members

        /// <summary>
        /// Creates the message.
        /// </summary>
        /// <returns>Message object</returns>
        public AgentStreams CreateMessage()
        {
            return new AgentStreams();
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// overload method processes the request.
        /// </summary>
        /// <param name="doc">Message body</param>
        public void ProcessRequest(XPathDocument doc)
        {
            _document = doc;
            ICollector dataCollector = RequestParser.Parse(this);
            if (dataCollector != null)
            {
                dataCollector.CollectData();
            }
        }

        /// <summary>
        /// Process the request.
        /// </summary>
        public void ProcessRequest()
        {          
            ICollector dataCollector = RequestParser.Parse(this);
            if (dataCollector != null)
            {
                dataCollector.CollectData();
            }
        }

        public void CreateLogWriter(string path, string name,IDictionary<string,string> logHeaders)
        {
           if(isSource == true)
           {sourceWriter = new ErrorLogHost.LogWriter(path, name +  "source", logHeaders);}
           else
            targetWriter = new ErrorLogHost.LogWriter(path, name + "target", logHeaders);
        }

        public void CreateReportLogWriter(string path, string name, IDictionary<string, string> logHeaders)
        {
            reportLogWriter = new ErrorLogHost.LogWriter(path, name + "source", logHeaders);
        }

        public void GetTotalCountDetails(string taskName)
        {
            try
            {
                SPUser user;
                using (SPSite mySite = new SPSite(siteUrl))
                {
                    using (SPWeb web = mySite.OpenWeb())
                    {
                        user = web.AllUsers.GetByID(Convert.ToInt32(userId));
                    }
                }
                using (SPSite currentSite = new SPSite(siteUrl, user.UserToken))
                using (SPWeb currentWeb = currentSite.OpenWeb())
                if (taskName == "Get-List")
                {
                    SPList list = currentWeb.Lists[currentListId];
                    GetListItemsCount(list, currentWeb.Title);
                    currentSiteCount = 0;//need to set currentsiteCount to previous so that it not get included in total sitecount                         
                }
                else
                {
                    GetSubWebsCount(currentWeb);
                }
            }
            catch (Exception)
            { }
        }

        public void GetSubWebsCount(SPWeb web)//recurrusive call to retrive subsites and its lists and their item count(for sitecollection scope)
        {
            try
            {
                currentSiteCount++;
                GetListAndItemsCount(web);
                if (Settings.Contains("Sub Sites") || Settings.Contains("Full"))
                {
                    foreach (SPWeb subWeb in web.Webs)
                    {
                        GetSubWebsCount(subWeb);
                        subWeb.Dispose();
                    }
                }

            }
            catch (Exception)
            {

            }

        }

        public void GetListItemsCount(SPList list, string webTitle)//retrieving list item count (for list scope)
        {
            currentListCount++;

            if (Settings.Contains("List Content With Metadata") || Settings.Contains("Full"))
            {
                currentListItemCount = currentListItemCount + (ulong)list.ItemCount;
            }
            ProcessUpdaterForCalculateCount(webTitle, list.Title, (int)currentSiteCount, (int)currentListCount, (int)currentListItemCount);
        }

        public void GetListAndItemsCount(SPWeb web)//retrieving list and item count 
        {
            try
            {
                if (Settings.Contains("Lists and Libraries") || Settings.Contains("Full"))
                {
                    currentListCount = currentListCount + (ulong)web.Lists.Count;
                    if (Settings.Contains("List Content With Metadata") || Settings.Contains("Full"))
                    {
                        foreach (SPList list in web.Lists)
                        {
                            currentListItemCount = currentListItemCount + (ulong)list.ItemCount;
                            ProcessUpdaterForCalculateCount(web.Title, list.Title, (int)currentSiteCount, (int)currentListCount, (int)currentListItemCount);
                           
                        }
                    }
                }
            }
            catch (Exception)
            { }
        }

        /// <summary>
        /// Sends the count calculation status.
        /// </summary>
        public void ProcessUpdaterForCalculateCount(string webTitle, string listName, int currentSiteCount, int currentListCount, int currentListItemCount)
        {           
            try
            {
                InitializeStatusWriter();
                processStatusMessage.ProcessStatusStream = new MemoryStream();
                XmlWriterSettings xmlSettings = new XmlWriterSettings();
                processStatusWriter = XmlWriter.Create(processStatusMessage.ProcessStatusStream, xmlSettings);
                processStatusWriter.WriteStartElement("Data");
                XmlWriterExtensions.WriteElement<string>(processStatusWriter, "Scope", "CalculateCountStatus");
                XmlWriterExtensions.WriteElement<bool>(processStatusWriter, "IsSource", countIsSource);
                XmlWriterExtensions.WriteElement<string>(processStatusWriter, "JobId", strJobId);
                XmlWriterExtensions.WriteElement<string>(processStatusWriter, "WebTitle", webTitle);
                XmlWriterExtensions.WriteElement<string>(processStatusWriter, "ListName", listName);
                XmlWriterExtensions.WriteElement<int>(processStatusWriter, "SiteCount", currentSiteCount);
                XmlWriterExtensions.WriteElement<int>(processStatusWriter, "ListCount", currentListCount);
                XmlWriterExtensions.WriteElement<int>(processStatusWriter, "ListItemCount", currentListItemCount);
                processStatusWriter.WriteEndElement();
                processStatusWriter.Flush();
                processStatusWriter.Close();
                processStatusMessage.ProcessStatusStream.Position = 0;
                _callBack.OnNotificationSend(processStatusMessage.ProcessStatusStream);
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.GetForExecution().Log("RequestManager", "ProcessUpdater", ex.Message);
            }
        }
        /// <summary>
        /// get the category information from incoming xml document
        /// </summary>
        public string Category { get { return category; } set { category = value; } }

        /// <summary>
        /// get the document's report name information
        /// </summary>
        public string ReportName { get { return reportName; } }

        /// <summary>
        /// get the document's url information
        /// </summary>
        public string Url { get { return reportUrl; } }

        /// <summary>
        /// get the document's report scope information
        /// </summary>
        int IReportManager.Scope { get { return reportScope; } }

        /// <summary>
        /// get the document's connection string information
        /// </summary>
        public string ConnectionString { get { return connectionString; } }

        /// <summary>
        /// get the document's date range information
        /// </summary>
        public string DateRange { get { return dateRange; } }

        /// <summary>
        /// get the document's number of days information
        /// </summary>
        public int Days { get { return days; } }

        /// <summary>
        /// get the document's end date information
        /// </summary>
        public DateTime EndDate { get { return initializationrequestEndDate; } }

        /// <summary>
        /// get the document's start date information
        /// </summary>
        public DateTime StartDate { get { return initializationrequestStartDate; } }

        /// <summary>
        /// get the document's AD server name information
        /// </summary>
        public string ADServerName { get { return initializationrequestADServerName; } }

        /// <summary>
        /// get the document's job id information
        /// </summary>
        public string JobID { get { return initializeStrJobId; } }

        /// <summary>
        /// get the document's user id information
        /// </summary>
        public string UserID { get { return initializationUserId; } }

        /// <summary>
        /// get the document's web id information
        /// </summary>
        public Guid WebID { get { return initializationWebId; } }

        /// <summary>
        /// get the document's AD scope information
        /// </summary>
        List<string> IReportManager.ADScope { get { return ADScope; } }

        /// <summary>
        /// get the document's AD users information
        /// </summary>
        string IReportManager.ADUsers{ get { return initializationrequestADUsers; } }

        /// <summary>
        /// Get and set  the site total count information 
        /// </summary>
        int IReportManager.TotalSiteCount { get { return initializationTotalSiteCount; } set { initializationTotalSiteCount = value;} }

        /// <summary>
        /// Get and set  the list total count information 
        /// </summary>
        int IReportManager.TotalListCount { get { return initializationTotalListCount; } set { initializationTotalListCount = value; } }

        /// <summary>
        /// get the Listtemplate 
        /// </summary>
        string IReportManager.ListTemplates { get { return initializationrequestListTemplates;} }

        /// <summary>
        /// get the CancelJobId references status
        /// </summary>
        public string JobIdForCancellation { get { return CancelJobId; } }

        /// <summary>
        ///Get and set Date information.
        /// </summary>
        public DateTime DataAvailableSince { get { return DateAvailableTS; } set { DateAvailableTS = value; } }

        /// <summary>
        /// Method to check whether indicated report/job is been cancelled
        /// </summary>
        /// <param name="CancelId">Target Id of a report</param>
        /// <returns>true-iscancelRequested else false</returns>
        public bool IsCancelRequested(string CancelId)
        {
            try
            {
                if (CancelJobId == CancelId)
                {
                    return true;
                }
                else
                { return false; }
            }
            catch (System.Exception)
            { }
            return false;
        }

        public void OnActivityLogUpdater()
        {
            string saveLocation = sourceWriter.FileName();
            sourceWriter.Dispose();
            FileStream fileLocation = new FileStream(saveLocation, FileMode.Open, FileAccess.Read);
            if (_callBack != null)
            {
                _callBack.OnActivityLog(fileLocation);
            }
        }


        Pelvera.Windows.Application.Logging.IErrorLogWriter IReportManager._reportLogWriter
        {
            get { return reportLogWriter; }
            set { reportLogWriter = (ErrorLogHost.LogWriter)value; }
        }
        /// <summary>
        /// Sends the report progress status.
        /// </summary>
        public void ProcessUpdater(string webTitle, string listName, string listItemName, int totalSiteCount, int currentSiteCount, int totalListCount, int currentListCount, string jobId)
        {
            try
            {
                if (Product.IsEvalPeriodExpired)
                    return;

                processStatusMessage.ProcessStatusStream = new MemoryStream();
                XmlWriterSettings xmlSettings = new XmlWriterSettings();
                processStatusWriter = XmlWriter.Create(processStatusMessage.ProcessStatusStream, xmlSettings);

                processStatusWriter.WriteStartElement("Data");
                XmlWriterExtensions.WriteElement<string>(processStatusWriter, "Scope", "ReportStatus");
                XmlWriterExtensions.WriteElement<string>(processStatusWriter, "JobId", jobId);
                XmlWriterExtensions.WriteElement<string>(processStatusWriter, "WebTitle", webTitle);
                XmlWriterExtensions.WriteElement<string>(processStatusWriter, "ListName", listName);
                XmlWriterExtensions.WriteElement<string>(processStatusWriter, "ListItemName", listItemName);
                XmlWriterExtensions.WriteElement<int>(processStatusWriter, "TotalSiteCount", totalSiteCount);
                XmlWriterExtensions.WriteElement<int>(processStatusWriter, "ProcessedSiteCount", currentSiteCount);
                XmlWriterExtensions.WriteElement<int>(processStatusWriter, "TotalListCount", totalListCount);
                XmlWriterExtensions.WriteElement<int>(processStatusWriter, "ProcessedListCount", currentListCount);
                processStatusWriter.WriteEndElement();
                processStatusWriter.Flush();
                processStatusWriter.Close();
                processStatusMessage.ProcessStatusStream.Position = 0;
                _callBack.OnNotificationSend(processStatusMessage.ProcessStatusStream);
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.GetForExecution().Log("RequestManager", "ProcessUpdater", ex.Message);
            }
        }
        #endregion

        #region Private Methods

        /// <summary>
        /// This private method is used to update the status
        /// </summary>
        internal void InitializeStatusWriter()
        {
            try
            {
                processStatusMessage = CreateMessage();
                processStatusWriter = XmlWriter.Create(processStatusMessage.ProcessStatusStream, xmlSettings);
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.GetForExecution().Log("RequestManager", "initializeReportStatusWriter", ex.Message);
            }
        }
        #endregion
    }
}
