/*
 * Carries progress, report, schedule and agent notifications from the code doing the work to its
 * subscribers. TaskRunnerStatusUpdateEventSource keeps one delegate field per event. Subscribers
 * attach through add and remove accessors that update that field with a compare-and-swap retry
 * loop. Producers call its raise methods, which invoke the field synchronously, most of them after
 * building a new argument object. Each argument class exposes read-only properties filled by
 * internal constructors, and each constructor sets only its own subset of fields, so a handler has
 * to know which overload raised the event.
 */
using System;
using System.Windows.Forms;
using System.Collections.Generic;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;

namespace Pelvera.SPInsight.Core
{
    /// <summary>
    /// One argument type shared by several different progress reports. The constructors fill
    /// separate groups of fields: full site/web/list/item counters, a site summary with one item
    /// counter and a name, list-position counts, source and destination text, and action
    /// percentages with optional export totals. A property outside the chosen group reads null, 0
    /// or false, so a 0 can mean either a real zero or a value that the raising overload never set.
    /// </summary>
    public class TaskRunnerStatusUpdateEventArgs : EventArgs
    {
        /// <summary>
        /// Action name and source/destination text come from the percentage constructors; the
        /// two-string constructor sets only the source and destination text.
        /// </summary>
        private string m_actionName;
        private string m_sourceText;
        private string m_destinationText;
        private string m_webTitle;
        private string m_listName;
        private string m_listItemName;
        /// <summary>
        /// The four position counts are set only by the constructor that takes a web title, list
        /// name and item name; no other constructor touches them.
        /// </summary>
        private int m_totalSiteCount;
        private int m_totalListCount;
        private int m_currentSiteCount;
        private int m_currentListCount;
        /// <summary>
        /// Set by every counter-style constructor, but the source/destination, percentage and task
        /// manager constructors take no job id and leave it 0.
        /// </summary>
        private int m_jobId;
        private int m_percentageCompleted;
        private int m_overallPercentageCompleted;
        /// <summary>
        /// Export totals, written only by the ten-parameter action constructor that the task
        /// manager status raise method uses.
        /// </summary>
        private ulong m_totalItemsToProcess;
        private ulong m_totalItemsProcessed;
        private ulong m_totalFileExported;
        private ulong m_totalFolderExported;
        private ulong m_totalSize;

        /// <summary>
        /// Site identity and status. The fifteen- and ten-parameter constructors set all three. The
        /// fourteen-parameter constructor sets the text and status but leaves m_isSource false.
        /// </summary>
        private bool m_isSource;
        private string m_siteText;
        private string m_siteStatus;

        /// <summary>
        /// Only the ten-parameter site summary constructor writes these three, taking them from its
        /// websToProcess, websProcessed and websRemaining arguments.
        /// </summary>
        private ulong m_siteItemsToProcess;
        private ulong m_siteItemsProcessed;
        private ulong m_siteItemsRemaining;
        private string m_siteStartTime;
        private int m_siteProgress;

        /// <summary>
        /// m_name comes only from the ten-parameter constructor. The webs, lists and list-item
        /// triples come only from the fifteen- and fourteen-parameter constructors. Each remaining
        /// count is stored as given and is never derived from the other two.
        /// </summary>
        private string m_name;
        private ulong m_websProcessed;
        private ulong m_websToProcess;
        private ulong m_websRemaining;
        private ulong m_listsProcessed;
        private ulong m_listsToProcess;
        private ulong m_listsRemaining;
        private ulong m_listItemsProcessed;
        private ulong m_listItemsToProcess;
        private ulong m_listItemsRemaining;

        /// <summary>
        /// Full site snapshot. Every value is stored as passed, and nothing here relates processed,
        /// remaining and to-process, so keeping them consistent is up to the caller.
        /// </summary>
        internal TaskRunnerStatusUpdateEventArgs(bool isSource, String siteText, String siteStatus, ulong websToProcess, ulong websProcessed, ulong websRemaining,
            ulong listToProcess, ulong listsProcessed, ulong listsRemaining, ulong listItemsToProcess, ulong listItemsProcessed, ulong listItemsRemaining, string siteStartTime, int siteProgress, int jobId)
        {
            m_isSource = isSource;
            m_siteText = siteText;
            m_siteStatus = siteStatus;
            m_websToProcess = websToProcess;
            m_websProcessed = websProcessed;
            m_websRemaining = websRemaining;
            m_listsToProcess = listToProcess;
            m_listsProcessed = listsProcessed;
            m_listsRemaining = listsRemaining;
            m_listItemsToProcess = listItemsToProcess;
            m_listItemsProcessed = listItemsProcessed;
            m_listItemsRemaining = listItemsRemaining;
            m_siteStartTime = siteStartTime;
            m_siteProgress = siteProgress;
            m_jobId = jobId;
        }

        /// <summary>
        /// Same snapshot as the constructor above but without the flag, so events built this way
        /// report IsSource as false.
        /// </summary>
        internal TaskRunnerStatusUpdateEventArgs(String siteText, String siteStatus, ulong websToProcess, ulong websProcessed, ulong websRemaining,
            ulong listToProcess, ulong listsProcessed, ulong listsRemaining, ulong listItemsToProcess, ulong listItemsProcessed, ulong listItemsRemaining, string siteStartTime, int siteProgress, int jobId)
        {
            m_siteText = siteText;
            m_siteStatus = siteStatus;
            m_websToProcess = websToProcess;
            m_websProcessed = websProcessed;
            m_websRemaining = websRemaining;
            m_listsToProcess = listToProcess;
            m_listsProcessed = listsProcessed;
            m_listsRemaining = listsRemaining;
            m_listItemsToProcess = listItemsToProcess;
            m_listItemsProcessed = listItemsProcessed;
            m_listItemsRemaining = listItemsRemaining;
            m_siteStartTime = siteStartTime;
            m_siteProgress = siteProgress;
            m_jobId = jobId;
        }


        /// <summary>
        /// Source and destination text only; the action name stays null and the job id stays 0.
        /// </summary>
        internal TaskRunnerStatusUpdateEventArgs(String sourceText, String destinationText)
        {
            m_sourceText = sourceText;
            m_destinationText = destinationText;
            m_percentageCompleted = 0;
            m_overallPercentageCompleted = 0;
        }

