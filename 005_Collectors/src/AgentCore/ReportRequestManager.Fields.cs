using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.XPath;
using BririVan.Core;
using FileWatching;

namespace AgentCore
{
    /// <summary>
    /// The request manager's state: what the request XML carries, the job's log writers and the
    /// progress counters. Where the collectors read one value under another name, that name is a
    /// property over the same field.
    /// </summary>
    internal partial class ReportRequestManager
    {
        internal XPathDocument _document;
        internal Pelvera.SPInsight.Core.Communication.IBroadcastServiceCallback _callBack;
        internal FolderWatcher folderWatcher;
        internal XmlWriterSettings xmlSettings;
        internal AgentStreams processStatusMessage;
        internal XmlWriter processStatusWriter;

        internal ErrorLogHost.LogWriter sourceWriter;
        internal ErrorLogHost.LogWriter targetWriter;
        internal ErrorLogHost.LogWriter reportLogWriter;

        internal static string CancelJobId = "0";
        internal static bool IsCancelNeeded;

        internal List<string> ScopeInfo;
        internal List<string> Settings;
        internal List<string> AuditUrls;
        internal List<string> ADScope;
        internal string currentScope;

        internal string strJobId = "";
        internal string userId;
        internal string siteUrl;
        internal Guid webId;
        internal Guid currentListId;
        internal bool isSource;
        internal bool countIsSource;
        internal bool isRootWeb;
        internal string jobType;
        internal string jobName;
        internal string category;
        internal string reportType;
        internal string agentName;
        internal string SubSiteException;
        internal string directoryServerName;
        internal bool isLastVisitedDateNeeded;

        internal string reportName;
        internal string reportUrl;
        internal int reportScope;
        internal string connectionString;
        internal string dateRange;
        internal int days;
        internal DateTime DateAvailableTS;

        internal string initializationrequestReportName;
        internal short tReportScope;
        internal string initializationrequestUrl;
        internal string initializationcongString;
        internal string initializationrequestDateRange;
        internal short initializationrequestNoOfDays;
        internal DateTime initializationrequestStartDate;
        internal DateTime initializationrequestEndDate;
        internal string initializationrequestADServerName;
        internal string initializationrequestADUsers;
        internal string initializationrequestListTemplates;
        internal string initializeStrJobId;
        internal string initializationUserId;
        internal Guid initializationWebId;
        internal int initializationTotalSiteCount;
        internal int initializationTotalListCount;
        internal float initializationreportProgress;

        internal bool initializeDoNotOverWrite;
        internal bool initializeCheckView;
        internal bool initializeCheckEdit;
        internal bool initializeCheckCheckIn;
        internal bool initializeCheckCopy;
        internal bool initializeCheckDelete;
        internal bool initializeCheckEditContent;
        internal bool initializeCheckSearch;
        internal bool initializeCheckEditUserPermission;
        internal bool initializeRequestAuditTrim;
        internal int initializeRetentionPeriod;
        internal string initializeAuditLogLocation;

        internal string initializationServerName;
        internal string initializationPort;
        internal string FarmType;
        internal string provisionRequestName;

        /// <summary>Totals counted before a site collection or list is collected.</summary>
        internal ulong currentSiteCount;
        internal ulong currentListCount;
        internal ulong currentListItemCount;

        /// <summary>Progress of the running collection: objects done overall, webs, lists and items done, and the percentage.</summary>
        internal ulong processedCount;
        internal ulong websProcessed;
        internal ulong listsProcessed;
        internal ulong listItemsProcessed;
        internal double progressPercent;

