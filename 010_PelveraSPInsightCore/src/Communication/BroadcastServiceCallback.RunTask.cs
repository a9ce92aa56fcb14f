/*
 * Handles one incoming XML message by switching on its scope string. Depending on the scope, it
 * stores collected farm and content data, pushes progress to the UI event source, updates job
 * rows, saves provisioning snapshots, or reacts to audit, IIS and report notifications. Each case
 * reads values from the XPathDocument through XPathDocumentExtension.GetValue or SelectSingleNode.
 * Many database writes open a fresh SharePointContext from this.dbc's connection string while
 * holding the shared LockObject, so concurrent callbacks take turns saving. Errors are mostly
 * caught inside each case and written through ErrorLog.ActiveErrorLogWriter, with a method-wide
 * catch for the rest. Provision and REProvision signal ProvisionEvent from a finally block, and
 * Completed can end the application.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.Xml;
using System.Xml.XPath;
using Pelvera.SPInsight.Common;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Core.Communication
{
    public partial class BroadcastServiceCallback : IBroadcastServiceCallback, IDisposable
    {
        /// <summary>
        /// The scope argument picks the branch. The document is the parsed message. The stream is
        /// read again only by Provision and REProvision, to keep a copy on disk. The jobId
        /// parameter is used only when removing the running-task entry in Completed; every other
        /// case reads its job id from the message itself. The only awaits are in Completed, so
        /// every other case runs synchronously before the returned task completes. Any exception
        /// not handled inside a case is caught by the outer catch, so the returned task does not
        /// fault for that reason.
        /// </summary>
        public async Task RunTask(string scope, int jobId, XPathDocument document, System.IO.Stream mainStream)
        {
            // A single navigator is shared by most cases. Some cases create another navigator over
            // the same document. Both read the same data, because an XPathDocument is read-only
            // and its navigators move independently.
            XPathNavigator docNavigator = document.CreateNavigator();
            try
            {
                // A null scope skips the switch, so the message is ignored without a log entry. An
                // unrecognised scope reaches the default branch and is ignored the same way.
                if (scope != null)
                {
                    switch (scope)
                    {
                        // ON Sending Heart beat Message
                        case "Heartbeat":
                            {
                                // Heartbeat messages are only logged and are never stored in the
                                // database. Each heartbeat produces one log record carrying the
                                // client count, the health-on value and the memory value.
                                try
                                {
                                    XPathNavigator navigator = document.CreateNavigator();
                                    // A log writer is created before the path is assigned, so
                                    // ActiveErrorLogWriter is set when WriteToLog runs in this
                                    // case.
                                    ErrorLog.CreateErrorLogWriter(default(LogFileType));
                                    string LogPath = TaskManagerBase.LogFolderPath;
                                    string HealthIndex = XPathDocumentExtension.GetValue(navigator, "//HealthIndex");
                                    string HealthOn = XPathDocumentExtension.GetValue(navigator, "//HealthOn");
                                    string Memory = XPathDocumentExtension.GetValue(navigator, "//Memory");
                                    // The folder is set on the shared ActiveErrorLogWriter object
                                    // rather than on a local writer. That is the same object every
                                    // other case in this method logs through. Example: if
                                    // LogFolderPath is "Logs", records go under "Logs/HeartBeat".
                                    ErrorLog.ActiveErrorLogWriter.ErrorLogPath = LogPath + "/HeartBeat";
                                    // A fresh Guid is the first argument, so every heartbeat
                                    // record gets a distinct key. Each value is prefixed with a
                                    // label; for example, HealthIndex "3" is written as "Client
                                    // Count:3".
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog(Guid.NewGuid().ToString(), "Heart Beat Status", "Client Count:" + HealthIndex, "Health On:" + HealthOn, "Memory:" + Memory);
                                    break;
                                }
                                catch (Exception ex)
                                {
                                    // If the failure happens before the writer is created, this
                                    // call uses whatever writer ActiveErrorLogWriter already held.
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "runtask", "Heart Beat Status", ex.Message);
                                    break;
                                }
                            }

                        // ADD Farm Information to Database
                        case "Farm":
                            {
                                try
                                {
                                    // dataCollector returns the Farm entity that this case adds
                                    // and saves. It builds the entity before the lock is taken, so
                                    // parsing the message is not serialised; only the insert is.
                                    Farm farm = dataCollector.AddFarmtoDataBase(document);
                                    // With Monitor.Enter(object, ref bool), lockTaken becomes true
                                    // only once the lock is actually held. The finally block
                                    // checks lockTaken, so Monitor.Exit is never called for a lock
                                    // that was not acquired. The same pattern guards every locked
                                    // database section below.
                                    bool lockTaken = false;
                                    try
                                    {
                                        // LockObject is a static field shared by all instances of
                                        // this callback, so inserts from concurrent messages
                                        // happen one at a time.
                                        Monitor.Enter(LockObject, ref lockTaken);
                                        try
                                        {
                                            // Each message uses its own short-lived context. The
                                            // using block disposes it after SaveChanges, so no
                                            // tracked entities carry over between messages.
                                            SharePointContext ctx = new SharePointContext(this.dbc.GetConnectionString());
                                            using (ctx)
                                            {
                                                ctx.Farms.Add(farm);
                                                ctx.SaveChanges();
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            // This inner catch handles database failures, which
                                            // are logged while the lock is still held. The outer
                                            // catch therefore sees only failures from building the
                                            // entity or from acquiring the lock.
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "runtask", "Farm", ex.Message);
                                        }
                                    }
                                    finally
                                    {
                                        // The lock is released before the break, whether or not
                                        // the save succeeded.
                                        if (lockTaken) Monitor.Exit(LockObject);
                                    }
                                    break;
                                }
                                catch (Exception ex)
                                {
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "runtask", "Farm", ex.Message);
                                    break;
                                }
                            }

                        // ADD WebApplication Information to Database
                        case "WebApplication":
                            {
                                try
                                {
                                    // Same flow as the Farm case. The entity comes from
                                    // AddWebApplicationtoDataBase and is added to the
                                    // WebApplications set under the shared lock.
                                    Models.DataModels.WebApplication webApplication = dataCollector.AddWebApplicationtoDataBase(document);
                                    bool lockTaken = false;
                                    try
                                    {
                                        Monitor.Enter(LockObject, ref lockTaken);
                                        try
                                        {
                                            SharePointContext ctx = new SharePointContext(this.dbc.GetConnectionString());
                                            using (ctx)
                                            {
                                                ctx.WebApplications.Add(webApplication);
                                                ctx.SaveChanges();
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            // The database-level catch here logs with
                                            // "DatabaseOperation" as the first argument. The outer
                                            // catch uses "BroadcastServiceCallback", so the log
                                            // shows which stage failed.
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("DatabaseOperation", "WebApplication ", ex.Message);
                                        }
                                    }
                                    finally
                                    {
                                        if (lockTaken) Monitor.Exit(LockObject);
                                    }
                                    break;
                                }
                                catch (Exception ex)
                                {
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "runtask", "WebApplication", ex.Message);
                                    break;
                                }
                            }

                        // ADD SiteCollection Information to Database
                        case "SiteCollection":
                            {
                                try
                                {
                                    // Same flow as the Farm case, for a single site collection
                                    // entity inserted into SiteCollections.
                                    Models.DataModels.SiteCollection siteCollection = dataCollector.AddSiteCollectiontoDataBase(document);
                                    bool lockTaken = false;
                                    try
                                    {
                                        Monitor.Enter(LockObject, ref lockTaken);
                                        try
                                        {
                                            SharePointContext ctx = new SharePointContext(this.dbc.GetConnectionString());
                                            using (ctx)
                                            {
                                                ctx.SiteCollections.Add(siteCollection);
                                                ctx.SaveChanges();
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            // As with WebApplication, database failures are tagged
                                            // "DatabaseOperation" and parsing failures are tagged
                                            // by the outer catch.
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("DatabaseOperation", "SiteCollection ", ex.Message);
                                        }
                                    }
                                    finally
                                    {
                                        if (lockTaken) Monitor.Exit(LockObject);
                                    }
                                    break;
                                }
                                catch (Exception ex)
                                {
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "runtask", "SiteCollection", ex.Message);
                                    break;
                                }
                            }

                        //  ADD Web Information to Database
                        case "Web":
                            {
                                try
                                {
                                    // Same flow as the Farm case, for a single Web entity inserted
                                    // into Webs.
                                    Models.DataModels.Web web = dataCollector.AddWebtoDataBase(document);
                                    bool lockTaken = false;
                                    try
                                    {
                                        Monitor.Enter(LockObject, ref lockTaken);
                                        try
                                        {
                                            SharePointContext ctx = new SharePointContext(this.dbc.GetConnectionString());
                                            using (ctx)
                                            {
                                                ctx.Webs.Add(web);
                                                ctx.SaveChanges();
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("DatabaseOperation", "Web ", ex.Message);
                                        }
                                    }
                                    finally
                                    {
                                        if (lockTaken) Monitor.Exit(LockObject);
                                    }
                                    break;
                                }
                                catch (Exception ex)
                                {
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "runtask", "Web", ex.Message);
                                    break;
                                }
                            }

                        //  ADD List Information to Database
                        case "List":
                            {
                                try
                                {
                                    // Same flow as the Farm case, for a single List entity. In
                                    // this case the two catches swap their argument shapes
                                    // compared with the WebApplication and Web cases.
                                    Models.DataModels.List list = dataCollector.AddListtoDataBase(document);
                                    bool lockTaken = false;
                                    try
                                    {
                                        Monitor.Enter(LockObject, ref lockTaken);
                                        try
                                        {
                                            SharePointContext ctx = new SharePointContext(this.dbc.GetConnectionString());
                                            using (ctx)
                                            {
                                                ctx.Lists.Add(list);
                                                ctx.SaveChanges();
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "runtask", "List", ex.Message);
                                        }
                                    }
                                    finally
                                    {
                                        if (lockTaken) Monitor.Exit(LockObject);
                                    }
                                    break;
                                }
                                catch (Exception ex)
                                {
                                    // Only this outer catch, among the entity cases, also passes
                                    // the stack trace and inner exception to the log.
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("DatabaseOperation", "List ", ex.Message, ex.StackTrace, ex.InnerException);
                                    break;
                                }
                            }

                        // ADD ListItemMetadata Information to Database
                        case "ListItem":
                            {
                                try
                                {
                                    // The metadata rows are built before the lock. They are not
                                    // inserted directly; they are attached below to an existing
                                    // List row.
                                    List<Pelvera.SPInsight.Core.Models.DataModels.ListContentMetaData> listItemMetaDatas = dataCollector.AddListItemMetaData(document);
                                    bool lockTaken = false;
                                    try
                                    {
                                        Monitor.Enter(LockObject, ref lockTaken);
                                        try
                                        {
                                            Pelvera.SPInsight.Core.Models.DataModels.List ctxList = null;
                                            // The job id and ListId come from the ListItemMetaData
                                            // element of the message, not from the jobId
                                            // parameter. Non-numeric job id text makes
                                            // Convert.ToInt32 throw, and the inner catch logs it.
                                            int jobid = Convert.ToInt32(XPathDocumentExtension.GetValue(docNavigator, "//ListItemMetaData/jobId"));
                                            string listId = Convert.ToString(XPathDocumentExtension.GetValue(docNavigator, "//ListItemMetaData/ListId"));
                                            SharePointContext ctx = new SharePointContext(this.dbc.GetConnectionString());
                                            using (ctx)
                                            {
                                                // ToList loads every List row into memory before
                                                // filtering, so the lookup cost grows with the size
                                                // of the table. The match requires the same job and
                                                // the same ListId. Find returns the first match only.
                                                ctxList = (ctx.Lists.ToList()).Find(m => m.JobId == jobid && m.ListId == listId);
                                                // When no List row matches the job and ListId, the
                                                // metadata is discarded without a log entry.
                                                if (ctxList != null)
                                                {
                                                    // Adding the rows to the tracked list's collection
                                                    // is what links them. SaveChanges then inserts them
                                                    // as children of that List row.
                                                    ctxList.ListItemMetaDatas.AddRange(listItemMetaDatas);
                                                    ctx.SaveChanges();
                                                }
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "runtask", "ListItem", ex.Message);
                                        }
                                    }
                                    finally
                                    {
                                        if (lockTaken) Monitor.Exit(LockObject);
                                    }
                                    break;
                                }
                                catch (Exception ex)
                                {
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "runtask", "ListItem", ex.Message);
                                    break;
                                }
                            }

                        // ReportStatus pushes live progress to the UI only for the six job types
                        // tested below. Other job types, and messages whose job id matches no job
                        // row, change nothing.
                        case "ReportStatus":
                            {
                                try
                                {
                                    Models.DataModels.Job job = null;
                                    // Job lookups in this and later cases compare against
                                    // uniqueId, the job's numeric key, read from the //JobId
                                    // element.
                                    int jobId1 = Convert.ToInt32(XPathDocumentExtension.GetValue(docNavigator, "//JobId"));
                                    string status = string.Empty;
                                    bool lockTaken = false;
                                    try
                                    {
                                        Monitor.Enter(LockObject, ref lockTaken);
                                        // There is no inner catch here. A database failure leaves
                                        // through the finally block, which releases the lock, and
                                        // is then logged by the outer catch under "ReportStatus".
                                        SharePointContext ctx = new SharePointContext(this.dbc.GetConnectionString());
                                        using (ctx)
                                        {
                                            // When no job matches, status stays empty, no type
                                            // test below succeeds, and nothing is sent to the UI.
                                            job = (ctx.Jobs.ToList()).Find(m => m.uniqueId == jobId1);
                                            if (job != null)
                                            {
                                                status = job.JobType;
                                            }
                                            // Job types are compared as exact, case-sensitive
                                            // strings.
                                            if (status == "T106" || status == "T107" || status == "T108" || status == "T109" || status == "T110" || status == "T111")
                                            {
                                                // Show current running job
                                                int id = Convert.ToInt32(XPathDocumentExtension.GetValue(docNavigator, "//JobId"));
                                                // id is read from the same //JobId element as
                                                // jobId1, so both hold the same number.
                                                var webTitle = XPathDocumentExtension.GetValue(docNavigator, "//WebTitle");
                                                var ListName = XPathDocumentExtension.GetValue(docNavigator, "//ListName");
                                                var ListItemName = XPathDocumentExtension.GetValue(docNavigator, "//ListItemName");
                                                // Counts are converted with Convert.ToInt32. A
                                                // non-numeric or out-of-range count throws, and the
                                                // outer catch logs it, so no partial update reaches
                                                // the UI.
                                                var totalSites = Convert.ToInt32(XPathDocumentExtension.GetValue(docNavigator, "//TotalSiteCount"));
                                                var totalLists = Convert.ToInt32(XPathDocumentExtension.GetValue(docNavigator, "//TotalListCount"));
                                                var sitesProcessed = Convert.ToInt32(XPathDocumentExtension.GetValue(docNavigator, "//ProcessedSiteCount"));
                                                var listProcessed = Convert.ToInt32(XPathDocumentExtension.GetValue(docNavigator, "//ProcessedListCount"));
                                                // Argument order is site total then sites processed,
                                                // list total then lists processed, then the job id.
                                                // This differs from the order in which the values
                                                // are read above.
                                                MainContext.TaskRunnerEventSource.OnTaskRunnerStatusUpdate(webTitle, ListName, ListItemName, totalSites, sitesProcessed, totalLists, listProcessed, id);
                                            }
                                        }
                                    }
                                    finally
                                    {
                                        if (lockTaken) Monitor.Exit(LockObject);
                                    }
                                    break;
                                }
                                catch (Exception ex)
                                {
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "runtask", "ReportStatus", ex.Message);
                                    break;
                                }
                            }

                        // CalculateCountStatus
                        case "CalculateCountStatus":
                            {
                                // Unlike the neighbouring cases, CalculateCountStatus has no catch
                                // of its own. A conversion or lookup failure first releases the
                                // lock through the finally block, then reaches the method-wide
                                // catch and is logged under "runTask".
                                Models.DataModels.Job job = null;
                                int jobId1 = Convert.ToInt32(XPathDocumentExtension.GetValue(docNavigator, "//JobId"));
                                string status = string.Empty;
                                bool lockTaken = false;
                                try
                                {
                                    Monitor.Enter(LockObject, ref lockTaken);
                                    SharePointContext ctx = new SharePointContext(this.dbc.GetConnectionString());
                                    using (ctx)
                                    {
                                        string actionText = string.Empty;
                                        job = (ctx.Jobs.ToList()).Find(m => m.uniqueId == jobId1);
                                        if (job != null)
                                        {
                                            status = job.JobType;
                                        }
                                        // Only "T101" uses the overload without the source flag.
                                        // Every other job type, including the empty status left
                                        // when no job row is found, takes the else branch.
                                        if (status == "T101")
                                        {
                                            int id = Convert.ToInt32(XPathDocumentExtension.GetValue(docNavigator, "//JobId"));
                                            var TotalSite = XPathDocumentExtension.GetValue(docNavigator, "//SiteCount");
                                            var TotalList = XPathDocumentExtension.GetValue(docNavigator, "//ListCount");
                                            var TotalListItem = XPathDocumentExtension.GetValue(docNavigator, "//ListItemCount");
                                            var WebTitle = XPathDocumentExtension.GetValue(docNavigator, "//WebTitle");
                                            var listName = XPathDocumentExtension.GetValue(docNavigator, "//ListName");
                                            // The action text names the list when one is given.
                                            // Example: ListName "Docs" and WebTitle "Team" give
                                            // "Retrieving details for the list Docs in the web
                                            // Team". An empty ListName gives "Retrieving details
                                            // for the site Team".
                                            if (listName != "")
                                            {
                                                actionText = "Retrieving details for the list " + listName + " in the web " + WebTitle;
                                            }
                                            else
                                            {
                                                actionText = "Retrieving details for the site " + WebTitle;
                                            }
                                            // Only the totals come from the message. The processed
                                            // and remaining counts and the progress value are
                                            // passed as 0, and the time is the local clock
                                            // formatted in the current culture. Convert.ToUInt32
                                            // throws for negative or non-numeric text.
                                            MainContext.TaskRunnerEventSource.OnTaskRunnerStatusUpdate(
                                                job.URL, actionText, Convert.ToUInt32(TotalSite), 0, 0, Convert.ToUInt32(TotalList), 0, 0, Convert.ToUInt32(TotalListItem), 0, 0, DateTime.Now.ToString(), Convert.ToInt32(0), id);
                                        }
                                        else
                                        {
                                            int id = Convert.ToInt32(XPathDocumentExtension.GetValue(docNavigator, "//JobId"));
                                            var isSource = XPathDocumentExtension.GetValue(docNavigator, "//IsSource");
                                            var TotalSite = XPathDocumentExtension.GetValue(docNavigator, "//SiteCount");
                                            var TotalList = XPathDocumentExtension.GetValue(docNavigator, "//ListCount");
                                            var TotalListItem = XPathDocumentExtension.GetValue(docNavigator, "//ListItemCount");
                                            var WebTitle = XPathDocumentExtension.GetValue(docNavigator, "//WebTitle");
                                            var listName = XPathDocumentExtension.GetValue(docNavigator, "//ListName");
                                            if (listName != "")
                                            {
                                                actionText = "Retrieving details for the list " + listName + " in the web " + WebTitle;
                                            }
                                            else
                                            {
                                                actionText = "Retrieving details for the site " + WebTitle;
                                            }
                                            // Convert.ToBoolean accepts "true" or "false" in any
                                            // letter case. A null string gives false, and any
                                            // other text throws.
                                            MainContext.TaskRunnerEventSource.OnTaskRunnerStatusUpdate(Convert.ToBoolean(isSource), job.URL,
                                                actionText, Convert.ToUInt32(TotalSite), 0, 0, Convert.ToUInt32(TotalList), 0, 0, Convert.ToUInt32(TotalListItem), 0, 0, DateTime.Now.ToString(), Convert.ToInt32(0), id);
                                        }
                                    }
                                }
                                finally
                                {
                                    if (lockTaken) Monitor.Exit(LockObject);
                                }
                                break;
                            }

                        case "IISSettingsAutoConfig":
                            {
                                // If the first call returns null, a second call with true is made.
                                // The later code requires a non-null instance, because it reads
                                // iisSettings.IISLogList directly.
                                IISSettings iisSettings = IISSettings.CreateInstance(false);
                                if (iisSettings == null)
                                {
                                    iisSettings = IISSettings.CreateInstance(true);
                                }
                                // Every IISInfo element in the message becomes one candidate
                                // entry, and the entries are merged into the stored list.
                                XPathNodeIterator iteratorIISInfo = docNavigator.Select("//IISInfo");
                                foreach (XPathNavigator item in iteratorIISInfo)
                                {
                                    IISSettings.IISSettingsClass info = new IISSettings.IISSettingsClass();
                                    // The AgentName, FrontEndName and Location children are
                                    // required. A missing child makes SelectSingleNode return
                                    // null, and reading Value then throws. Nothing catches this
                                    // inside the case, so the settings are neither saved nor
                                    // announced.
                                    info.AgentName = item.SelectSingleNode("AgentName").Value;
                                    info.FrontEndServer = item.SelectSingleNode("FrontEndName").Value;
                                    info.IISPath = item.SelectSingleNode("Location").Value;
                                    // An entry counts as a duplicate only when all three strings
                                    // match exactly, with case sensitivity. Example: the same
                                    // agent and server with the path "C:\Logs" versus "c:\logs"
                                    // are stored as two entries.
                                    IISSettings.IISSettingsClass existing = iisSettings.IISLogList.Where(m => m.AgentName == info.AgentName && m.FrontEndServer == info.FrontEndServer && m.IISPath == info.IISPath).FirstOrDefault();
                                    if (existing == null)
                                    {
                                        iisSettings.IISLogList.Add(info);
                                    }
                                }
                                // Settings are saved once, after all entries are merged, and only
                                // then is the UI notified with true.
                                iisSettings.Save();
                                MainContext.TaskRunnerEventSource.OnIISSettingsLoad(true);
                                break;
                            }

                        //Run Task Data Update
                        case "Status":
                            {
                                // Status carries periodic progress for a running job. It forwards
                                // the counts to the UI and then stamps the job row as running.
                                try
                                {
                                    Models.DataModels.Job job = null;
                                    int jobId1 = Convert.ToInt32(XPathDocumentExtension.GetValue(docNavigator, "//JobId"));
                                    string status = string.Empty;
                                    bool lockTaken = false;
                                    try
                                    {
                                        Monitor.Enter(LockObject, ref lockTaken);
                                        SharePointContext ctx = new SharePointContext(this.dbc.GetConnectionString());
                                        using (ctx)
                                        {
                                            // As in ReportStatus, a missing job leaves status
                                            // empty. That sends control into the else branch
                                            // below.
                                            job = (ctx.Jobs.ToList()).Find(m => m.uniqueId == jobId1);
                                            if (job != null)
                                            {
                                                status = job.JobType;
                                            }
                                            // "T101" uses the overload without the source flag.
                                            // Every other type also passes IsSource as its first
                                            // argument.
                                            if (status == "T101")
                                            {
                                                try
                                                {
                                                    int id = Convert.ToInt32(XPathDocumentExtension.GetValue(docNavigator, "//JobId"));
                                                    var siteUrl = XPathDocumentExtension.GetValue(docNavigator, "//SiteUrl");
                                                    var siteStatus = XPathDocumentExtension.GetValue(docNavigator, "//SiteStatus");
                                                    var websToProcess = XPathDocumentExtension.GetValue(docNavigator, "//WebsToProcess");
                                                    var websProcessed = XPathDocumentExtension.GetValue(docNavigator, "//WebsProcessed");
                                                    var websRemaining = XPathDocumentExtension.GetValue(docNavigator, "//WebsRemaining");
                                                    var listsToProcess = XPathDocumentExtension.GetValue(docNavigator, "//ListsToProcess");
                                                    var listsProcessed = XPathDocumentExtension.GetValue(docNavigator, "//ListsProcessed");
                                                    var listsRemaining = XPathDocumentExtension.GetValue(docNavigator, "//ListsRemaining");
                                                    var listItemsToProcess = XPathDocumentExtension.GetValue(docNavigator, "//ListItemsToProcess");
                                                    var listItemsProcessed = XPathDocumentExtension.GetValue(docNavigator, "//ListItemsProcessed");
                                                    var listItemsRemaining = XPathDocumentExtension.GetValue(docNavigator, "//ListItemsRemaining");
                                                    var startTime = XPathDocumentExtension.GetValue(docNavigator, "//StartTime");
                                                    var progressvalue = XPathDocumentExtension.GetValue(docNavigator, "//ProgressValue");
                                                    // All web, list and list item counts go through
                                                    // Convert.ToUInt32, and the progress value through
                                                    // Convert.ToInt32. Any bad value throws before the
                                                    // event is raised, so the UI receives either the
                                                    // whole update or none of it.
                                                    MainContext.TaskRunnerEventSource.OnTaskRunnerStatusUpdate(siteUrl, siteStatus, Convert.ToUInt32(websToProcess), Convert.ToUInt32(websProcessed), Convert.ToUInt32(websRemaining), Convert.ToUInt32(listsToProcess), Convert.ToUInt32(listsProcessed), Convert.ToUInt32(listsRemaining), Convert.ToUInt32(listItemsToProcess), Convert.ToUInt32(listItemsProcessed), Convert.ToUInt32(listItemsRemaining), startTime, Convert.ToInt32(progressvalue), id);
                                                }
                                                catch (Exception ex)
                                                {
                                                    // This catch keeps a bad progress payload from
                                                    // stopping the job row update that follows.
                                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "runtask", "Status(T101)", ex.Message);
                                                }
                                            }
                                            else
                                            {
                                                try
                                                {
                                                    int id = Convert.ToInt32(XPathDocumentExtension.GetValue(docNavigator, "//JobId"));
                                                    var isSource = XPathDocumentExtension.GetValue(docNavigator, "//IsSource");
                                                    var siteUrl = XPathDocumentExtension.GetValue(docNavigator, "//SiteUrl");
                                                    var siteStatus = XPathDocumentExtension.GetValue(docNavigator, "//SiteStatus");
                                                    var websToProcess = XPathDocumentExtension.GetValue(docNavigator, "//WebsToProcess");
                                                    var websProcessed = XPathDocumentExtension.GetValue(docNavigator, "//WebsProcessed");
                                                    var websRemaining = XPathDocumentExtension.GetValue(docNavigator, "//WebsRemaining");
                                                    var listsToProcess = XPathDocumentExtension.GetValue(docNavigator, "//ListsToProcess");
                                                    var listsProcessed = XPathDocumentExtension.GetValue(docNavigator, "//ListsProcessed");
                                                    var listsRemaining = XPathDocumentExtension.GetValue(docNavigator, "//ListsRemaining");
                                                    var listItemsToProcess = XPathDocumentExtension.GetValue(docNavigator, "//ListItemsToProcess");
                                                    var listItemsProcessed = XPathDocumentExtension.GetValue(docNavigator, "//ListItemsProcessed");
                                                    var listItemsRemaining = XPathDocumentExtension.GetValue(docNavigator, "//ListItemsRemaining");
                                                    var startTime = XPathDocumentExtension.GetValue(docNavigator, "//StartTime");
                                                    var progressvalue = XPathDocumentExtension.GetValue(docNavigator, "//ProgressValue");
                                                    MainContext.TaskRunnerEventSource.OnTaskRunnerStatusUpdate(Convert.ToBoolean(isSource), siteUrl, siteStatus, Convert.ToUInt32(websToProcess), Convert.ToUInt32(websProcessed), Convert.ToUInt32(websRemaining), Convert.ToUInt32(listsToProcess), Convert.ToUInt32(listsProcessed), Convert.ToUInt32(listsRemaining), Convert.ToUInt32(listItemsToProcess), Convert.ToUInt32(listItemsProcessed), Convert.ToUInt32(listItemsRemaining), startTime, Convert.ToInt32(progressvalue), id);
                                                }
                                                catch (Exception ex)
                                                {
                                                    // Failures from every non-T101 job type are logged
                                                    // with the label "Status(T301)".
                                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "runtask", "Status(T301)", ex.Message);
                                                }
                                            }
                                            // JobStatus and JobEnded are rewritten on every
                                            // progress message. While a job runs, JobEnded
                                            // therefore holds the time of the latest update. The
                                            // Completed case overwrites both values at the end.
                                            job.JobStatus = "Currently running..";
                                            job.JobEnded = DateTime.Now;
                                            // The save happens while LockObject is still held, so
                                            // it cannot interleave with the locked inserts in the
                                            // other cases.
                                            ctx.SaveChanges();
                                        }
                                    }
                                    finally
                                    {
                                        if (lockTaken) Monitor.Exit(LockObject);
                                    }
                                    break;
                                }
                                catch (Exception ex)
                                {
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "Status updation", ex.Message, ex.StackTrace, ex.InnerException);
                                    break;
                                }
                            }

                        // Run Task completed 
                        case "Completed":
                            {
                                // Completed closes a job. It marks the database row, optionally
                                // refreshes visited dates, removes the running-task entry, and
                                // sets the final status enum. It then either exits the application
                                // or waits until every snapshot job has finished.
                                try
                                {
                                    string reportName = string.Empty;
                                    Models.DataModels.Job job = null;
                                    // Unlike the jobId parameter, id is the job key carried in
                                    // this message. It is used for every database lookup in this
                                    // case.
                                    int id = Convert.ToInt32(XPathDocumentExtension.GetValue(docNavigator, "//JobId"));
                                    string taskType = "";
                                    string taskName = "";
                                    // scheduleInfo starts as an empty ScheduleDetails. It is
                                    // replaced only if live compare settings are found in the
                                    // snapshot branch below.
                                    ScheduleDetails scheduleInfo = new ScheduleDetails();
                                    LiveCompareSettings _liveCompareSettings = null;

                                    bool lockTaken = false;
                                    try
                                    {
                                        Monitor.Enter(LockObject, ref lockTaken);
                                        SharePointContext ctx = new SharePointContext(this.dbc.GetConnectionString());
                                        using (ctx)
                                        {
                                            // Find returns the first job whose uniqueId equals id.
                                            // The fields are then copied out for use after the
                                            // lock is released.
                                            job = (ctx.Jobs.ToList()).Find(m => m.uniqueId == id);
                                            job.JobStatus = "Completed";
                                            job.JobEnded = DateTime.Now;
                                            taskType = job.JobType;
                                            reportName = job.JobName;
                                            taskName = job.TaskName;
                                            // "Completed" and the end time are committed before
                                            // any of the later steps, so a failure further on does
                                            // not undo them.
                                            ctx.SaveChanges();
                                        }
                                    }
                                    finally
                                    {
                                        if (lockTaken) Monitor.Exit(LockObject);
                                    }

                                    // The ReportName element is a fallback that is used only when
                                    // the job's JobName is exactly the empty string and the
                                    // element exists.
                                    if (reportName == "")
                                        if (docNavigator.SelectSingleNode("//ReportName") != null)
                                            reportName = XPathDocumentExtension.GetValue(docNavigator, "//ReportName");

                                    // Visited-date refresh applies only to these four report
                                    // names, and only when the message includes ShowVisitedDate
                                    // with a true value.
                                    if (reportName == "Inactive Users" || reportName == "Stale Documents" || reportName == "Stale Lists" || reportName == "Stale Sites")
                                    {
                                        bool _ShowVisitedDate = false;
                                        if (docNavigator.SelectSingleNode("//ShowVisitedDate") != null)
                                            _ShowVisitedDate = Convert.ToBoolean(XPathDocumentExtension.GetValue(docNavigator, "//ShowVisitedDate"));

                                        if (_ShowVisitedDate)
                                        {
                                            // All four branches make the same call. For any of the
                                            // four report names, GetUpdatedVisitedDate runs once
                                            // with the job id, the report name and two empty
                                            // strings.
                                            if (reportName == "Inactive Users")
                                            {
                                                this.GetUpdatedVisitedDate(id, reportName, "", "");
                                            }
                                            else if (reportName == "Stale Documents")
                                            {
                                                this.GetUpdatedVisitedDate(id, reportName, "", "");
                                            }
                                            else if (reportName == "Stale Lists")
                                            {
                                                this.GetUpdatedVisitedDate(id, reportName, "", "");
                                            }
                                            else if (reportName == "Stale Sites")
                                            {
                                                this.GetUpdatedVisitedDate(id, reportName, "", "");
                                            }
                                        }
                                    }

                                    // availableDate stays empty unless the message carries an
                                    // AvailableDate element. It is forwarded to the task history
                                    // update only in the single-job path below.
                                    string availableDate = "";
                                    if (docNavigator.SelectSingleNode("//AvailableDate") != null)
                                        availableDate = XPathDocumentExtension.GetValue(docNavigator, "//AvailableDate");
                                    try
                                    {
                                        // An entry is removed when its taskType equals the job's
                                        // type and its jobId equals the jobId parameter of
                                        // RunTask, not the id read from the message.
                                        var inProgressInstance = RunningTasksDetails.CreateInstance(false);
                                        foreach (var item in inProgressInstance.TasksDetailsList)
                                        {
                                            if (item.taskType == taskType && item.jobId == jobId)
                                            {
                                                // The break follows the Remove immediately, so the
                                                // enumerator is never advanced over the modified
                                                // list. Only the first matching entry is removed,
                                                // and the list is saved right after.
                                                inProgressInstance.TasksDetailsList.Remove(item);
                                                inProgressInstance.Save();
                                                break;
                                            }
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        // Failures while updating the running-task list are logged
                                        // and do not stop the status change below.
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "runtask", "Completed", ex.Message);
                                    }
                                    try
                                    {
                                        //Change Status
                                        using (SharePointContext ctx = new SharePointContext(this.dbc.GetConnectionString()))
                                        {
                                            // The new Job created here is replaced at once by the
                                            // lookup result. The update runs in its own context
                                            // and does not take LockObject.
                                            Models.DataModels.Job jb = new Models.DataModels.Job();
                                            jb = (ctx.Jobs.ToList()).Find(m => m.uniqueId == id);
                                            // Status is a separate field from the JobStatus text
                                            // set earlier in this case. This second save sets the
                                            // enum value.
                                            jb.Status = TaskStatus.Completed;
                                            ctx.SaveChanges();
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "runtask", "Job Status Changes", ex.Message);
                                    }
                                    // These job types finish alone. The task history is updated
                                    // with the available date, and then the application exits
                                    // without waiting for other jobs.
                                    if (taskType == "T101" || taskType == "T106" || taskType == "T107" || taskType == "T108" || taskType == "T109" || taskType == "T110" || taskType == "T111")
                                    {
                                        MainContext.TaskRunnerEventSource.OnUpdatingTaskHistory("Completed", availableDate);
                                        // Application.Exit is called twice. The first call runs on
                                        // a thread-pool thread through Task.Run and is awaited.
                                        // The second runs after the await, on whatever context the
                                        // continuation resumes on.
                                        await Task.Run(() => Application.Exit());
                                        Application.Exit();
                                    }
                                    else
                                    {
                                        // All other job types belong to a group of snapshot jobs
                                        // held in SnapshotContext. The application ends only after
                                        // every member of the group has reported completion.
                                        bool lockTaken1 = false;
                                        try
                                        {
                                            Monitor.Enter(BroadcastServiceCallback.LockObject, ref lockTaken1);
                                            // The snapshot entry whose JobID matches id is marked
                                            // complete while the lock is held, so two completions
                                            // arriving at the same time cannot both miss each
                                            // other's update.
                                            var snapshotDetails = BroadcastServiceCallback.SnapshotContext.SnapshotDetails.ToList().Find(m => m.JobID == id);
                                            snapshotDetails.IsCompleted = true;
                                            // allCompleted is a lazy query over a copy of the
                                            // list. It is counted only in the comparison below,
                                            // after the current entry has been marked.
                                            var allCompleted = BroadcastServiceCallback.SnapshotContext.SnapshotDetails.ToList().Where(item =>
                                            {
                                                return item.IsCompleted == true;
                                            });
                                            // Schedule details are taken from the live compare
                                            // settings when they can be loaded for this task.
                                            // Otherwise scheduleInfo keeps its empty default.
                                            _liveCompareSettings = LiveCompareSettings.CreateInstance(taskName, taskType);
                                            if (_liveCompareSettings != null)
                                                scheduleInfo = _liveCompareSettings.ScheduleInfo;
                                            // Example: three snapshot entries with two already
                                            // complete. Marking the third gives 3 == 3, so
                                            // CanContinue becomes true. This method sets the field
                                            // only to true and never resets it.
                                            if (BroadcastServiceCallback.SnapshotContext.SnapshotDetails.Count == allCompleted.Count())
                                                this.CanContinue = true;
                                        }
                                        finally
                                        {
                                            if (lockTaken1) Monitor.Exit(BroadcastServiceCallback.LockObject);
                                        }

                                        // CanContinue is read after the lock is released. Until
                                        // the last snapshot job arrives, this branch is skipped
                                        // and the application keeps running.
                                        if (this.CanContinue)
                                        {
                                            string tempJobId = "";
                                            TaskHistoryBase theBase = new TaskHistoryBase(taskName, taskType);
                                            string path = theBase.GetHistoryPath(taskName, taskType);

                                            // The history file is TaskHistory.xml inside the
                                            // folder that GetHistoryPath returns, under
                                            // TaskHistoryFolderPath.
                                            string _Path = TaskManagerBase.TaskHistoryFolderPath + "\\" + path + "\\TaskHistory.xml";

                                            XPathDocument doc = new XPathDocument(_Path);
                                            XPathNavigator navigator = doc.CreateNavigator();
                                            // The JobId attribute of the TaskHistory element is
                                            // required. If it is missing, Value is read from null,
                                            // the outer catch logs the exception, and the
                                            // application does not exit.
                                            tempJobId = navigator.SelectSingleNode("//TaskHistory/@JobId").Value;
                                            // The single-job path passes availableDate here; the
                                            // snapshot path passes null.
                                            MainContext.TaskRunnerEventSource.OnUpdatingTaskHistory("Completed", null);

                                            // A notification row is written only when the settings
                                            // exist, have schedule settings, and have scheduling
                                            // enabled.
                                            if (_liveCompareSettings != null && _liveCompareSettings.ScheduleSettings != null && _liveCompareSettings.ScheduleSettings.EnableSchedule)
                                            {
                                                using (SharePointContext ctx = new SharePointContext(this.dbc.GetConnectionString()))
                                                {
                                                    Models.DataModels.Job jb = (ctx.Jobs.ToList()).Find(m => m.uniqueId == id);
                                                    Models.DataModels.NotificationCenter center = new Models.DataModels.NotificationCenter();
                                                    center.ReportName = reportName;
                                                    center.ReportType = taskType;
                                                    // The report URL joins the first source URLs of the
                                                    // first two site entries with a comma. This needs at
                                                    // least two SiteDetails entries; with fewer,
                                                    // indexing throws and the outer catch logs it.
                                                    center.ReportUrl = _liveCompareSettings.SiteDetails[0].SourceSite.URL + "," + _liveCompareSettings.SiteDetails[1].SourceSite.URL;
                                                    center.ReportStatus = "Report Completed";
                                                    center.ReportAgentName = _liveCompareSettings.SiteDetails[0].SourceAgent.AgentName;
                                                    // The export path is the export folder and file name
                                                    // joined with a backslash.
                                                    center.exportPath = scheduleInfo.exportPath + "\\" + scheduleInfo.exportFileName;
                                                    center.PublishPath = scheduleInfo.publishPath;
                                                    center.NotificationType = "Report";
                                                    center.Description = this.GetReportType(taskType);
                                                    center.Remarks = "Report Successfully Compeleted without errors";
                                                    // The notification stores the job id taken from
                                                    // TaskHistory.xml, not the id from the message.
                                                    center.JobId = tempJobId;
                                                    center.StartTime = jb.JobStarted.ToString();
                                                    center.EndTime = jb.JobEnded.ToString();
                                                    // Both times must be set, because .Value on a null
                                                    // nullable DateTime throws.
                                                    TimeSpan t = jb.JobEnded.Value.Subtract(jb.JobStarted.Value);
                                                    // Only the hours, minutes and seconds parts are
                                                    // formatted, each padded to two digits. Example: 1 h
                                                    // 5 min 9 s gives "01:05:09". A 26-hour span gives
                                                    // "02:00:00", because t.Hours excludes whole days.
                                                    string elapsedTime = String.Format("{0:D2}:{1:D2}:{2:D2}", t.Hours, t.Minutes, t.Seconds);
                                                    center.ElapsedTime = elapsedTime;
                                                    ctx.NotificationCenters.Add(center);
                                                    ctx.SaveChanges();
                                                }
                                                MainContext.TaskRunnerEventSource.OnRefreshNotification();
                                            }
                                            // The application exits whether or not a notification
                                            // was written, using the same double Exit call as the
                                            // single-job path.
                                            await Task.Run(() => Application.Exit());
                                            Application.Exit();
                                        }
                                    }

                                    break;
                                }
                                catch (Exception ex)
                                {
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "runtask", "Completed", ex.Message);
                                    break;
                                }
                            }

                        //Provision
                        case "Provision":
                            {
                                // Provision stores a first snapshot of a farm. It saves the raw
                                // message to disk and then, if the agent's server is not yet
                                // known, inserts the farm, agent, web application and site
                                // collection rows in one save.
                                try
                                {
                                    try
                                    {
                                        // Files go into a ProvisionData folder under the user's
                                        // Documents folder, inside a subfolder named after the
                                        // product. CreateDirectory does nothing if the folder
                                        // already exists.
                                        string path = String.Format("{0}\\{1}\\ProvisionData", Environment.GetFolderPath(Environment.SpecialFolder.Personal), Application.ProductName);
                                        System.IO.Directory.CreateDirectory(path);
                                        // The file name is the scope followed by a timestamp. In
                                        // the format, "hh" is the 12-hour clock and "fff" is
                                        // milliseconds, so files written twelve hours apart within
                                        // the same millisecond of the minute would share a name.
                                        var saveFileName = path + "\\" + scope + DateTime.Now.ToString("ddMMyyyyhhmmssfff") + ".xml";
                                        System.IO.FileStream FS = System.IO.File.Create(saveFileName);
                                        using (System.IO.Stream S = new System.IO.MemoryStream())
                                        {
                                            // mainStream is rewound so the load reads the whole
                                            // message no matter where an earlier reader stopped.
                                            // This requires a seekable stream.
                                            mainStream.Position = 0;
                                            XmlDocument xmlDocument = new XmlDocument();
                                            xmlDocument.Load(mainStream);
                                            // The message is loaded and saved again through
                                            // XmlDocument, so the file holds re-serialised XML
                                            // rather than the original bytes.
                                            xmlDocument.Save(S);
                                            S.Position = 0;
                                            S.Seek(0, System.IO.SeekOrigin.Begin);
                                            // The memory stream is rewound before the copy so the
                                            // whole serialised document reaches the file. The file
                                            // is closed inside the using block.
                                            S.CopyTo(FS);
                                            FS.Close();
                                        }
                                        XPathNavigator navigator = document.CreateNavigator();

                                        // This case builds its connection string from a new
                                        // DBConnectionString instead of this.dbc, and does not
                                        // take LockObject.
                                        DBConnectionString db = new DBConnectionString();
                                        string dbConnectionstr = db.GetConnectionString();
                                        SharePointContext ctx = new SharePointContext(dbConnectionstr);
                                        using (ctx)
                                        {
                                            string serverName = string.Empty;
                                            Pelvera.SPInsight.Core.Models.DataModels.ProvisionFarm provision = new ProvisionFarm();
                                            Pelvera.SPInsight.Core.Models.DataModels.ProvisionAgent agent = new ProvisionAgent();
                                            serverName = navigator.SelectSingleNode("//Data/ServerName").Value.ToString();
                                            // When any ProvisionAgent with this server name
                                            // already exists, nothing is inserted. OnAgentLoad
                                            // below still fires, with the empty agent object
                                            // created above.
                                            if ((from m in ctx.ProvisionAgents where m.ServerName == serverName select m).Count() == 0)
                                            {
                                                agent.AgentId = "";
                                                agent.ServerName = navigator.SelectSingleNode("//Data/ServerName").Value.ToString();
                                                agent.Port = navigator.SelectSingleNode("//Data/PortNo").Value.ToString();
                                                agent.FarmType = navigator.SelectSingleNode("//Data/FarmType").Value.ToString();
                                                // This path has no leading "//", so it is evaluated
                                                // relative to the navigator's position at the
                                                // document root. It finds the element only when Data
                                                // is the document element.
                                                agent.LicenseType = Convert.ToInt32(navigator.SelectSingleNode("Data/LicenseType").Value);
                                                List<ProvisionAgent> listagent = new List<ProvisionAgent>();
                                                listagent.Add(agent);

                                                provision.Name = navigator.SelectSingleNode("//Data/Farm/Name").Value.ToString();
                                                // The farm Id must parse as a Guid; otherwise the
                                                // constructor throws and the catch below logs it.
                                                provision.UniqueId = new Guid(navigator.SelectSingleNode("//Data/Farm/Id").Value.ToString());
                                                provision.Version = navigator.SelectSingleNode("//Data/Farm/Version").Value.ToString();

                                                List<ProvisionWebApplication> provisionWebApplications = new List<ProvisionWebApplication>();
                                                XPathNodeIterator iteratorWebApplication = navigator.Select("//WebApplications/WebApplication");
                                                foreach (XPathNavigator item in iteratorWebApplication)
                                                {
                                                    ProvisionWebApplication provisionWebApplication = new ProvisionWebApplication();

                                                    // Id is required for each web application. The other
                                                    // fields are optional and stay unset when their
                                                    // element is absent.
                                                    provisionWebApplication.UniqueId = new Guid(item.SelectSingleNode("Id").Value.ToString());
                                                    if (item.SelectSingleNode("Title") != null)
                                                    {
                                                        provisionWebApplication.Title = item.SelectSingleNode("Title").Value.ToString();
                                                    }
                                                    if (item.SelectSingleNode("TotalSiteCollectionCount") != null)
                                                    {
                                                        provisionWebApplication.TotalSiteCollectionCount = item.SelectSingleNode("TotalSiteCollectionCount").Value.ToString();
                                                    }
                                                    if (item.SelectSingleNode("TotalContentDBCount") != null)
                                                    {
                                                        provisionWebApplication.TotalContentDBCount = item.SelectSingleNode("TotalContentDBCount").Value.ToString();
                                                    }
                                                    if (item.SelectSingleNode("MaximumUploadFileSize") != null)
                                                    {
                                                        provisionWebApplication.MaximumUploadFileSize = item.SelectSingleNode("MaximumUploadFileSize").Value.ToString();
                                                    }
                                                    if (item.SelectSingleNode("Quota") != null)
                                                    {
                                                        provisionWebApplication.Quota = item.SelectSingleNode("Quota").Value.ToString();
                                                    }
                                                    // Site collections are matched by comparing
                                                    // WebApplicationId text with Guid.ToString(), which
                                                    // is lowercase with hyphens. An id written in upper
                                                    // case or in braces matches nothing.
                                                    XPathNodeIterator iteratorSiteCollection = navigator.Select("//SiteCollections/SiteCollection[WebApplicationId='" + provisionWebApplication.UniqueId + "']");
                                                    List<ProvisionSiteCollection> provisionSiteCollections = new List<ProvisionSiteCollection>();
                                                    foreach (XPathNavigator siteItem in iteratorSiteCollection)
                                                    {
                                                        ProvisionSiteCollection provisionSiteCollection = new ProvisionSiteCollection();
                                                        // Url and Id are required for each site collection;
                                                        // the remaining fields are optional.
                                                        provisionSiteCollection.Url = siteItem.SelectSingleNode("Url").Value.ToString();
                                                        provisionSiteCollection.UniqueId = new Guid(siteItem.SelectSingleNode("Id").Value.ToString());
                                                        if (siteItem.SelectSingleNode("Title") != null)
                                                        {
                                                            provisionSiteCollection.Title = siteItem.SelectSingleNode("Title").Value.ToString();
                                                        }
                                                        if (siteItem.SelectSingleNode("WebApplicationId") != null)
                                                        {
                                                            provisionSiteCollection.WebApplicationId = siteItem.SelectSingleNode("WebApplicationId").Value.ToString();
                                                        }
                                                        if (siteItem.SelectSingleNode("SiteCollectionContentDB") != null)
                                                        {
                                                            provisionSiteCollection.SiteCollectionContentDB = siteItem.SelectSingleNode("SiteCollectionContentDB").Value.ToString();
                                                        }
                                                        if (siteItem.SelectSingleNode("SiteCollectionQuota") != null)
                                                        {
                                                            provisionSiteCollection.SiteCollectionQuota = siteItem.SelectSingleNode("SiteCollectionQuota").Value.ToString();
                                                        }
                                                        if (siteItem.SelectSingleNode("SiteCollectionPrimaryAdmin") != null)
                                                        {
                                                            provisionSiteCollection.SiteCollectionPrimaryAdmin = siteItem.SelectSingleNode("SiteCollectionPrimaryAdmin").Value.ToString();
                                                        }
                                                        if (siteItem.SelectSingleNode("SiteCollectionEmail") != null)
                                                        {
                                                            provisionSiteCollection.SiteCollectionEmail = siteItem.SelectSingleNode("SiteCollectionEmail").Value.ToString();
                                                        }
                                                        if (siteItem.SelectSingleNode("SiteCollectionUsedQuota") != null)
                                                        {
                                                            provisionSiteCollection.SiteCollectionUsedQuota = siteItem.SelectSingleNode("SiteCollectionUsedQuota").Value.ToString();
                                                        }
                                                        provisionSiteCollections.Add(provisionSiteCollection);

                                                    }
                                                    provisionWebApplication.ProvisionSiteCollections = provisionSiteCollections;
                                                    provisionWebApplications.Add(provisionWebApplication);

                                                }
                                                provision.ProvisionWebApplications = provisionWebApplications;
                                                provision.ProvisionAgents = listagent;
                                                // Adding the root farm adds the whole graph of web
                                                // applications, site collections and the agent. A
                                                // single SaveChanges inserts all of them.
                                                ctx.ProvisionFarms.Add(provision);
                                                ctx.SaveChanges();
                                            }

                                            // true marks a newly provisioned agent; REProvision
                                            // raises the same event with false.
                                            MainContext.TaskRunnerEventSource.OnAgentLoad(true, agent);
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "runtask", "Provision", ex.Message);
                                    }
                                }
                                finally
                                {
                                    // The event is set in a finally block, so anything waiting on
                                    // ProvisionEvent is released even when provisioning fails.
                                    ProvisionEvent.Set();
                                }
                                break;
                            }

                        case "Result":
                            {
                                try
                                {
                                    XPathNavigator navigator = document.CreateNavigator();
                                    // XPathNavigator.ToString returns the node's value. A missing
                                    // ReportName or Url node throws, the catch logs the exception,
                                    // and the UI is not updated.
                                    string reportName = navigator.SelectSingleNode("//Data/ReportName").ToString();
                                    string Url = navigator.SelectSingleNode("//Data/Url").ToString();
                                    MainContext.TaskRunnerEventSource.OnShowDataUpdate(true, reportName, Url);
                                }
                                catch (Exception ex)
                                {
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "runtask", "Result", ex.Message);
                                }
                                break;
                            }

                        case "AuditSettingsSuccess":
                            {
                                try
                                {
                                    XPathNavigator navigator = document.CreateNavigator();

                                    List<string> auditUrls = new List<string>();
                                    // The AuditUrl text is split on commas without trimming.
                                    // Example: "a, b,,c" gives "a", " b", "" and "c", and each
                                    // becomes an entry.
                                    auditUrls.AddRange(docNavigator.SelectSingleNode("//AuditUrl").Value.Split(','));

                                    string TargetPath = TaskManagerBase.ConfigFolderPath;

                                    ContextAuditSettings auditSettings = new ContextAuditSettings(TargetPath);

                                    // The settings used for the additions come from
                                    // CreateInstance(true).
                                    auditSettings = ContextAuditSettings.CreateInstance(true);
                                    // Save is called after each Add, so the settings are written
                                    // once per URL. The URLs saved before a failure stay saved.
                                    foreach (var auditUrl in auditUrls)
                                    {
                                        ContextAuditSettings.AuditSetting AS = new ContextAuditSettings.AuditSetting();
                                        AS.Url = auditUrl;
                                        auditSettings.audit.Add(AS);
                                        auditSettings.Save();
                                    }

                                    // The audit chart is told about the success only when a main
                                    // window exists.
                                    if (BroadcastServiceCallback.MainWindow != null)
                                        BroadcastServiceCallback.MainWindow.LineChartCore.UpdateAuditSettings(AuditUpdateType.Success);

                                    break;
                                }
                                catch (Exception ex)
                                {
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "runtask", "AuditSettingsSuccess", ex.Message);
                                    break;
                                }
                            }

                        case "AuditSettingsFailed":
                            {
                                if (BroadcastServiceCallback.MainWindow != null)
                                {
                                    // A failure changes no stored settings; it is only reported to
                                    // the chart when a main window exists.
                                    BroadcastServiceCallback.MainWindow.LineChartCore.UpdateAuditSettings(AuditUpdateType.Failure);
                                }
                                break;
                            }

                        case "ConfigAuditSettingsSuccess":
                            {
                                try
                                {
                                    string Url = "";
                                    string CheckSearch = "";
                                    string CheckCopy = "";
                                    string CheckDelete = "";
                                    string CheckPermission = "";
                                    string CheckEditContent = "";
                                    string CheckEdit = "";
                                    string CheckView = "";
                                    string CheckCheckIn = "";
                                    string AuditLogTrim = "";
                                    string AuditLogRetention = "";
                                    string AuditLogLocation = "";

                                    XPathNavigator navigator = document.CreateNavigator();
                                    // Each value stays an empty string when its element is absent
                                    // from the message, so the chart receives all twelve values in
                                    // every case.
                                    if (navigator.SelectSingleNode("//AuditUrl") != null)
                                    {
                                        Url = XPathDocumentExtension.GetValue(navigator, "//AuditUrl");
                                    }

                                    if (navigator.SelectSingleNode("//CheckSearch") != null)
                                    {
                                        CheckSearch = XPathDocumentExtension.GetValue(navigator, "//CheckSearch");
                                    }
                                    if (navigator.SelectSingleNode("//CheckCopy") != null)
                                    {
                                        CheckCopy = XPathDocumentExtension.GetValue(navigator, "//CheckCopy");
                                    }

                                    if (navigator.SelectSingleNode("//CheckDelete") != null)
                                    {
                                        CheckDelete = XPathDocumentExtension.GetValue(navigator, "//CheckDelete");
                                    }

                                    if (navigator.SelectSingleNode("//CheckPermission") != null)
                                    {
                                        CheckPermission = XPathDocumentExtension.GetValue(navigator, "//CheckPermission");
                                    }
                                    if (navigator.SelectSingleNode("//CheckEditContent") != null)
                                    {
                                        CheckEditContent = XPathDocumentExtension.GetValue(navigator, "//CheckEditContent");
                                    }
                                    if (navigator.SelectSingleNode("//CheckEdit") != null)
                                    {
                                        CheckEdit = XPathDocumentExtension.GetValue(navigator, "//CheckEdit");
                                    }

                                    if (navigator.SelectSingleNode("//CheckView") != null)
                                    {
                                        CheckView = XPathDocumentExtension.GetValue(navigator, "//CheckView");
                                    }
                                    if (navigator.SelectSingleNode("//CheckCheckIn") != null)
                                    {
                                        CheckCheckIn = XPathDocumentExtension.GetValue(navigator, "//CheckCheckIn");
                                    }

                                    if (navigator.SelectSingleNode("//AuditLogTrim") != null)
                                    {
                                        AuditLogTrim = XPathDocumentExtension.GetValue(navigator, "//AuditLogTrim");
                                    }

                                    if (navigator.SelectSingleNode("//AuditLogRetention") != null)
                                    {
                                        AuditLogRetention = XPathDocumentExtension.GetValue(navigator, "//AuditLogRetention");
                                    }

                                    if (navigator.SelectSingleNode("//AuditLogLocation") != null)
                                    {
                                        AuditLogLocation = XPathDocumentExtension.GetValue(navigator, "//AuditLogLocation");
                                    }

                                    // MainWindow is used here without the null check of the two
                                    // cases above, so a null window ends in the catch below. The
                                    // last argument joins the URL and the log location directly;
                                    // for example, "A" and "B" become "AB".
                                    BroadcastServiceCallback.MainWindow.LineChartCore.UpdateAuditSettings(AuditUpdateType.Success, false, CheckSearch, CheckCopy, CheckDelete, CheckPermission, CheckEditContent, CheckEdit, CheckView, CheckCheckIn, AuditLogTrim, AuditLogRetention, Url + AuditLogLocation);
                                    break;
                                }
                                catch (Exception ex)
                                {
                                    // Failures in this case are logged under the same
                                    // "AuditSettingsSuccess" label as the plain success case.
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "runtask", "AuditSettingsSuccess", ex.Message);
                                    break;
                                }
                            }

                        case "DetectTopSiteUsers":
                            {
                                // This case has no catch of its own, so a chart failure is logged
                                // by the method-wide catch.
                                MainWindow.LineChartCore.UpdateUsersDataChart();
                                break;
                            }

                        case "WebInstanceID":
                            {
                                XPathNavigator navigator = document.CreateNavigator();
                                // InstanceID and JobID are converted before the credential block.
                                // Bad numbers therefore throw outside it and reach the method-wide
                                // catch, and no row is written.
                                long instanceID = Convert.ToInt64(XPathDocumentExtension.GetValue(navigator, "//InstanceID"));
                                string url = XPathDocumentExtension.GetValue(navigator, "//Url");
                                string ReportName = XPathDocumentExtension.GetValue(navigator, "//ReportName");
                                int jobid = Convert.ToInt32(XPathDocumentExtension.GetValue(navigator, "//JobID"));

                                string UserName = "";
                                string Password = "";
                                // The credential reads share a try block whose catch is empty. If
                                // a step throws, UserName and Password keep the values they held
                                // at that point. For example, if the second Decrypt call throws,
                                // Password keeps the result of the first.
                                try
                                {
                                    UserName = XPathDocumentExtension.GetValue(navigator, "//UserName");
                                    Password = XPathDocumentExtension.GetValue(navigator, "//Password");

                                    Password = Models.Utility.Decrypt(Password);
                                    // Every occurrence of the literal "SPINSIGHT" is removed
                                    // before the second Decrypt call.
                                    Password = Models.Utility.Decrypt(Password.Replace("SPINSIGHT", ""));
                                }
                                catch (Exception)
                                {
                                }

                                // The "Chart" report name refreshes the dashboard from a fixed
                                // one-day window. All other names rebuild their report properties
                                // from the saved task settings.
                                if (ReportName == "Chart")
                                {
                                    // Updating pie chart
                                    try
                                    {
                                        // The Task.Run result is not awaited. The pie chart update
                                        // runs while the rest of this case continues, and the
                                        // catch below sees only errors raised when the work is
                                        // scheduled, not errors inside the update.
                                        Task.Run(() =>
                                        {
                                            MainWindow.LineChartCore.UpdateDashBoardPieChart();
                                        });
                                    }
                                    catch (Exception ex)
                                    {
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("DatabaseOperation", "WebInstanceID ", ex.Message);
                                    }
                                    SharePointContext ctx = new SharePointContext(this.dbc.GetConnectionString());
                                    Models.DataModels.WebInstanceID info = new Models.DataModels.WebInstanceID() { InstanceID = instanceID, URL = url, jobID = jobid };
                                    // The instance id, URL and job id are stored as one
                                    // ReportInstanceID row before the IIS logs are processed.
                                    ctx.ReportInstanceID.Add(info);
                                    ctx.SaveChanges();
                                    // The user name comes from the job with the highest uniqueId,
                                    // which is not necessarily the job with jobid. AsNoTracking
                                    // reads it without attaching it to the context.
                                    Models.DataModels.Job jb = ctx.Jobs.AsNoTracking().OrderByDescending(m => m.uniqueId).FirstOrDefault();
                                    ReportProperties prop = new ReportProperties(ReportName, url, 0, jb.UserName);

                                    prop.Name = ReportName;
                                    prop.Url = url;
                                    // The chart always covers a one-day "Last N Days" range, with
                                    // start and end both set to the current time.
                                    prop.DateRange = "Last N Days";
                                    prop.Days = 1;
                                    prop.StartDate = DateTime.Now;
                                    prop.EndDate = DateTime.Now;
                                    // CommonFunctions is created lazily and reused for later
                                    // messages. The REProvision case disposes it and clears the
                                    // reference, so a later message creates a new instance.
                                    if (this.common == null)
                                        this.common = new CommonFunctions(BroadcastServiceCallback.MainContext);
                                    // The IIS log is processed first. The hourly page-hit data is
                                    // calculated from it, and only then is the dashboard chart
                                    // redrawn.
                                    this.common.ProcessIISLog(prop, jobid, UserName, Password);
                                    this.common.CalculatePageHitsHourlyData(jobid, url);
                                    MainWindow.LineChartCore.UpdateDashBoardChart();
                                }
                                else
                                {
                                    using (SharePointContext ctx = new SharePointContext(this.dbc.GetConnectionString()))
                                    {
                                        Models.DataModels.WebInstanceID info = new Models.DataModels.WebInstanceID() { InstanceID = instanceID, URL = url, jobID = jobid };
                                        ctx.ReportInstanceID.Add(info);
                                        ctx.SaveChanges();
                                    }

                                    // The TaskSettings instance is used only to find the settings
                                    // file path. That file is then deserialised into a separate
                                    // object, which supplies all the report values.
                                    TaskSettings someTask = TaskSettings.CreateInstance(ReportName, "");
                                    string xmlPath = someTask.TaskSettingsFile;

                                    TaskSettings taskInfo = XmlSerializationManager<TaskSettings>.Deserialize(xmlPath);
                                    string reportURL = taskInfo.ReportInfo.reportURL;
                                    string reportdateRange = taskInfo.ReportInfo.ReportdateRange;
                                    // reportDays goes through Convert.ToInt16, so a value above
                                    // 32767 or below -32768 throws, even though the result is
                                    // stored in an int.
                                    int reportDays = Convert.ToInt16(taskInfo.ReportInfo.reportDays);
                                    int reportScope = taskInfo.ReportInfo.reportScope;
                                    string reportName = ReportName;
                                    // The start and end dates are parsed with the current
                                    // culture's date format.
                                    DateTime reportStartDate = Convert.ToDateTime(taskInfo.ReportInfo.reportStartDate);
                                    DateTime reportEndDate = Convert.ToDateTime(taskInfo.ReportInfo.reportEndDate);
                                    long reportUserId = taskInfo.ReportInfo.reportuserId;
                                    string reportADScope = taskInfo.ReportInfo.reportADScope;

                                    // The constructor receives the URL saved in the settings, but
                                    // Url is set to the URL from the message on the next line.
                                    ReportProperties prop = new ReportProperties(reportName, reportURL, reportUserId, taskInfo.ReportInfo.reportUserName);
                                    prop.Url = url;
                                    prop.DateRange = reportdateRange;
                                    prop.Days = reportDays;
                                    prop.Name = reportName;
                                    prop.Scope = reportScope;
                                    prop.UserId = Convert.ToInt64(reportUserId);
                                    prop.StartDate = reportStartDate;
                                    prop.EndDate = reportEndDate;
                                    prop.reportADScope = reportADScope;
                                    prop.reportADUsers = taskInfo.ReportInfo.reportADUserNames;
                                    prop.ADServerName = taskInfo.ReportInfo.ADServerName;
                                    prop.ListTemplates = taskInfo.ReportInfo.ListTemplates;
                                    prop.isLastVisitedDateNeeded = taskInfo.ReportInfo.IsLastVisitedDateNeeded;
                                    // Only "User Visits" is filed under "Audit & Compliance";
                                    // every other report name is filed under "Usage".
                                    if (reportName == "User Visits")
                                        prop.Category = "Audit & Compliance";
                                    else
                                        prop.Category = "Usage";
                                    if (this.common == null)
                                        this.common = new CommonFunctions(BroadcastServiceCallback.MainContext);
                                    // The IIS log is processed with the decrypted credentials
                                    // before the report message is sent, so SendMessage runs after
                                    // the log data is prepared.
                                    this.common.ProcessIISLog(prop, jobid, UserName, Password);
                                    if (reportName != "Chart")
                                        this.common.SendMessage(prop, jobid);
                                }
                                break;
                            }

                        // REProvision refreshes an existing farm snapshot. It saves the raw
                        // message like Provision, updates the farm's first agent, deletes all of
                        // the farm's web applications and site collections, and rebuilds them from
                        // the message.
                        case "REProvision":
                            {
                                try
                                {
                                    // The message is saved to the same ProvisionData folder as in
                                    // Provision, with "REProvision" as the file name prefix.
                                    string path = String.Format("{0}\\{1}\\ProvisionData", Environment.GetFolderPath(Environment.SpecialFolder.Personal), Application.ProductName);
                                    System.IO.Directory.CreateDirectory(path);
                                    var saveFileName = path + "\\" + scope + DateTime.Now.ToString("ddMMyyyyhhmmssfff") + ".xml";
                                    System.IO.FileStream FS = System.IO.File.Create(saveFileName);
                                    using (System.IO.Stream S = new System.IO.MemoryStream())
                                    {
                                        mainStream.Position = 0;
                                        XmlDocument xmlDocument = new XmlDocument();
                                        xmlDocument.Load(mainStream);
                                        xmlDocument.Save(S);
                                        S.Position = 0;
                                        S.Seek(0, System.IO.SeekOrigin.Begin);
                                        S.CopyTo(FS);
                                        FS.Close();
                                    }
                                    XPathNavigator navigator = document.CreateNavigator();
                                    // The farm is identified by the Farm Id in the message. It
                                    // must parse as a Guid.
                                    Guid uniqueId = new Guid(navigator.SelectSingleNode("//Data/Farm/Id").Value);

                                    DBConnectionString db = new DBConnectionString();
                                    string dbConnectionstr = db.GetConnectionString();
                                    SharePointContext ctx = new SharePointContext(dbConnectionstr);
                                    using (ctx)
                                    {
                                        // The farm must already exist. When no row matches, the
                                        // property access below throws and the catch logs it under
                                        // "DatabaseOperation".
                                        ProvisionFarm provision = ctx.ProvisionFarms.Where(y => y.UniqueId == uniqueId).FirstOrDefault<ProvisionFarm>();
                                        ProvisionAgent agent = provision.ProvisionAgents.FirstOrDefault();

                                        // Server name, port and farm type are copied onto the
                                        // existing agent row, which is updated in place rather
                                        // than replaced.
                                        agent.ServerName = navigator.SelectSingleNode("//Data/ServerName").Value.ToString();
                                        agent.Port = navigator.SelectSingleNode("//Data/PortNo").Value.ToString();
                                        agent.FarmType = navigator.SelectSingleNode("//Data/FarmType").Value.ToString();

                                        provision.ProvisionAgents.Add(agent);
                                        // The agent changes are committed before any rows are
                                        // deleted.
                                        ctx.SaveChanges();
                                        var provisionWebApp = provision.ProvisionWebApplications;
                                        // Each web application's site collections are removed
                                        // before the web applications themselves, so the children
                                        // go before their parents. Both removals are committed by
                                        // the next save.
                                        foreach (var item in provisionWebApp)
                                        {
                                            ctx.ProvisionSiteCollections.RemoveRange(item.ProvisionSiteCollections);
                                        }
                                        ctx.ProvisionWebApplications.RemoveRange(provisionWebApp);
                                        // After this save, the farm has no web applications. If
                                        // parsing below fails, it stays that way until the next
                                        // re-provision succeeds.
                                        ctx.SaveChanges();

                                        List<ProvisionWebApplication> provisionWebApplications = new List<ProvisionWebApplication>();
                                        XPathNodeIterator iteratorWebApplication = navigator.Select("//WebApplications/WebApplication");
                                        // The new web applications and site collections are built
                                        // exactly as in Provision, including the same required Id
                                        // and Url fields and the same lowercase Guid match.
                                        foreach (XPathNavigator item in iteratorWebApplication)
                                        {
                                            ProvisionWebApplication provisionWebApplication = new ProvisionWebApplication();

                                            provisionWebApplication.UniqueId = new Guid(item.SelectSingleNode("Id").Value.ToString());
                                            if (item.SelectSingleNode("Title") != null)
                                            {
                                                provisionWebApplication.Title = item.SelectSingleNode("Title").Value.ToString();
                                            }
                                            if (item.SelectSingleNode("TotalSiteCollectionCount") != null)
                                            {
                                                provisionWebApplication.TotalSiteCollectionCount = item.SelectSingleNode("TotalSiteCollectionCount").Value.ToString();
                                            }
                                            if (item.SelectSingleNode("TotalContentDBCount") != null)
                                            {
                                                provisionWebApplication.TotalContentDBCount = item.SelectSingleNode("TotalContentDBCount").Value.ToString();
                                            }
                                            if (item.SelectSingleNode("MaximumUploadFileSize") != null)
                                            {
                                                provisionWebApplication.MaximumUploadFileSize = item.SelectSingleNode("MaximumUploadFileSize").Value.ToString();
                                            }
                                            if (item.SelectSingleNode("Quota") != null)
                                            {
                                                provisionWebApplication.Quota = item.SelectSingleNode("Quota").Value.ToString();
                                            }
                                            XPathNodeIterator iteratorSiteCollection = navigator.Select("//SiteCollections/SiteCollection[WebApplicationId='" + provisionWebApplication.UniqueId + "']");
                                            List<ProvisionSiteCollection> provisionSiteCollections = new List<ProvisionSiteCollection>();
                                            foreach (XPathNavigator siteItem in iteratorSiteCollection)
                                            {
                                                ProvisionSiteCollection provisionSiteCollection = new ProvisionSiteCollection();
                                                provisionSiteCollection.Url = siteItem.SelectSingleNode("Url").Value.ToString();
                                                provisionSiteCollection.UniqueId = new Guid(siteItem.SelectSingleNode("Id").Value.ToString());
                                                if (siteItem.SelectSingleNode("Title") != null)
                                                {
                                                    provisionSiteCollection.Title = siteItem.SelectSingleNode("Title").Value.ToString();
                                                }
                                                if (siteItem.SelectSingleNode("WebApplicationId") != null)
                                                {
                                                    provisionSiteCollection.WebApplicationId = siteItem.SelectSingleNode("WebApplicationId").Value.ToString();
                                                }
                                                if (siteItem.SelectSingleNode("SiteCollectionContentDB") != null)
                                                {
                                                    provisionSiteCollection.SiteCollectionContentDB = siteItem.SelectSingleNode("SiteCollectionContentDB").Value.ToString();
                                                }
                                                if (siteItem.SelectSingleNode("SiteCollectionQuota") != null)
                                                {
                                                    provisionSiteCollection.SiteCollectionQuota = siteItem.SelectSingleNode("SiteCollectionQuota").Value.ToString();
                                                }
                                                if (siteItem.SelectSingleNode("SiteCollectionPrimaryAdmin") != null)
                                                {
                                                    provisionSiteCollection.SiteCollectionPrimaryAdmin = siteItem.SelectSingleNode("SiteCollectionPrimaryAdmin").Value.ToString();
                                                }
                                                if (siteItem.SelectSingleNode("SiteCollectionEmail") != null)
                                                {
                                                    provisionSiteCollection.SiteCollectionEmail = siteItem.SelectSingleNode("SiteCollectionEmail").Value.ToString();
                                                }
                                                if (siteItem.SelectSingleNode("SiteCollectionUsedQuota") != null)
                                                {
                                                    provisionSiteCollection.SiteCollectionUsedQuota = siteItem.SelectSingleNode("SiteCollectionUsedQuota").Value.ToString();
                                                }
                                                provisionSiteCollections.Add(provisionSiteCollection);

                                            }
                                            provisionWebApplication.ProvisionSiteCollections = provisionSiteCollections;
                                            provisionWebApplications.Add(provisionWebApplication);

                                        }
                                        // Assigning the new list to the tracked farm makes the
                                        // next save insert the rebuilt web applications and their
                                        // site collections.
                                        provision.ProvisionWebApplications = provisionWebApplications;

                                        ctx.SaveChanges();
                                        // false tells the listener this was a refresh of a known
                                        // agent rather than a first provision.
                                        MainContext.TaskRunnerEventSource.OnAgentLoad(false, agent);
                                    }
                                }
                                catch (Exception ex)
                                {
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("DatabaseOperation", "REProvision ", ex.Message);
                                }
                                finally
                                {
                                    // ProvisionEvent is signalled whether the re-provision
                                    // succeeded or failed.
                                    ProvisionEvent.Set();
                                    if (this.common != null)
                                    {
                                        this.common.Dispose();
                                        this.common = null;
                                    }
                                }
                                break;
                            }

                        // Scopes that no case handles are ignored without a log entry.
                        default: break;
                    }
                }
            }
            catch (Exception ex)
            {
                // This catch receives every exception that a case does not handle itself, for
                // example from CalculateCountStatus, IISSettingsAutoConfig, DetectTopSiteUsers or
                // WebInstanceID, and logs the message, stack trace and inner exception.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("DatabaseOperation", "runTask ", ex.Message, ex.StackTrace, ex.InnerException);
            }
        }
    }
}