        /// <summary>
        /// List-position form. Mind the parameter order: totalSiteCount, currentSiteCount,
        /// totalListCount, currentListCount. All four are int, so swapped arguments still compile
        /// and end up in the wrong properties.
        /// </summary>
        internal TaskRunnerStatusUpdateEventArgs(String webTitle, String listName, String listItemName, int totalSiteCount,
            int currentSiteCount, int totalListCount, int currentListCount, int jobId)
        {
            m_webTitle = webTitle;
            m_listName = listName;
            m_listItemName = listItemName;
            m_jobId = jobId;
            m_totalSiteCount = totalSiteCount;
            m_currentSiteCount = currentSiteCount;
            m_totalListCount = totalListCount;
            m_currentListCount = currentListCount;
        }

        /// <summary>
        /// Site summary form. The websToProcess, websProcessed and websRemaining arguments are
        /// stored in the SiteItems fields, so WebsToProcess, WebsProcessed and WebsRemaining stay 0
        /// and handlers must read the SiteItems properties. This is the only constructor that sets
        /// Name.
        /// </summary>
        internal TaskRunnerStatusUpdateEventArgs(bool isSource, string siteText, string siteStatus,
            ulong websToProcess, ulong websProcessed, ulong websRemaining, string siteStartTime, int siteProgress, string name, int jobId)
        {
            m_isSource = isSource;
            m_siteText = siteText;
            m_siteStatus = siteStatus;
            m_siteItemsToProcess = websToProcess;
            m_siteItemsProcessed = websProcessed;
            m_siteItemsRemaining = websRemaining;
            m_siteStartTime = siteStartTime;
            m_siteProgress = siteProgress;
            m_name = name;
            m_jobId = jobId;


        }

        /// <summary>
        /// Takes a single percentage and routes it by the flag: true stores it as the overall
        /// figure, false as the per-step figure. Because both are zeroed first, the figure that is
        /// not chosen reads 0.
        /// </summary>
        internal TaskRunnerStatusUpdateEventArgs(string actionName, String sourceText, String destinationText,
            int percentageCompleted, bool isOverallPercentage)
        {
            m_actionName = actionName;
            m_sourceText = sourceText;
            m_destinationText = destinationText;
            m_percentageCompleted = 0;
            m_overallPercentageCompleted = 0;
            // Example: percentageCompleted 40 with isOverallPercentage true gives
            // OverallPercentageCompleted 40 and PercentageCompleted 0; with false the two values
            // are swapped.
            if (isOverallPercentage)
            {
                this.m_overallPercentageCompleted = percentageCompleted;
            }
            else
            {
                this.m_percentageCompleted = percentageCompleted;
            }
        }

        /// <summary>
        /// Sets both percentages at once and stores them unchecked, so nothing here keeps them
        /// within 0 to 100.
        /// </summary>
        internal TaskRunnerStatusUpdateEventArgs(string actionName, string sourceText,
            string destinationText, int percentageCompleted, int overallPercentageCompleted)
        {
            m_actionName = actionName;
            m_sourceText = sourceText;
            m_destinationText = destinationText;
            m_percentageCompleted = percentageCompleted;
            m_overallPercentageCompleted = overallPercentageCompleted;
        }

        /// <summary>
        /// Task manager form: percentages plus item, file, folder and size totals, all stored as
        /// passed. totalFileExported is the eighth argument and totalFolderExported the ninth.
        /// JobId stays 0.
        /// </summary>
        internal TaskRunnerStatusUpdateEventArgs(string actionName, String sourceText, String destinationText,
            int percentageCompleted, int overallPercentageCompleted, ulong totalItemsToProcess, 
            ulong totalItemsProcessed, ulong totalFileExported, ulong totalFolderExported, ulong totalSize)
        {
            m_actionName = actionName;
            m_sourceText = sourceText;
            m_destinationText = destinationText;
            m_percentageCompleted = percentageCompleted;
            m_overallPercentageCompleted = overallPercentageCompleted;
            m_totalFolderExported = totalFolderExported;
            m_totalFileExported = totalFileExported;
            m_totalItemsProcessed = totalItemsProcessed;
            m_totalItemsToProcess = totalItemsToProcess;
            m_totalSize = totalSize;
            
        }

        /// <summary>
        /// Set by the source/destination and action constructors; null for the counter-style and
        /// list-position events.
        /// </summary>
        public String SourceText
        {
            get { return m_sourceText; }
        }

        /// <summary>
        /// Non-null only when the ten-parameter site summary constructor raised the event with a
        /// name.
        /// </summary>
        public String Name
        {
            get { return m_name; }
        }

        /// <summary>
        /// Filled only by the fifteen- and fourteen-parameter constructors; the site summary form
        /// sends its web counts to SiteItemsProcessed instead.
        /// </summary>
        public ulong WebsProcessed
        {
            get { return m_websProcessed; }
        }

        public ulong WebsToProcess
        {
            get { return m_websToProcess; }
        }

        public ulong WebsRemaining
        {
            get { return m_websRemaining; }
        }

        /// <summary>
        /// List counters, like the web counters, come only from the two full snapshot constructors.
        /// </summary>
        public ulong ListsProcessed
        {
            get { return m_listsProcessed; }
        }

        public ulong ListsToProcess
        {
            get { return m_listsToProcess; }
        }

        public ulong ListsRemaining
        {
            get { return m_listsRemaining; }
        }

        public ulong ListItemsProcessed
        {
            get { return m_listItemsProcessed; }
        }

        public ulong ListItemsToProcess
        {
            get { return m_listItemsToProcess; }
        }

        public ulong ListItemsRemaining
        {
            get { return m_listItemsRemaining; }
        }

        /// <summary>
        /// WebTitle, ListName and ListItemName are set only by the list-position constructor and
        /// are null otherwise.
        /// </summary>
        public String WebTitle
        {
            get { return m_webTitle; }
        }

        public String ListName
        {
            get { return m_listName; }
        }

        public String ListItemName
        {
            get { return m_listItemName; }
        }

        /// <summary>
        /// This and the next three counts come only from the list-position constructor, so they are
        /// 0 for every other form.
        /// </summary>
        public int TotalSiteCount
        {
            get { return m_totalSiteCount; }
        }

        public int TotalListCount
        {
            get { return m_totalListCount; }
        }

        public int CurrentSiteCount
        {
            get { return m_currentSiteCount; }
        }

        public int CurrentListCount
        {
            get { return m_currentListCount; }
        }

        public String ActionName
        {
            get { return m_actionName; }
        }

        public String DestinationText
        {
            get { return m_destinationText; }
        }

        /// <summary>
        /// For the bool-flag overload, only one of PercentageCompleted and
        /// OverallPercentageCompleted carries the reported value and the other is 0.
        /// </summary>
        public int PercentageCompleted
        {
            get { return m_percentageCompleted; }
        }

        public int OverallPercentageCompleted
        {
            get { return m_overallPercentageCompleted; }
        }