        internal Pelvera.SPInsight.Core.Communication.IBroadcastServiceCallback CallbackChannel { get { return _callBack; } }
        internal FolderWatcher Watcher { get { return folderWatcher; } }
        internal List<string> RequestSettings { get { return Settings; } }
        internal string RequestJobId { get { return strJobId; } }
        internal Guid ActiveWebId { get { return webId; } set { webId = value; } }
        internal string RequestSiteUrl { get { return siteUrl; } }
        internal string RequestJobType { get { return jobType; } }
        internal bool IsSource { get { return isSource; } }
        internal ErrorLogHost.LogWriter SourceWriter { get { return sourceWriter; } }
        internal ErrorLogHost.LogWriter TargetWriter { get { return targetWriter; } }
        internal ulong CurrentSiteCount { get { return currentSiteCount; } }
        internal ulong CurrentListCount { get { return currentListCount; } }
        internal ulong CurrentListItemCount { get { return currentListItemCount; } }
        internal Guid CurrentListId { get { return currentListId; } set { currentListId = value; } }
        internal string ReportUrl { get { return reportUrl; } }
        internal int ReportScope { get { return reportScope; } }

        internal string SiteUrl { get { return siteUrl; } set { siteUrl = value; } }
        internal string ReportType { get { return reportName; } }
        internal string ReportCategory { get { return reportName; } }
        internal string page { get { return reportName; } }

        internal ErrorLogHost.LogWriter ResultFile { get { return reportLogWriter; } }
        internal ErrorLogHost.LogWriter fileStream { get { return reportLogWriter; } }
        internal ErrorLogHost.LogWriter LogCSVFile { get { return reportLogWriter; } }

        internal List<string> SiteUrls { get { return AuditUrls; } }
        internal bool KeepExistingAuditFlags { get { return initializeDoNotOverWrite; } }
        internal bool AuditView { get { return initializeCheckView; } }
        internal bool AuditEdit { get { return initializeCheckEdit; } }
        internal bool AuditCheckInOut { get { return initializeCheckCheckIn; } }
        internal bool AuditMoveCopy { get { return initializeCheckCopy; } }
        internal bool AuditDelete { get { return initializeCheckDelete; } }
        internal bool AuditEditContent { get { return initializeCheckEditContent; } }
        internal bool AuditSearch { get { return initializeCheckSearch; } }
        internal bool AuditPermission { get { return initializeCheckEditUserPermission; } }
        internal bool TrimAuditLog { get { return initializeRequestAuditTrim; } }
        internal int AuditLogRetention { get { return initializeRetentionPeriod; } }
        internal string AuditLogLocation { get { return initializeAuditLogLocation; } }

        internal string jobId { get { return strJobId; } }
        internal string DataConnectionString { get { return connectionString; } }
        internal ErrorLogHost.LogWriter AnalyzeDataLog { get { return reportLogWriter; } }
        internal string AgentUrl;
        internal string AgentName { get { return agentName; } }
        internal string WebAppUrl { get { return siteUrl; } }

        internal string JobId { get { return strJobId; } }
        internal string jobID { get { return strJobId; } }
        internal string UserId { get { return userId; } }
        internal string SPUserId { get { return userId; } }
        internal string SPSiteURL { get { return siteUrl; } }
        internal Guid HashCodeOrUrlOrName { get { return webId; } }
        internal Guid WebUrl { get { return webId; } }
        internal Guid SPWebURL { get { return webId; } }
        internal Guid ListName { get { return currentListId; } }
        internal Guid SPListID { get { return currentListId; } }
        internal bool IsDiscovery { get { return isSource; } }
        internal string type;
        internal string ADGroupServer { get { return directoryServerName; } }
        internal string RequestReportName { get { return reportName; } }
        internal bool GetVisitedDateColumnDetails { get { return isLastVisitedDateNeeded; } }
        internal List<string> ScopeTypesToAudit { get { return Settings; } }
        internal List<string> enabledNodes { get { return Settings; } }
        internal List<string> AdditionalParameters { get { return Settings; } }
        internal float FarmCount { get { return initializationreportProgress; } }
        internal float TotalSections { get { return initializationreportProgress; } }
        internal float Progress { get { return initializationreportProgress; } set { initializationreportProgress = value; } }
        internal ulong ProcessedWebCount { get { return websProcessed; } }
        internal ulong ProcessedListCount { get { return listsProcessed; } }
        internal ulong Items { get { return listItemsProcessed; } set { listItemsProcessed = value; } }
        internal float CollectedItems { get { return listItemsProcessed; } set { listItemsProcessed = (ulong)value; } }