        /// <summary>
        /// Nonzero only for events built by the task manager constructor, as are the other export
        /// totals below.
        /// </summary>
        public ulong TotalFilesExported
        {
            get { return m_totalFileExported; }
        }

        public ulong TotalFolderExported
        {
            get { return m_totalFolderExported; }
        }

        public ulong TotalItemsProcessed
        {
            get { return m_totalItemsProcessed; }
        }

        public ulong TotalItemsToProcess
        {
            get { return m_totalItemsToProcess; }
        }

        public ulong TotalSize
        {
            get { return m_totalSize; }
        }

        /// <summary>
        /// False unless the fifteen- or ten-parameter constructor was given true.
        /// </summary>
        public bool IsSource
        {
            get { return m_isSource; }
        }

        public string SiteText
        {
            get { return m_siteText; }
        }

        public string SiteStatus
        {
            get { return m_siteStatus; }
        }

        /// <summary>
        /// Holds the websToProcess argument of the ten-parameter site summary constructor; 0 for
        /// every other event.
        /// </summary>
        public ulong SiteItemsToProcess
        {
            get { return m_siteItemsToProcess; }
        }

        public ulong SiteItemsProcessed
        {
            get { return m_siteItemsProcessed; }
        }

        public ulong SiteItemsRemaining
        {
            get { return m_siteItemsRemaining; }
        }

        /// <summary>
        /// Passed through as the caller's text; nothing here parses or formats it.
        /// </summary>
        public string SiteStartTime
        {
            get { return m_siteStartTime; }
        }

        public int SiteProgress
        {
            get { return m_siteProgress; }
        }
        /// <summary>
        /// 0 for source/destination, percentage and task manager events, since those constructors
        /// take no job id.
        /// </summary>
        public int JobId
        {
            get { return m_jobId; }
        }
    }

    /// <summary>
    /// Argument for scheduled user connection notifications. Unlike the other argument types here
    /// it does not derive from EventArgs. Both values are stored as passed.
    /// </summary>
    public class TaskRunnerScheduledUserConnectionEventArgs
    {
        private string m_sourceDomainUserName;
        private string m_remarks;

        internal TaskRunnerScheduledUserConnectionEventArgs(string sourceDomainUserName, string remarks)
        {
            m_sourceDomainUserName = sourceDomainUserName;
            m_remarks = remarks;
        }

        public string SourceDomainUserName
        {
            get { return m_sourceDomainUserName; }
        }

        public string Remarks
        {
            get { return m_remarks; }
        }
    }

    /// <summary>
    /// Report progress argument: the current file name, a running count against the total file
    /// count, and a log entry count held as a long.
    /// </summary>
    public class ReportStartEventArgs : EventArgs
    {
        private string _fileName;
        private int _totalFileCount;
        private int _count;
        private long _logEntriesCount;

        /// <summary>
        /// All four values are stored unchecked, so nothing here keeps count within totalFileCount.
        /// </summary>
        internal ReportStartEventArgs(string fileName, int totalFileCount, int count, long logEntriesCount)
        {
            _fileName = fileName;
            _totalFileCount = totalFileCount;
            _count = count;
            _logEntriesCount = logEntriesCount;
        }

        public string fileName
        {
            get { return _fileName; }
        }

        public int totalFileCount
        {
            get { return _totalFileCount; }
        }

        public int count
        {
            get { return _count; }
        }

        public long logEntriesCount
        {
            get { return _logEntriesCount; }
        }
    }

    /// <summary>
    /// Tells subscribers whether an agent loaded and lets them fetch that agent's settings entry on
    /// demand through reportedAgent.
    /// </summary>
    public class AgentLoadEventArgs : EventArgs
    {
        private bool m_isAgentLoad;
        private ProvisionAgent m_provisionAgent;

        public bool IsAgentLoad
        {
            get { return m_isAgentLoad; }
        }

        public ProvisionAgent Agent
        {
            get { return m_provisionAgent; }
        }

        /// <summary>
        /// Cache for reportedAgent; null until a lookup finds a matching entry.
        /// </summary>
        private AgentSettings.AgentSettingsClass m_reportedAgent;

        /// <summary>
        /// The reported agent's entry in the agent settings (same server name and port), read once;
        /// null when the event carries no agent or the settings hold no entry for it.
        /// </summary>
        public AgentSettings.AgentSettingsClass reportedAgent
        {
            get
            {
                // Looks up only when nothing is cached and an agent is present. An unsuccessful
                // Find leaves the field null, so a missing entry triggers a new settings read on
                // every access. A found entry is reused for the life of this object even if the
                // settings change later.
                if (m_reportedAgent == null && m_provisionAgent != null)
                {
                    // The settings are created here rather than in the constructor, so building
                    // the argument does no settings work unless a handler reads reportedAgent.
                    AgentSettings settings = AgentSettings.CreateInstance(false);
                    // A null settings object leaves the cache empty, and the property returns
                    // null.
                    if (settings != null)
                    {
                        // The predicate matches an entry's AgentName to the agent's ServerName and
                        // its Port to the agent's Port; both must match for the entry to be
                        // cached.
                        m_reportedAgent = settings.contextList.Find(m => m.AgentName == m_provisionAgent.ServerName && m.Port == m_provisionAgent.Port);
                    }
                }
                return m_reportedAgent;
            }
        }

        /// <summary>
        /// Stores both values as given. provisionAgent may be null, in which case reportedAgent
        /// returns null without reading any settings.
        /// </summary>
        internal AgentLoadEventArgs(bool isAgentLoad, ProvisionAgent provisionAgent)
        {
            this.m_isAgentLoad = isAgentLoad;
            this.m_provisionAgent = provisionAgent;
        }
    }

    /// <summary>
    /// Provides data for TaskRunnerTransferSize events. Used in cases where the 
    /// TaskRunnerTransferSize event is raised.
    /// </summary>
    public class TaskRunnerTransferSizeEventArgs : EventArgs
    {
        private long m_transferSize;
        private bool m_isSource;
        private int m_jobId;

        public long TransferSize
        {
            get { return m_transferSize; }
        }

        public bool IsSource
        {
            get { return this.m_isSource; }
        }

        public int JobId
        {
            get { return m_jobId; }
        }

        /// <summary>
        /// Mind the argument order: job id first, then size. The size is a signed long and is
        /// stored as passed.
        /// </summary>
        internal TaskRunnerTransferSizeEventArgs(int jobId, long size)
        {
            m_transferSize = size;
            m_jobId = jobId;
        }


    }

    /// <summary>
    /// Carries a single flag; OnIISSettingsLoad passes its argument straight into IsSettingsLoad.
    /// </summary>
    public class IISSettingsEventArgs : EventArgs
    {
        private bool m_isSettingsLoad;
        public bool IsSettingsLoad
        {
            get { return m_isSettingsLoad; }
        }

        internal IISSettingsEventArgs(bool isSettingsLoad)
        {
            this.m_isSettingsLoad = isSettingsLoad;
        }
    }

    /// <summary>
    /// Schedule notification argument. The empty constructor produces the refresh notification,
    /// with default enum values and empty strings.
    /// </summary>
    public class ScheduleStatusEventArgs : EventArgs
    {
        private ScheduleExportType m_scheduleType;
        public ScheduleExportType ScheduleType
        {
            get { return m_scheduleType; }
        }

        private ScheduleReportType m_scheduleReportType;
        public ScheduleReportType ScheduleReportType
        {
            get { return m_scheduleReportType; }
        }

        /// <summary>
        /// The path and URL fields start as empty strings, so constructors that skip them still
        /// return non-null text. A null argument given to a constructor replaces that default with
        /// null.
        /// </summary>
        private string m_exportPath = "";
        public string ExportPath
        {
            get { return m_exportPath; }
        }

        private string m_publishPath = "";
        public string PublishPath
        {
            get { return m_publishPath; }
        }

        private string m_siteUrl = "";
        public string SiteUrl
        {
            get { return m_siteUrl; }
        }


        /// <summary>
        /// Leaves every field at its initializer: both enums at their zero value and all three
        /// strings empty.
        /// </summary>
        internal ScheduleStatusEventArgs()
        {

        }

        /// <summary>
        /// With this form ExportPath and PublishPath stay empty strings.
        /// </summary>
        internal ScheduleStatusEventArgs(ScheduleExportType scheduleType, string siteUrl, ScheduleReportType scheduleReportType)
        {
            m_scheduleType = scheduleType;
            m_siteUrl = siteUrl;
            m_scheduleReportType = scheduleReportType;
        }

        /// <summary>
        /// Full form; all five values are stored as passed.
        /// </summary>
        internal ScheduleStatusEventArgs(ScheduleExportType scheduleType, string siteUrl, string exportPath, string publishPath, ScheduleReportType scheduleReportType)
        {
            m_siteUrl = siteUrl;
            m_scheduleType = scheduleType;
            m_exportPath = exportPath;
            m_publishPath = publishPath;
            m_scheduleReportType = scheduleReportType;
        }
    }

    /// <summary>
    /// Provides support for raising the TaskRunnerStatusUpdate events.
    /// </summary>
    public class TaskRunnerStatusUpdateEventSource
    {
        /// <summary>
        /// One delegate field per event below. Each starts null, changes only through its event's
        /// add and remove accessors, and is invoked directly by the matching raise method.
        /// </summary>
        private TaskRunnerStatusUpdateEventHandler m_TaskRunnerStatusUpdateEventHandler;
        private TaskRunnerCancelEventHandler m_TaskRunnerCancelEventHandler;
        private TaskRunnerExitEventHandler m_TaskRunnerExitEventHandler;
        private TaskHistoryUpdate m_TaskHistoryUpdate;
        private TaskRunnerMarqueeEventHandler m_TaskRunnerMarqueeEventHandler;
        private TaskRunnerScheduledUserConnectionEventHandler m_TaskRunnerScheduledUserConnectionEventHandler;
        private ShowDataUpdateEventHandler m_TaskRunnerShowDataEventHandler;
        private TaskRunnerTransferSizeEventHandler m_transfersizeeventhandler;
        private AgentLoadEventHandler m_AgentLoadEventHanlder;
        private TaskManagerStatusUpdate m_TaskManagerStatusUpdate;
        private ReportStartEventHandler m_TaskReportStartEventHandler;
        private IISSettingsEventHandler m_IISSettingsEventHandler;
        private ScheduleUpdateEventHandler m_ScheduleStatusUpdateEventHandler;

        /// <summary>
        /// Occurs when TaskRunnerStatusUpdate is raised.
        /// </summary>

        public event TaskRunnerStatusUpdateEventHandler TaskRunnerStatusUpdate
        {
            // Subscribing uses an optimistic retry loop instead of a lock. It snapshots the
            // current delegate, builds a combined delegate from that snapshot, and publishes the
            // result only if the field still holds the snapshot. Delegates are immutable, so a
            // concurrent add or remove on another thread only forces another pass and cannot
            // corrupt the list.
            add
            {
                // Initial snapshot. Later passes take their snapshot from the value
                // CompareExchange returns instead of reading the field again.
                TaskRunnerStatusUpdateEventHandler obj = this.m_TaskRunnerStatusUpdateEventHandler;
                TaskRunnerStatusUpdateEventHandler temporary;
                do
                {
                    // temporary is the value this pass expects the field to hold; it is both the
                    // input to Combine and the comparand for the exchange.
                    temporary = obj;
                    // Delegate.Combine returns a new delegate with value appended to the end of
                    // the invocation list, so handlers run in subscription order. Combining with a
                    // null snapshot yields value itself. Adding the same handler twice lists it
                    // twice.
                    TaskRunnerStatusUpdateEventHandler cmp = (TaskRunnerStatusUpdateEventHandler)Delegate.Combine(temporary, value);
                    // CompareExchange writes cmp only if the field still equals temporary, and it
                    // returns what the field held beforehand. Example: thread A snapshots null,
                    // then thread B adds handler H first. A's exchange fails and returns H, so A
                    // loops with temporary = H and publishes H plus its own handler instead of
                    // overwriting B's.
                    obj = System.Threading.Interlocked.CompareExchange(
                    ref this.m_TaskRunnerStatusUpdateEventHandler, cmp, temporary);
                }
                while (obj != temporary);
            }
            // Unsubscribing uses the same snapshot, build and compare-and-swap loop, so it can run
            // alongside adds on other threads without losing either change.
            remove
            {
                TaskRunnerStatusUpdateEventHandler obj = this.m_TaskRunnerStatusUpdateEventHandler;
                TaskRunnerStatusUpdateEventHandler temporary;
                do
                {
                    temporary = obj;
                    // Delegate.Remove drops the last occurrence of value from the snapshot's list.
                    // If value is not subscribed, the snapshot comes back unchanged. Removing the
                    // only handler yields null, leaving the event with no subscribers.
                    TaskRunnerStatusUpdateEventHandler cmp = (TaskRunnerStatusUpdateEventHandler)Delegate.Remove(temporary, value);
                    obj = System.Threading.Interlocked.CompareExchange(
                    ref this.m_TaskRunnerStatusUpdateEventHandler, cmp, temporary);
                }
                while (obj != temporary);
            }
        }