        internal List<string> Scope { get { return Settings; } }
        internal List<string> Fullscan { get { return Settings; } }
        internal string FarmName { get { return siteUrl; } }
        internal bool IsDateMiner { get { return isSource; } }
        internal bool IsManualJob { get { return isSource; } }
        internal string MgrScanType { get { return jobType; } }
        internal string JobType { get { return jobType; } }
        internal string MgrUserId { get { return userId; } }
        internal Guid WebId { get { return webId; } set { webId = value; } }
        internal Guid ListId { get { return currentListId; } set { currentListId = value; } }
        internal ulong ProcessedCount { get { return processedCount; } set { processedCount = value; } }
        internal double ProgressPercent { get { return progressPercent; } set { progressPercent = value; } }
        internal float ProgressStep;
        internal ulong websScannedCount { get { return websProcessed; } set { websProcessed = value; } }
        internal ulong WebsProcessed { get { return websProcessed; } set { websProcessed = value; } }
        internal ulong ListsScannedCount { get { return listsProcessed; } set { listsProcessed = value; } }
        internal ulong ListsProcessed { get { return listsProcessed; } set { listsProcessed = value; } }
        internal ulong ListItemsScannedCount { get { return listItemsProcessed; } set { listItemsProcessed = value; } }
        internal ulong ListItemsProcessed { get { return listItemsProcessed; } set { listItemsProcessed = value; } }
        internal ErrorLogHost.LogWriter ManualJobLog { get { return sourceWriter; } }
        internal ErrorLogHost.LogWriter ScheduledJobLog { get { return targetWriter; } }

        internal string iJobID { get { return strJobId; } }
        internal string CurrentJobId { get { return strJobId; } }
        internal string processId { get { return strJobId; } }
        internal string sJobKey { get { return strJobId; } }
        internal string JID { get { return strJobId; } }
        internal Guid listId { get { return currentListId; } set { currentListId = value; } }
        internal List<string> m_jobScopeArray { get { return ScopeInfo; } }
        internal List<string> oJobOptions { get { return Settings; } }
        internal List<string> Categories { get { return Settings; } }
        internal List<string> selectedscope { get { return ScopeInfo; } }
        internal float percentageWorkCompleted { get { return initializationreportProgress; } set { initializationreportProgress = value; } }
        internal float currentPercentage { get { return initializationreportProgress; } set { initializationreportProgress = value; } }
        internal string siteCollectionUrl { get { return siteUrl; } set { siteUrl = value; } }
        internal string currentSPWebUrl { get { return siteUrl; } set { siteUrl = value; } }
        internal string sSiteID { get { return siteUrl; } }
        internal string SiteCollectionId { get { return siteUrl; } }
        internal string userid { get { return userId; } set { userId = value; } }
        internal string currentLoginName { get { return userId; } set { userId = value; } }
        internal string lngSiteUserID { get { return userId; } }
        internal Guid currentWebId { get { return webId; } set { webId = value; } }
        internal bool IsXmlWriter { get { return isSource; } }
        internal ErrorLogHost.LogWriter XmlReportWriter { get { return sourceWriter; } }
        internal ErrorLogHost.LogWriter TextReportWriter { get { return targetWriter; } }
        internal string JobTemplate { get { return jobType; } }
        internal ulong ProcessedListItemsCount { get { return listItemsProcessed; } set { listItemsProcessed = value; } }
        internal ulong ProcessedListsCount { get { return listsProcessed; } set { listsProcessed = value; } }
        internal double RowCount { get { return processedCount; } set { processedCount = (ulong)value; } }
        internal double SiteProgressCount { get { return progressPercent; } set { progressPercent = value; } }
        internal string DirectoryServerConnectOption { get { return directoryServerName; } }
        internal bool NonroleBasedpermissionsOnly;
        internal string ReportTitle { get { return reportName; } }
        internal int _thresholdValue;

        internal string ServerName { get { return initializationServerName; } }
        internal string PortNo { get { return initializationPort; } }
        internal string ScopeValue { get { return provisionRequestName; } }

        internal static partial class RequestParser
        {
            internal static ProductDetails Global;
        }
    }
}