        /// <summary>
        /// Occurs when Runner is cancelled.
        /// </summary>

        public event TaskRunnerCancelEventHandler TaskRunnerCancel
        {
            // Cancel subscribers go through the same snapshot and CompareExchange loop as
            // TaskRunnerStatusUpdate.
            add
            {
                TaskRunnerCancelEventHandler obj = this.m_TaskRunnerCancelEventHandler;
                TaskRunnerCancelEventHandler temporary;
                do
                {
                    temporary = obj;
                    TaskRunnerCancelEventHandler cmp = (TaskRunnerCancelEventHandler)Delegate.Combine(temporary, value);
                    obj = System.Threading.Interlocked.CompareExchange(
                    ref this.m_TaskRunnerCancelEventHandler, cmp, temporary);
                }
                while (obj != temporary);
            }
            remove
            {
                TaskRunnerCancelEventHandler obj = this.m_TaskRunnerCancelEventHandler;
                TaskRunnerCancelEventHandler temporary;
                do
                {
                    temporary = obj;
                    TaskRunnerCancelEventHandler cmp = (TaskRunnerCancelEventHandler)Delegate.Remove(temporary, value);
                    obj = System.Threading.Interlocked.CompareExchange(
                    ref this.m_TaskRunnerCancelEventHandler, cmp, temporary);
                }
                while (obj != temporary);
            }
        }

        /// <summary>
        /// Occurs when Runner is exit.
        /// </summary>

        public event TaskRunnerExitEventHandler TaskRunnerExit
        {
            // Exit subscribers use the same retry loop; a handler added twice is invoked twice per
            // raise.
            add
            {
                TaskRunnerExitEventHandler obj = this.m_TaskRunnerExitEventHandler;
                TaskRunnerExitEventHandler temporary;
                do
                {
                    temporary = obj;
                    TaskRunnerExitEventHandler cmp = (TaskRunnerExitEventHandler)Delegate.Combine(temporary, value);
                    obj = System.Threading.Interlocked.CompareExchange(
                    ref this.m_TaskRunnerExitEventHandler, cmp, temporary);
                }
                while (obj != temporary);
            }
            remove
            {
                TaskRunnerExitEventHandler obj = this.m_TaskRunnerExitEventHandler;
                TaskRunnerExitEventHandler temporary;
                do
                {
                    temporary = obj;
                    TaskRunnerExitEventHandler cmp = (TaskRunnerExitEventHandler)Delegate.Remove(temporary, value);
                    obj = System.Threading.Interlocked.CompareExchange(
                    ref this.m_TaskRunnerExitEventHandler, cmp, temporary);
                }
                while (obj != temporary);
            }
        }

        /// <summary>
        /// The event and its delegate type share a name; both accessors follow the same
        /// snapshot-and-swap pattern on m_TaskHistoryUpdate.
        /// </summary>
        public event TaskHistoryUpdate TaskHistoryUpdate
        {
            add
            {
                TaskHistoryUpdate obj = this.m_TaskHistoryUpdate;
                TaskHistoryUpdate temporary;
                do
                {
                    temporary = obj;
                    TaskHistoryUpdate cmp = (TaskHistoryUpdate)Delegate.Combine(temporary, value);
                    obj = System.Threading.Interlocked.CompareExchange(
                    ref this.m_TaskHistoryUpdate, cmp, temporary);
                }
                while (obj != temporary);
            }
            remove
            {
                TaskHistoryUpdate obj = this.m_TaskHistoryUpdate;
                TaskHistoryUpdate temporary;
                do
                {
                    temporary = obj;
                    TaskHistoryUpdate cmp = (TaskHistoryUpdate)Delegate.Remove(temporary, value);
                    obj = System.Threading.Interlocked.CompareExchange(
                    ref this.m_TaskHistoryUpdate, cmp, temporary);
                }
                while (obj != temporary);
            }
        }

        /// <summary>
        /// Occurs when Runner mark quee enabled.
        /// </summary>

        public event TaskRunnerMarqueeEventHandler TaskRunnerMarquee
        {
            // Marquee subscribers use the same lock-free add and remove loop.
            add
            {
                TaskRunnerMarqueeEventHandler obj = this.m_TaskRunnerMarqueeEventHandler;
                TaskRunnerMarqueeEventHandler temporary;
                do
                {
                    temporary = obj;
                    TaskRunnerMarqueeEventHandler cmp = (TaskRunnerMarqueeEventHandler)Delegate.Combine(temporary, value);
                    obj = System.Threading.Interlocked.CompareExchange(
                    ref this.m_TaskRunnerMarqueeEventHandler, cmp, temporary);
                }
                while (obj != temporary);
            }
            remove
            {
                TaskRunnerMarqueeEventHandler obj = this.m_TaskRunnerMarqueeEventHandler;
                TaskRunnerMarqueeEventHandler temporary;
                do
                {
                    temporary = obj;
                    TaskRunnerMarqueeEventHandler cmp = (TaskRunnerMarqueeEventHandler)Delegate.Remove(temporary, value);
                    obj = System.Threading.Interlocked.CompareExchange(
                    ref this.m_TaskRunnerMarqueeEventHandler, cmp, temporary);
                }
                while (obj != temporary);
            }
        }

        /// <summary>
        /// Occurs when Runner schedule the user conncetion.
        /// </summary>
        public event TaskRunnerScheduledUserConnectionEventHandler TaskRunnerScheduleUserConnection
        {
            // Scheduled user connection subscribers use the same lock-free add and remove loop.
            add
            {
                TaskRunnerScheduledUserConnectionEventHandler obj = this.m_TaskRunnerScheduledUserConnectionEventHandler;
                TaskRunnerScheduledUserConnectionEventHandler temporary;
                do
                {
                    temporary = obj;
                    TaskRunnerScheduledUserConnectionEventHandler cmp = (TaskRunnerScheduledUserConnectionEventHandler)Delegate.Combine(temporary, value);
                    obj = System.Threading.Interlocked.CompareExchange(
                    ref this.m_TaskRunnerScheduledUserConnectionEventHandler, cmp, temporary);
                }
                while (obj != temporary);
            }
            remove
            {
                TaskRunnerScheduledUserConnectionEventHandler obj = this.m_TaskRunnerScheduledUserConnectionEventHandler;
                TaskRunnerScheduledUserConnectionEventHandler temporary;
                do
                {
                    temporary = obj;
                    TaskRunnerScheduledUserConnectionEventHandler cmp = (TaskRunnerScheduledUserConnectionEventHandler)Delegate.Remove(temporary, value);
                    obj = System.Threading.Interlocked.CompareExchange(
                    ref this.m_TaskRunnerScheduledUserConnectionEventHandler, cmp, temporary);
                }
                while (obj != temporary);
            }
        }

        /// <summary>
        /// Occurs when show data is updated.
        /// </summary>
        public event ShowDataUpdateEventHandler ShowDataStatusUpdate
        {
            // ShowDataStatusUpdate subscribers are stored in m_TaskRunnerShowDataEventHandler
            // through the same retry loop.
            add
            {
                ShowDataUpdateEventHandler obj = this.m_TaskRunnerShowDataEventHandler;
                ShowDataUpdateEventHandler temporary;
                do
                {
                    temporary = obj;
                    ShowDataUpdateEventHandler cmp = (ShowDataUpdateEventHandler)Delegate.Combine(temporary, value);
                    obj = System.Threading.Interlocked.CompareExchange(
                    ref this.m_TaskRunnerShowDataEventHandler, cmp, temporary);
                }
                while (obj != temporary);
            }
            remove
            {
                ShowDataUpdateEventHandler obj = this.m_TaskRunnerShowDataEventHandler;
                ShowDataUpdateEventHandler temporary;
                do
                {
                    temporary = obj;
                    ShowDataUpdateEventHandler cmp = (ShowDataUpdateEventHandler)Delegate.Remove(temporary, value);
                    obj = System.Threading.Interlocked.CompareExchange(
                    ref this.m_TaskRunnerShowDataEventHandler, cmp, temporary);
                }
                while (obj != temporary);
            }
        }

        /// <summary>
        /// Occurs when the transfer size is reported.
        /// </summary>

        public event TaskRunnerTransferSizeEventHandler TaskRunnerTransferSize
        {
            // Transfer size subscribers are stored in m_transfersizeeventhandler through the same
            // retry loop.
            add
            {
                TaskRunnerTransferSizeEventHandler obj = this.m_transfersizeeventhandler;
                TaskRunnerTransferSizeEventHandler temporary;
                do
                {
                    temporary = obj;
                    TaskRunnerTransferSizeEventHandler cmp = (TaskRunnerTransferSizeEventHandler)Delegate.Combine(temporary, value);
                    obj = System.Threading.Interlocked.CompareExchange(
                    ref this.m_transfersizeeventhandler, cmp, temporary);
                }
                while (obj != temporary);
            }
            remove
            {
                TaskRunnerTransferSizeEventHandler obj = this.m_transfersizeeventhandler;
                TaskRunnerTransferSizeEventHandler temporary;
                do
                {
                    temporary = obj;
                    TaskRunnerTransferSizeEventHandler cmp = (TaskRunnerTransferSizeEventHandler)Delegate.Remove(temporary, value);
                    obj = System.Threading.Interlocked.CompareExchange(
                    ref this.m_transfersizeeventhandler, cmp, temporary);
                }
                while (obj != temporary);
            }
        }

        /// <summary>
        /// Agent load subscribers use the same snapshot-and-swap accessors.
        /// </summary>
        public event AgentLoadEventHandler AgentLoad
        {
            add
            {
                AgentLoadEventHandler obj = this.m_AgentLoadEventHanlder;
                AgentLoadEventHandler temporary;
                do
                {
                    temporary = obj;
                    AgentLoadEventHandler cmp = (AgentLoadEventHandler)Delegate.Combine(temporary, value);
                    obj = System.Threading.Interlocked.CompareExchange(
                    ref this.m_AgentLoadEventHanlder, cmp, temporary);
                }
                while (obj != temporary);
            }
            remove
            {
                AgentLoadEventHandler obj = this.m_AgentLoadEventHanlder;
                AgentLoadEventHandler temporary;
                do
                {
                    temporary = obj;
                    AgentLoadEventHandler cmp = (AgentLoadEventHandler)Delegate.Remove(temporary, value);
                    obj = System.Threading.Interlocked.CompareExchange(
                    ref this.m_AgentLoadEventHanlder, cmp, temporary);
                }
                while (obj != temporary);
            }
        }

        /// <summary>
        /// Occurs when TaskManagerStatusUpdate is raised.
        /// </summary>

        public event TaskManagerStatusUpdate TaskManagerStatus
        {
            // Task manager subscribers receive TaskRunnerStatusUpdateEventArgs through this
            // separate delegate field, not through TaskRunnerStatusUpdate, so subscribing to one
            // does not deliver the other.
            add
            {
                TaskManagerStatusUpdate obj = this.m_TaskManagerStatusUpdate;
                TaskManagerStatusUpdate temporary;
                do
                {
                    temporary = obj;
                    TaskManagerStatusUpdate cmp = (TaskManagerStatusUpdate)Delegate.Combine(temporary, value);
                    obj = System.Threading.Interlocked.CompareExchange(
                    ref this.m_TaskManagerStatusUpdate, cmp, temporary);
                }
                while (obj != temporary);
            }
            remove
            {
                TaskManagerStatusUpdate obj = this.m_TaskManagerStatusUpdate;
                TaskManagerStatusUpdate temporary;
                do
                {
                    temporary = obj;
                    TaskManagerStatusUpdate cmp = (TaskManagerStatusUpdate)Delegate.Remove(temporary, value);
                    obj = System.Threading.Interlocked.CompareExchange(
                    ref this.m_TaskManagerStatusUpdate, cmp, temporary);
                }
                while (obj != temporary);
            }
        }


        /// <summary>
        /// Occurs when Report is raised.
        /// </summary>
        public event ReportStartEventHandler ReportStartEventUpdate
        {
            // Report progress subscribers use the same lock-free add and remove loop.
            add
            {
                ReportStartEventHandler obj = this.m_TaskReportStartEventHandler;
                ReportStartEventHandler temporary;
                do
                {
                    temporary = obj;
                    ReportStartEventHandler cmp = (ReportStartEventHandler)Delegate.Combine(temporary, value);
                    obj = System.Threading.Interlocked.CompareExchange(
                    ref this.m_TaskReportStartEventHandler, cmp, temporary);
                }
                while (obj != temporary);
            }
            remove
            {
                ReportStartEventHandler obj = this.m_TaskReportStartEventHandler;
                ReportStartEventHandler temporary;
                do
                {
                    temporary = obj;
                    ReportStartEventHandler cmp = (ReportStartEventHandler)Delegate.Remove(temporary, value);
                    obj = System.Threading.Interlocked.CompareExchange(
                    ref this.m_TaskReportStartEventHandler, cmp, temporary);
                }
                while (obj != temporary);
            }
        }

        /// <summary>
        /// IIS settings subscribers use the same lock-free add and remove loop.
        /// </summary>
        public event IISSettingsEventHandler IISSettingsLoad
        {
            add
            {
                IISSettingsEventHandler obj = this.m_IISSettingsEventHandler;
                IISSettingsEventHandler temporary;
                do
                {
                    temporary = obj;
                    IISSettingsEventHandler cmp = (IISSettingsEventHandler)Delegate.Combine(temporary, value);
                    obj = System.Threading.Interlocked.CompareExchange(
                    ref this.m_IISSettingsEventHandler, cmp, temporary);
                }
                while (obj != temporary);
            }
            remove
            {
                IISSettingsEventHandler obj = this.m_IISSettingsEventHandler;
                IISSettingsEventHandler temporary;
                do
                {
                    temporary = obj;
                    IISSettingsEventHandler cmp = (IISSettingsEventHandler)Delegate.Remove(temporary, value);
                    obj = System.Threading.Interlocked.CompareExchange(
                    ref this.m_IISSettingsEventHandler, cmp, temporary);
                }
                while (obj != temporary);
            }
        }

        /// <summary>
        /// The refresh notification and both schedule status updates all go through this one event,
        /// so a single handler receives all three kinds.
        /// </summary>
        public event ScheduleUpdateEventHandler ScheduleStatus
        {
            add
            {
                ScheduleUpdateEventHandler obj = this.m_ScheduleStatusUpdateEventHandler;
                ScheduleUpdateEventHandler temporary;
                do
                {
                    temporary = obj;
                    ScheduleUpdateEventHandler cmp = (ScheduleUpdateEventHandler)Delegate.Combine(temporary, value);
                    obj = System.Threading.Interlocked.CompareExchange(
                    ref this.m_ScheduleStatusUpdateEventHandler, cmp, temporary);
                }
                while (obj != temporary);
            }
            remove
            {
                ScheduleUpdateEventHandler obj = this.m_ScheduleStatusUpdateEventHandler;
                ScheduleUpdateEventHandler temporary;
                do
                {
                    temporary = obj;
                    ScheduleUpdateEventHandler cmp = (ScheduleUpdateEventHandler)Delegate.Remove(temporary, value);
                    obj = System.Threading.Interlocked.CompareExchange(
                    ref this.m_ScheduleStatusUpdateEventHandler, cmp, temporary);
                }
                while (obj != temporary);
            }
        }




        /// <summary>
        /// Raise event on refresh notification.
        /// </summary>

        public void OnRefreshNotification()
        {
            // Sends an argument from the empty constructor, so ScheduleType and ScheduleReportType
            // are their zero values and every string is empty. Like every raise method here, it
            // invokes the field without a null check, so at least one ScheduleStatus subscriber
            // must be attached or the call throws NullReferenceException.
            m_ScheduleStatusUpdateEventHandler(this, new ScheduleStatusEventArgs());
        }

        public void OnScheduleStatusUpdate(ScheduleExportType scheduleType, string siteUrl, string exportPath, string publishPath, ScheduleReportType scheduleReportType)
        {
            // Full schedule update; all five values pass straight into the argument object.
            m_ScheduleStatusUpdateEventHandler(this, new ScheduleStatusEventArgs(scheduleType, siteUrl, exportPath, publishPath, scheduleReportType));
        }

        public void OnScheduleStatusUpdate(ScheduleExportType scheduleType, string siteUrl, ScheduleReportType scheduleReportType)
        {
            // Short form: handlers see ExportPath and PublishPath as empty strings.
            m_ScheduleStatusUpdateEventHandler(this, new ScheduleStatusEventArgs(scheduleType, siteUrl, scheduleReportType));
        }

        public void OnReportStartUpdate(string fileName, int totalFileCount, int count, long logEntriesCount)
        {
            // Builds a new report progress argument on each call; it needs a
            // ReportStartEventUpdate subscriber attached first.
            m_TaskReportStartEventHandler(this, new ReportStartEventArgs(fileName, totalFileCount, count, logEntriesCount));
        }

        /// <summary>
        /// Raise event on show data update.
        /// </summary>
        /// <param name="showData">Specify true if you need show data otherwise provide false.</param>
        /// <param name="reportName">Specify name of the report.</param>
        /// <param name="url">Specify url.</param>
        public void OnShowDataUpdate(bool showData, string reportName, string url)
        {
            // Report name and URL pass through unchanged; it needs a ShowDataStatusUpdate
            // subscriber attached first.
            m_TaskRunnerShowDataEventHandler(this, new ShowDataUpdateEventArgs(showData, reportName, url));
        }

        /// <summary>
        /// Raise event on Taskrunner status update.
        /// </summary>
        /// <param name="isSource">Specify true if this taskrunner status is for source otherwise false.</param>
        /// <param name="siteText">Specify a text for the site.</param>
        /// <param name="siteStatus">Specify a status for site. </param>
        public void OnTaskRunnerStatusUpdate(bool isSource, string siteText, string siteStatus,
            ulong websToProcess, ulong websProcessed, ulong websRemaining,
            ulong listToProcess, ulong listsProcessed, ulong listsRemaining,
            ulong listItemsToProcess, ulong listItemsProcessed, ulong listItemsRemaining,
            string siteStartTime, int siteProgress, int jobId)
        {
            // Handlers run synchronously on the calling thread in subscription order, and this
            // method returns only after the last one. An exception from any handler skips the
            // remaining handlers and propagates to the caller.
            m_TaskRunnerStatusUpdateEventHandler(this,
                new TaskRunnerStatusUpdateEventArgs(isSource, siteText, siteStatus,
                    websToProcess, websProcessed, websRemaining, listToProcess,
                    listsProcessed, listsRemaining, listItemsToProcess,
                    listItemsProcessed, listItemsRemaining, siteStartTime, siteProgress, jobId));
        }



        /// <summary>
        /// Raise event on Taskrunner status update.
        /// </summary>
        public void OnTaskRunnerStatusUpdate(string siteText, string siteStatus,
            ulong websToProcess, ulong websProcessed, ulong websRemaining,
            ulong listToProcess, ulong listsProcessed, ulong listsRemaining,
            ulong listItemsToProcess, ulong listItemsProcessed, ulong listItemsRemaining,
            string siteStartTime, int siteProgress, int jobId)
        {
            // Uses the constructor without the flag, so subscribers always see IsSource as false
            // for updates raised here.
            m_TaskRunnerStatusUpdateEventHandler(this,
                      new TaskRunnerStatusUpdateEventArgs(siteText, siteStatus,
                    websToProcess, websProcessed, websRemaining, listToProcess,
                    listsProcessed, listsRemaining, listItemsToProcess,
                    listItemsProcessed, listItemsRemaining, siteStartTime, siteProgress, jobId));
        }

        /// <summary>
        /// Raise event on Taskrunner refresh status update.
        /// </summary>
        public void OnTaskRunnerStatusUpdate(String webTitle, String listName, String listItemName, int totalSiteCount,
            int currentSiteCount, int totalListCount, int currentListCount, int jobId)
        {
            // Reaches the same TaskRunnerStatusUpdate subscribers, but only WebTitle, ListName,
            // ListItemName, the four counts and JobId are set.
            m_TaskRunnerStatusUpdateEventHandler(this,
                new TaskRunnerStatusUpdateEventArgs(webTitle, listName, listItemName, totalSiteCount,
                    currentSiteCount, totalListCount, currentListCount, jobId));
        }

        /// <summary>
        /// Raise event on Taskrunner status update.
        /// </summary>
        public void OnTaskRunnerStatusUpdate(string actionName, String sourceText, String destinationText,
            int percentageCompleted, bool isOverallPercentage)
        {
            // percentageCompleted lands in exactly one of the two percentage properties, chosen by
            // isOverallPercentage.
            m_TaskRunnerStatusUpdateEventHandler(this,
                new TaskRunnerStatusUpdateEventArgs(actionName, sourceText, destinationText, percentageCompleted,
                    isOverallPercentage));
        }

        /// <summary>
        /// Raise event on Taskrunner status update.
        /// </summary>
        public void OnTaskRunnerStatusUpdate(String actionName, String sourceText, String destinationText,
             int percentageCompleted, int overallPercentageCompleted)
        {
            // Both percentages reach handlers as passed, and JobId stays 0.
            m_TaskRunnerStatusUpdateEventHandler(this,
                new TaskRunnerStatusUpdateEventArgs(actionName, sourceText, destinationText, percentageCompleted,
                    overallPercentageCompleted));
        }

        /// <summary>
        /// Raise event on excecution cancel.
        /// </summary>
        public void OnTaskRunnerCancel(bool canAllowCancel)
        {
            // No argument object is built; the flag goes straight to the cancel handlers.
            m_TaskRunnerCancelEventHandler(this, canAllowCancel);
        }

        /// <summary>
        /// Raise event on task manager refresh.
        /// </summary>
        public void OnTaskManagerStatus(String actionName, String sourceText, String destinationText, int percentageCompleted,
             int overallPercentageCompleted, ulong totalItemsToProcess, ulong totalItemsProcessed,
            ulong totalFileExported, ulong totalFolderExported, ulong totalSize)
        {
            // Sends the task manager form of the shared argument type to TaskManagerStatus
            // subscribers only.
            m_TaskManagerStatusUpdate(this, new TaskRunnerStatusUpdateEventArgs(actionName, sourceText, destinationText, percentageCompleted,
                    overallPercentageCompleted, totalItemsToProcess, totalItemsProcessed, totalFileExported, totalFolderExported, totalSize));
        }

        /// <summary>
        /// Raise event on taskrunner mark quee enabled.
        /// </summary>
        public void OnTaskRunnerMarquee(bool marquee)
        {
            // Passes the flag directly to marquee handlers, with no argument object.
            m_TaskRunnerMarqueeEventHandler(this, marquee);
        }

        /// <summary>
        /// Raise event on taskrunner application exit.
        /// </summary>
        public void OnApplicationExit(bool canExit)
        {
            // Passes the flag directly to exit handlers, with no argument object.
            m_TaskRunnerExitEventHandler(this, canExit);
        }

        /// <summary>
        /// Raise event on taskrunner history update.
        /// </summary>
        public void OnUpdatingTaskHistory(string remarks, string dataAvailableSince)
        {
            // Hands both strings to history handlers as separate arguments rather than wrapping
            // them.
            m_TaskHistoryUpdate(this, remarks, dataAvailableSince);
        }

        /// <summary>
        /// Raise event on scheduled user conncetion.
        /// </summary>
        public void OnTaskRunnerScheduledUserConnection(string sourceDomainUserName, string remarks)
        {
            // Wraps the user name and remarks in a new argument object for each call.
            m_TaskRunnerScheduledUserConnectionEventHandler(this,
                new TaskRunnerScheduledUserConnectionEventArgs(sourceDomainUserName, remarks));
        }

        /// <summary>
        /// Raise event when Send Transfersize details to taskmanager enable.
        /// </summary>
        public void OnTaskRunnerTransferSize(int jobId, long size)
        {
            // Argument order follows the constructor: job id first, then size.
            m_transfersizeeventhandler(this, new TaskRunnerTransferSizeEventArgs(jobId, size));
        }

        public void OnAgentLoad(bool isAgentLoad, ProvisionAgent provisionAgent)
        {
            // provisionAgent may be null; handlers then get null from both Agent and
            // reportedAgent.
            m_AgentLoadEventHanlder(this, new AgentLoadEventArgs(isAgentLoad, provisionAgent));
        }

        public void OnIISSettingsLoad(bool isAgentLoad)
        {
            // The parameter named isAgentLoad becomes IsSettingsLoad on the argument.
            m_IISSettingsEventHandler(this, new IISSettingsEventArgs(isAgentLoad));
        }

    }

    /// <summary>
    /// Unlike the other argument classes here, its constructor is public, so code outside this
    /// assembly can create one.
    /// </summary>
    public class ShowDataUpdateEventArgs : EventArgs
    {
        private bool m_showData;
        private String m_reportName;
        private String m_url;

        /// <summary>
        /// Initialize the ShowDataUpdateEventArgs class.
        /// </summary>
        /// <param name="showData">Specify true if you need to show report otherwise provide false.</param>
        /// <param name="reportName">Specify reportname.</param>
        /// <param name="url">Specify target url.</param>
        public ShowDataUpdateEventArgs(bool showData, string reportName, string url)
        {
            m_showData = showData;
            m_reportName = reportName;
            m_url = url;
        }

        /// <summary>
        /// Gets the reportname.
        /// </summary>
        public string ReportName
        {
            get
            {
                return m_reportName;
            }
        }

        /// <summary>
        /// Gets the url.
        /// </summary>
        public string URL
        {
            get
            {
                return m_url;
            }
        }

        /// <summary>
        /// Gets a flag to indicate whether show data or not.
        /// </summary>
        public bool ShowData
        {
            get
            {
                return m_showData;
            }
        }

    }

}
