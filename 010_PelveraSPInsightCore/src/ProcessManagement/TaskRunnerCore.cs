/*
 * Runs a SharePoint inventory or comparison task. RunTask picks a path by task type, loads that
 * task's settings and copies them into the settings folder. It then either sends job messages to
 * remote agents or collects inventory rows itself. GenerateMessage builds an AgentMessage XML
 * document per site, fills Job, Scope and JobType from the site's scope, and posts it through a
 * Binding proxy to the agent named in the settings. For T111 tasks, CollectInventoryReports
 * connects to the source site and walks sites, lists or list items through SharePoint CSOM (or the
 * remoting web's own collections for SP2003 webs), writing one report row per permission binding
 * through SharePointContext. CreateTaskActivityPersistance must run first because it sets the
 * folders read later, and CollectInventoryReports must set spRequest before the collectors use it.
 */
namespace Pelvera.SPInsight.Core.ProcessManagement
{
    using Microsoft.SharePoint.Client;
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Data.SqlClient;
    using System.Diagnostics;
    using System.IO;
    using System.Linq;
    using System.Linq.Expressions;
    using System.Net;
    using System.Reflection;
    using System.Web;
    using System.Windows.Forms;
    using System.Xml.Linq;
    using System.Xml.XPath;
    using Pelvera.SharePoint.Remoting;
    using Pelvera.SharePoint.Remoting.RequestManagement;
    using Pelvera.SPInsight.Common;
    using Pelvera.SPInsight.Core;
    using Pelvera.SPInsight.Core.Communication;
    using Pelvera.SPInsight.Core.Models;
    using Pelvera.SPInsight.Core.Models.DataModels;
    using Pelvera.SPInsight.Core.Models.DataModels.MigrationPlanning;
    using Pelvera.SPInsight.Utilities;
    using Pelvera.Windows.Application.Logging;
    using Binding = Pelvera.SPInsight.Core.Communication.Binding;
    using SPVersionFamily = Pelvera.SharePoint.Remoting.SPVersionFamily;
    using Web = Microsoft.SharePoint.Client.Web;

    /// <summary>
    /// Implements the task runner the host drives. The public entry points are RunTask, CancelTask,
    /// SendMessage and the activity-persistence pair. All status, history and cancel events go
    /// through the single eventSource instance.
    /// </summary>
    public class TaskRunnerCore : TaskRunnerBase, ITaskRunner
    {
        /// <summary>
        /// Set by CollectInventoryReports from the source site's stored credential and
        /// authentication mode. The CSOM collectors call CreateClientContext on it whenever a web
        /// arrives without its own client context, so they depend on that assignment happening
        /// first.
        /// </summary>
        internal HttpRequestManager spRequest;
        /// <summary>
        /// Assigned only by the parameterless constructor and returned through the explicit
        /// ITaskRunner.Service property.
        /// </summary>
        public BroadcastServiceCallback service;
        /// <summary>
        /// Loaded by RunTask for T101 and T111 tasks. GenerateMessage's single-site branch,
        /// CollectInventoryReports and the collectors read the source site, agent, report scope and
        /// inventory settings from it. Several scope 2 branches of GenerateMessage write
        /// InventoryCustomization.Settings back into it before it is sent.
        /// </summary>
        private TaskSettings taskSettings;
        /// <summary>
        /// Loaded by RunTask for every task type other than T101, T106, T107, T108 and T111.
        /// GenerateMessage's multi-site branch builds one agent message per entry of its
        /// SiteDetails.
        /// </summary>
        private LiveCompareSettings liveCompareSettings;
        private StreamWriter activityLogWriter;
        private StreamWriter activitySettingsWriter;
        private string logsPath;
        private string activityLogPath;
        /// <summary>
        /// The index and its maximum feed the ProcessIndex setter, which derives progressPercentage
        /// from their ratio; RunTask also forces the percentage to 100 after a dispatch that did
        /// not throw.
        /// </summary>
        private double processIndex;
        private double processIndexMax;
        private int progressPercentage;
        /// <summary>
        /// Holds the snapshot list for comparison runs. CreateBroadCastService replaces its
        /// SnapshotDetails with an empty list, and GenerateMessage appends one pending Snapshot for
        /// each site message it sends successfully.
        /// </summary>
        private LiveCompare liveCompare = new LiveCompare();
        /// <summary>
        /// Supplies the database connection string for every inventory write; each write method
        /// opens and disposes its own SharePointContext built from it.
        /// </summary>
        private DBConnectionString dbConnectionString = new DBConnectionString();
        /// <summary>
        /// Filled by TrackConnectionUserDetails and passed to the scheduled-user-connection event.
        /// </summary>
        private string connectionUserName = "";
        private TaskRunnerStatusUpdateEventSource eventSource = new TaskRunnerStatusUpdateEventSource();
        private string currentTaskName;
        private string settingsPath;
        /// <summary>
        /// Both credential fields are filled only on scheduled runs whose source site has
        /// SaveCredentials set, from the profile credential of the site's domain user. Otherwise
        /// they stay null, and GetDomainUserName then falls back to the environment identity.
        /// </summary>
        private ICredentials networkCredential;
        private ICredentials credentials;

        /// <summary>
        /// Passes task name, type, user, credential and authentication mode to the base class. The
        /// validation, reimport and reimport-path arguments are not read here.
        /// </summary>
        public TaskRunnerCore(string taskName, string taskType, string userName, ICredentials credential, SPAuthenticationMode authenticationMode, bool isTaskValidationRun, bool isTaskReimport, string reimportTaskSettingsPath) : base(taskName, taskType, userName, credential, authenticationMode)
        {
            new BroadcastServiceCallback(this);
        }

        /// <summary>
        /// Creates the broadcast callback bound to this runner and keeps it in service for the
        /// interface property.
        /// </summary>
        public TaskRunnerCore()
        {
            this.service = new BroadcastServiceCallback(this);
        }

        public bool IsCancel { get; set; }

        internal override void Initialize()
        {
        }

        /// <summary>
        /// Sends a single Initiate-HeartbeatService job to the agent at the given name and port
        /// through the supplied binding.
        /// </summary>
        private void InitiateHeartbeatService(string agentName, string agentPort, Binding binding)
        {
            // The job carries a fresh GUID as Id and the placeholder NA in Scope, User, Settings
            // and JobId, so only the name and Id distinguish it.
            XElement content = new XElement("Job", new object[] { new XAttribute("Name", "Initiate-HeartbeatService"), new XAttribute("Id", Guid.NewGuid().ToString()), new XElement("Scope", "NA"), new XElement("User", "NA"), new XElement("Settings", "NA"), new XElement("JobId", "NA") });
            XDocument document = new XDocument();
            document.Add(content);
            Stream messageBody = new MemoryStream();
            document.Save(messageBody);
            StreamReader reader = new StreamReader(messageBody);
            reader.ReadToEnd();
            // Save leaves the stream positioned at its end; rewinding to 0 lets ProcessMessage
            // read the document from its first byte.
            messageBody.Position = 0L;
            try
            {
                binding.CreateProxy(agentName, agentPort).ProcessMessage(messageBody);
            }
            catch (Exception exception)
            {
                // A failed proxy call ends the application and shows the exception message rather
                // than returning an error to the caller.
                Application.Exit();
                MessageBox.Show("Task has stopped due to:\n" + exception.Message, "Dockit SharePoint Manager", MessageBoxButtons.OK);
            }
        }

        /// <summary>
        /// Sends the agent job messages for the loaded task. It returns InProgress after sending.
        /// Any exception not caught by a per-send handler, such as a missing TaskHistory.xml under
        /// activityLogPath or unloaded settings, is logged and turns the result into Incomplete.
        /// </summary>
        private RunTaskResult GenerateMessage()
        {
            RunTaskResult result = RunTaskResult.InProgress;
            try
            {
                // T101 sends one message for taskSettings.SourceSite. Every other task type takes
                // the multi-site branch, which reads liveCompareSettings instead.
                if (base.TaskType == "T101")
                {
                    // The job id comes from the JobId attribute of the TaskHistory element in
                    // TaskHistory.xml under activityLogPath, so CreateTaskActivityPersistance must
                    // have set that path.
                    XPathDocument document = new XPathDocument(this.activityLogPath + @"\TaskHistory.xml");
                    XPathNavigator navigator = document.CreateNavigator();
                    string jobId = XPathDocumentExtension.GetValue(navigator, @"//TaskHistory/@JobId");
                    this.TaskRunnerEventSource.OnTaskRunnerStatusUpdate(this.taskSettings.SourceSite.URL, "Collecting Agent Details", 0x0uL, 0x0uL, 0x0uL, 0x0uL, 0x0uL, 0x0uL, 0x0uL, 0x0uL, 0x0uL, "", 0, 0);
                    // Message shape: AgentMessage holds a Header with JobId and Version 1.0, and a
                    // Body that starts empty and is filled below.
                    XElement message = new XElement("AgentMessage", new object[] { new XElement("Header", new object[] { new XElement("JobId", jobId), new XElement("Version", "1.0") }), new XElement("Body", "") });
                    // The body children are added empty in a fixed order and then fetched back by
                    // name, so the scope switch only has to set values. A scope outside 0 to 3
                    // leaves Job Name, Scope, JobType and ReportName empty but still sends the
                    // message.
                    XElement body = message.Elements("Body").First<XElement>();
                    body.Add(new XElement("Job", new XAttribute("Name", "")));
                    body.Add(new XElement("Scope", ""));
                    body.Add(new XElement("JobType", ""));
                    body.Add(new XElement("ReportName", ""));
                    body.Add(new XElement("DirectoryServerName", ""));
                    body.Add(new XElement("Exceptional", ""));
                    body.Add(new XElement("User", this.taskSettings.SourceSite.UserId.ToString()));
                    XElement scopeElement = body.Elements("Scope").First<XElement>();
                    XElement jobElement = body.Elements("Job").First<XElement>();
                    XElement jobTypeElement = body.Elements("JobType").First<XElement>();
                    XElement exceptionalElement = body.Elements("Exceptional").First<XElement>();
                    XElement directoryServerElement = body.Elements("DirectoryServerName").First<XElement>();
                    XElement reportNameElement = body.Elements("ReportName").First<XElement>();
                    // DirectoryServerName always takes the configured AD server name, whatever the
                    // scope.
                    ConfigurationSettings settings = ConfigurationSettings.CreateInstance(false);
                    directoryServerElement.Value = settings.ADSettings.ADServerName;
                    // Scope 0 asks for everything and 1 for a web application. Scope 2 asks for a
                    // site collection refined by jobType, and 3 for a single list. Only scopes 1
                    // to 3 add a SiteURL attribute to Job.
                    switch (this.taskSettings.SourceSite.Scope)
                    {
                        case 0:
                            jobElement.Attribute("Name").Value = "Get-All";
                            scopeElement.Value = "Full";
                            jobTypeElement.Value = "FullInventory";
                            reportNameElement.Value = "blank";
                            break;

                        case 1:
                            jobElement.Attribute("Name").Value = "Get-WebApplication";
                            jobTypeElement.Value = "FullInventory";
                            reportNameElement.Value = "blank";
                            jobElement.SetAttributeValue("SiteURL", this.taskSettings.SourceSite.URL);
                            scopeElement.Value = "WebApplication";
                            break;

                        case 2:
                            // Within scope 2, jobType picks a built-in report. Each named branch
                            // sets Job Name, ReportName and a Settings value in
                            // InventoryCustomization. An unmatched jobType falls back to a plain
                            // Get-SiteCollection job. For example, jobType GetList yields Job Name
                            // Get-Lists, JobType BuiltIn, Exceptional Lists and Settings Lists.
                            if (this.taskSettings.jobType == "GetContentType")
                            {
                                jobElement.Attribute("Name").Value = "Get-ContentType";
                                jobTypeElement.Value = "BuiltIn";
                                jobElement.SetAttributeValue("SiteURL", this.taskSettings.SourceSite.URL);
                                reportNameElement.Value = "GetContentType";
                                this.taskSettings.InventoryCustomization.Settings = "SiteContentTypes";
                                // Scope here is the comma-joined pair SiteCollection,NotList,
                                // unlike the single values the other branches set.
                                scopeElement.Value = "SiteCollection,NotList";
                            }
                            else if (this.taskSettings.jobType == "GetSubSite")
                            {
                                jobElement.Attribute("Name").Value = "Get-SubSite";
                                jobTypeElement.Value = "BuiltIn";
                                exceptionalElement.Value = "Webs";
                                reportNameElement.Value = "GetSubSite";
                                jobElement.SetAttributeValue("SiteURL", this.taskSettings.SourceSite.URL);
                                // Only the GetSubSite and GetList branches also fill Exceptional;
                                // the others leave it empty.
                                this.taskSettings.InventoryCustomization.Settings = "Webs";
                                scopeElement.Value = "SiteCollection";
                            }
                            else if (this.taskSettings.jobType == "GetList")
                            {
                                jobElement.Attribute("Name").Value = "Get-Lists";
                                reportNameElement.Value = "GetList";
                                jobTypeElement.Value = "BuiltIn";
                                exceptionalElement.Value = "Lists";
                                jobElement.SetAttributeValue("SiteURL", this.taskSettings.SourceSite.URL);
                                this.taskSettings.InventoryCustomization.Settings = "Lists";
                                scopeElement.Value = "SiteCollection";
                            }
                            else if (this.taskSettings.jobType == "GetSiteTemplate")
                            {
                                jobElement.Attribute("Name").Value = "Get-SiteTemplate";
                                jobTypeElement.Value = "BuiltIn";
                                reportNameElement.Value = "GetSiteTemplate";
                                jobElement.SetAttributeValue("SiteURL", this.taskSettings.SourceSite.URL);
                                this.taskSettings.InventoryCustomization.Settings = "WebTemplates";
                                scopeElement.Value = "SiteCollection";
                            }
                            else if (this.taskSettings.jobType == "GetListTemplate")
                            {
                                jobElement.Attribute("Name").Value = "Get-ListTemplate";
                                jobTypeElement.Value = "BuiltIn";
                                reportNameElement.Value = "GetListTemplate";
                                jobElement.SetAttributeValue("SiteURL", this.taskSettings.SourceSite.URL);
                                this.taskSettings.InventoryCustomization.Settings = "ListTemplates";
                                scopeElement.Value = "SiteCollection";
                            }
                            else if (this.taskSettings.jobType == "GetListColumns")
                            {
                                jobElement.Attribute("Name").Value = "Get-ListColumns";
                                jobTypeElement.Value = "BuiltIn";
                                reportNameElement.Value = "GetListColumns";
                                jobElement.SetAttributeValue("SiteURL", this.taskSettings.SourceSite.URL);
                                this.taskSettings.InventoryCustomization.Settings = "SiteColumns,ListColumns";
                                scopeElement.Value = "SiteCollection";
                            }
                            else if (this.taskSettings.jobType == "GetListContentType")
                            {
                                jobElement.Attribute("Name").Value = "Get-ListContentType";
                                jobTypeElement.Value = "BuiltIn";
                                reportNameElement.Value = "GetListContentType";
                                jobElement.SetAttributeValue("SiteURL", this.taskSettings.SourceSite.URL);
                                this.taskSettings.InventoryCustomization.Settings = "ListContentTypes";
                                scopeElement.Value = "SiteCollection";
                            }
                            else if (this.taskSettings.jobType == "GetSitePermission")
                            {
                                jobElement.Attribute("Name").Value = "Get-SitePermission";
                                jobTypeElement.Value = "BuiltIn";
                                reportNameElement.Value = "GetSitePermission";
                                jobElement.SetAttributeValue("SiteURL", this.taskSettings.SourceSite.URL);
                                this.taskSettings.InventoryCustomization.Settings = "SitePermissions";
                                scopeElement.Value = "SiteCollection";
                            }
                            else if (this.taskSettings.jobType == "GetListPermission")
                            {
                                jobElement.Attribute("Name").Value = "Get-ListPermission";
                                jobTypeElement.Value = "BuiltIn";
                                reportNameElement.Value = "GetListPermission";
                                jobElement.SetAttributeValue("SiteURL", this.taskSettings.SourceSite.URL);
                                this.taskSettings.InventoryCustomization.Settings = "ListPermissions";
                                scopeElement.Value = "SiteCollection";
                            }
                            else if (this.taskSettings.jobType == "GetWebPart")
                            {
                                jobElement.Attribute("Name").Value = "Get-WebPart";
                                jobTypeElement.Value = "BuiltIn";
                                reportNameElement.Value = "GetWebPart";
                                jobElement.SetAttributeValue("SiteURL", this.taskSettings.SourceSite.URL);
                                this.taskSettings.InventoryCustomization.Settings = "WebParts";
                                scopeElement.Value = "SiteCollection";
                            }
                            else if (this.taskSettings.jobType == "SnapShot-Web")
                            {
                                // The web snapshot job identifies its target by SiteURL, IsRootWeb
                                // and WebId, and scopes to Web. InventoryCustomization.Settings
                                // keeps its loaded value.
                                jobElement.Attribute("Name").Value = "Get-SnapshotWeb";
                                jobTypeElement.Value = "SnapShot-Web";
                                reportNameElement.Value = "blank";
                                jobElement.SetAttributeValue("SiteURL", this.taskSettings.SourceSite.URL);
                                jobElement.SetAttributeValue("IsRootWeb", this.taskSettings.SourceSite.IsRootWeb);
                                jobElement.SetAttributeValue("WebId", this.taskSettings.SourceSite.WebId);
                                scopeElement.Value = "Web";
                            }
                            else
                            {
                                // The fallback branch does not touch
                                // InventoryCustomization.Settings either, so the loaded value is
                                // sent.
                                jobElement.Attribute("Name").Value = "Get-SiteCollection";
                                jobTypeElement.Value = "SiteCollection";
                                reportNameElement.Value = "blank";
                                jobElement.SetAttributeValue("SiteURL", this.taskSettings.SourceSite.URL);
                                scopeElement.Value = "SiteCollection";
                            }
                            break;

                        case 3:
                            // The single-list job carries isSource false plus site URL, web id,
                            // user id and list id. JobType is SnapShot-List here, whereas the
                            // multi-site branch sends List.
                            jobElement.Attribute("Name").Value = "Get-List";
                            jobTypeElement.Value = "SnapShot-List";
                            reportNameElement.Value = "blank";
                            jobElement.SetAttributeValue("isSource", false);
                            jobElement.SetAttributeValue("SiteURL", this.taskSettings.SourceSite.URL);
                            jobElement.SetAttributeValue("WebId", this.taskSettings.SourceSite.WebId);
                            jobElement.SetAttributeValue("UserId", this.taskSettings.SourceSite.UserId);
                            jobElement.SetAttributeValue("ListId", this.taskSettings.SourceSite.ListId);
                            scopeElement.Value = "List";
                            break;
                    }
                    Binding binding = new Binding();
                    // Settings is appended after the switch because several scope 2 branches
                    // overwrite InventoryCustomization.Settings. Appending it before the switch
                    // would send the previously loaded value instead.
                    body.Add(new XElement("Settings", this.taskSettings.InventoryCustomization.Settings));
                    XDocument messageDocument = new XDocument();
                    messageDocument.Add(message);
                    Stream messageStream = new MemoryStream();
                    messageDocument.Save(messageStream);
                    StreamReader messageReader = new StreamReader(messageStream);
                    messageReader.ReadToEnd();
                    // Rewinding after Save is required; otherwise ProcessMessage would start
                    // reading at the end and see an empty body.
                    messageStream.Position = 0L;
                    try
                    {
                        // The proxy is addressed by the source agent's name and port taken from
                        // the task settings.
                        binding.CreateProxy(this.taskSettings.SourceAgent.AgentName, this.taskSettings.SourceAgent.AgentPortNumber).ProcessMessage(messageStream);
                    }
                    catch (Exception exception)
                    {
                        Application.Exit();
                        MessageBox.Show("Task has stopped due to:\n" + exception.Message, "Dockit SharePoint Manager", MessageBoxButtons.OK);
                    }
                }
                else
                {
                    XPathDocument historyDocument = new XPathDocument(this.activityLogPath + @"\TaskHistory.xml");
                    XPathNavigator historyNavigator = historyDocument.CreateNavigator();
                    // For multi-site runs JobId holds one id per site, comma separated, matched to
                    // SiteDetails by position. With ids 41,42 the first site is sent 41 and the
                    // second 42. Fewer ids than sites makes jobIds[index] throw, which the outer
                    // handler turns into Incomplete.
                    string[] jobIds = XPathDocumentExtension.GetValue(historyNavigator, @"//TaskHistory/@JobId").Split(new char[] { ',' });
                    int index = 0;
                    foreach (LiveCompareSettingsSite site in this.liveCompareSettings.SiteDetails)
                    {
                        // Only the site equal to SiteDetails[0] raises its status update with the
                        // flag set to true; the rest pass false.
                        if (this.liveCompareSettings.SiteDetails[0] == site)
                        {
                            this.TaskRunnerEventSource.OnTaskRunnerStatusUpdate(true, site.SourceSite.URL, "Collecting Agent Details", 0x0uL, 0x0uL, 0x0uL, 0x0uL, 0x0uL, 0x0uL, 0x0uL, 0x0uL, 0x0uL, "", 0, 0);
                        }
                        else
                        {
                            this.TaskRunnerEventSource.OnTaskRunnerStatusUpdate(false, site.SourceSite.URL, "Collecting Agent Details", 0x0uL, 0x0uL, 0x0uL, 0x0uL, 0x0uL, 0x0uL, 0x0uL, 0x0uL, 0x0uL, "", 0, 0);
                        }
                        // Each site gets its own message built the same way as the single-site
                        // one, but with that site's job id in the header.
                        XElement siteMessage = new XElement("AgentMessage", new object[] { new XElement("Header", new object[] { new XElement("JobId", jobIds[index]), new XElement("Version", "1.0") }), new XElement("Body", "") });
                        XElement siteBody = siteMessage.Elements("Body").First<XElement>();
                        siteBody.Add(new XElement("Job", new XAttribute("Name", "")));
                        siteBody.Add(new XElement("Scope", ""));
                        siteBody.Add(new XElement("JobType", ""));
                        siteBody.Add(new XElement("ReportName", ""));
                        siteBody.Add(new XElement("DirectoryServerName", ""));
                        siteBody.Add(new XElement("Exceptional", ""));
                        siteBody.Add(new XElement("User", site.SourceSite.UserId));
                        XElement siteScopeElement = siteBody.Elements("Scope").First<XElement>();
                        XElement siteJobElement = siteBody.Elements("Job").First<XElement>();
                        XElement siteJobTypeElement = siteBody.Elements("JobType").First<XElement>();
                        siteBody.Elements("Exceptional").First<XElement>();
                        XElement siteDirectoryServerElement = siteBody.Elements("DirectoryServerName").First<XElement>();
                        XElement siteReportNameElement = siteBody.Elements("ReportName").First<XElement>();
                        ConfigurationSettings siteSettings = ConfigurationSettings.CreateInstance(false);
                        // The configuration instance is created afresh for every site, so each
                        // message reads the current AD server name.
                        siteDirectoryServerElement.Value = siteSettings.ADSettings.ADServerName;
                        // Scopes 0 and 1 match the single-site branch. Scope 2 always builds a
                        // Get-SiteCollection job tagged with isSource, IsRootWeb and WebId, with
                        // no jobType refinement. Scope 3 builds a List job tagged with isSource.
                        switch (site.SourceSite.Scope)
                        {
                            case 0:
                                siteJobElement.Attribute("Name").Value = "Get-All";
                                siteScopeElement.Value = "Full";
                                siteJobTypeElement.Value = "FullInventory";
                                siteReportNameElement.Value = "blank";
                                break;

                            case 1:
                                siteJobElement.Attribute("Name").Value = "Get-WebApplication";
                                siteJobTypeElement.Value = "FullInventory";
                                siteReportNameElement.Value = "blank";
                                siteJobElement.SetAttributeValue("SiteURL", site.SourceSite.URL);
                                siteScopeElement.Value = "WebApplication";
                                break;

                            case 2:
                                siteJobElement.Attribute("Name").Value = "Get-SiteCollection";
                                siteJobTypeElement.Value = "SiteCollection";
                                siteReportNameElement.Value = "blank";
                                siteJobElement.SetAttributeValue("isSource", site.isSource);
                                siteJobElement.SetAttributeValue("IsRootWeb", site.SourceSite.IsRootWeb);
                                siteJobElement.SetAttributeValue("WebId", site.SourceSite.WebId);
                                siteJobElement.SetAttributeValue("SiteURL", site.SourceSite.URL);
                                siteScopeElement.Value = "SiteCollection";
                                break;

                            case 3:
                                siteJobElement.Attribute("Name").Value = "Get-List";
                                siteJobTypeElement.Value = "List";
                                siteReportNameElement.Value = "blank";
                                siteJobElement.SetAttributeValue("isSource", site.isSource);
                                siteJobElement.SetAttributeValue("SiteURL", site.SourceSite.URL);
                                siteJobElement.SetAttributeValue("WebId", site.SourceSite.WebId);
                                siteJobElement.SetAttributeValue("UserId", site.SourceSite.UserId);
                                siteJobElement.SetAttributeValue("ListId", site.SourceSite.ListId);
                                siteScopeElement.Value = "List";
                                break;
                        }
                        // Settings comes straight from each site's own InventoryCustomization,
                        // since this switch never changes it.
                        siteBody.Add(new XElement("Settings", site.InventoryCustomization.Settings));
                        XDocument siteDocument = new XDocument();
                        siteDocument.Add(siteMessage);
                        Stream siteStream = new MemoryStream();
                        siteDocument.Save(siteStream);
                        StreamReader siteReader = new StreamReader(siteStream);
                        siteReader.ReadToEnd();
                        siteStream.Position = 0L;
                        try
                        {
                            using (Binding binding = new Binding())
                            {
                                // A Snapshot with IsCompleted false and the site's job id is
                                // recorded only after ProcessMessage returns, so a failed send
                                // leaves no entry. Convert.ToInt32 throws on a non-numeric id, and
                                // the handler below treats that like a send failure.
                                binding.CreateProxy(site.SourceAgent.AgentName, site.SourceAgent.AgentPortNumber).ProcessMessage(siteStream);
                                Pelvera.SPInsight.Core.Models.Snapshot item = new Pelvera.SPInsight.Core.Models.Snapshot
                                {
                                    IsCompleted = false,
                                    JobID = Convert.ToInt32(jobIds[index])
                                };
                                this.liveCompare.SnapshotDetails.Add(item);
                            }
                        }
                        catch (Exception exception)
                        {
                            Application.Exit();
                            MessageBox.Show("Task has stopped due to:\n" + exception.Message, "Dockit SharePoint Manager", MessageBoxButtons.OK);
                        }
                        // index advances for every site, failed or not, keeping the ids aligned
                        // with site positions.
                        index++;
                    }
                }
            }
            catch (Exception exception2)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskRunner", "GenerateMessage", exception2.Message);
                result = RunTaskResult.Incomplete;
            }
            return result;
        }

        /// <summary>
        /// Collects inventory rows directly from SharePoint for the loaded task. It returns
        /// InProgress when collection finishes. A failure to read history, resolve the credential,
        /// connect or resolve the list is logged and returns Incomplete. The individual collectors
        /// log their own errors and do not change the result.
        /// </summary>
        private RunTaskResult CollectInventoryReports()
        {
            RunTaskResult result = RunTaskResult.InProgress;
            try
            {
                string connectMessage = "";
                XPathDocument document = new XPathDocument(this.activityLogPath + @"\TaskHistory.xml");
                XPathNavigator navigator = document.CreateNavigator();
                // Every collector receives this same job id through Convert.ToInt32, so a
                // non-numeric JobId throws before any rows are written.
                string jobId = XPathDocumentExtension.GetValue(navigator, @"//TaskHistory/@JobId");
                this.TaskRunnerEventSource.OnTaskRunnerStatusUpdate(this.taskSettings.SourceSite.URL, "Collecting Report Details", 0x0uL, 0x0uL, 0x0uL, 0x0uL, 0x0uL, 0x0uL, 0x0uL, 0x0uL, 0x0uL, "", 0, 0);
                // The stored profile credential of the source site's domain user is cast to
                // NetworkCredential. The request manager built from it is kept in spRequest for
                // the collectors. Connect writes any message into connectMessage, which is not
                // examined here.
                NetworkCredential credential = (NetworkCredential)ProfileManagerBase.GetNetworkCredential(this.taskSettings.SourceSite.DomainUserName);
                this.spRequest = new HttpRequestManager(credential, this.getRemotingUri(), this.taskSettings.SourceSite.AuthenticationMode);
                Pelvera.SharePoint.Remoting.SPWeb web = this.spRequest.Connect(this.taskSettings.SourceSite.URL, ref connectMessage, null);
                // TaskName selects the collector. A name matching none of the three cases collects
                // nothing but still reaches the completion step below.
                switch (this.taskSettings.TaskName)
                {
                    case "Site Inventory":
                        this.CollectSiteInventory(web, Convert.ToInt32(jobId));
                        break;

                    case "List Inventory":
                        {
                            Pelvera.SharePoint.Remoting.SPList list = null;
                            // With report scope 1 the single list named by SourceSite.ListId is
                            // looked up first. A ListId that is not a GUID makes new Guid throw,
                            // ending this method with Incomplete; under other scopes the list
                            // stays null.
                            if (this.taskSettings.ReportInfo.reportScope == 1)
                            {
                                list = web.Lists[new Guid(this.taskSettings.SourceSite.ListId)];
                            }
                            this.CollectListInventory(list, web, Convert.ToInt32(jobId));
                            break;
                        }

                    case "List Item Inventory":
                        {
                            Pelvera.SharePoint.Remoting.SPList itemList = null;
                            if (this.taskSettings.ReportInfo.reportScope == 1)
                            {
                                itemList = web.Lists[new Guid(this.taskSettings.SourceSite.ListId)];
                            }
                            this.CollectListItemInventory(itemList, web, Convert.ToInt32(jobId));
                            break;
                        }
                }
                Convert.ToInt32(jobId);
                string taskType = this.taskSettings.TaskType;
                // Reports completion, then waits until only one thread of this process is in the
                // Running state before exiting. The loop has no sleep and ends once Exit has been
                // called.
                if (taskType == "T111")
                {
                    // History is marked Completed and a 100 of 100 status is raised before the
                    // wait begins, so listeners see completion while the wait runs.
                    this.TaskRunnerEventSource.OnUpdatingTaskHistory("Completed", null);
                    this.TaskRunnerEventSource.OnTaskRunnerStatusUpdate("DataCollection Completed", "", "", 100, 100);
                    while (true)
                    {
                        // The count is rebuilt from zero on every pass from a fresh snapshot of
                        // this process's threads and their operating-system states.
                        int runningThreads = 0;
                        Process.GetCurrentProcess();
                        ProcessThreadCollection threads = Process.GetCurrentProcess().Threads;
                        foreach (ProcessThread thread in threads)
                        {
                            if (thread.ThreadState == ThreadState.Running)
                            {
                                runningThreads++;
                            }
                        }
                        if (runningThreads == 1)
                        {
                            Application.Exit();
                            break;
                        }
                    }
                }
            }
            catch (Exception exception)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskRunner", "CollectInventoryReports", exception.Message);
                result = RunTaskResult.Incomplete;
            }
            return result;
        }

        /// <summary>
        /// Report scope decides breadth. Scope 1 inventories only the given list and 2 every list
        /// of this web. Scope 3 covers every list of this web and, by recursion with a null list,
        /// of each subweb at every depth. Any other scope writes nothing. Webs whose version family
        /// is SP2003 are skipped in every mode.
        /// </summary>
        private void CollectListInventory(Pelvera.SharePoint.Remoting.SPList list, Pelvera.SharePoint.Remoting.SPWeb webapplication, int jobId)
        {
            try
            {
                if (this.taskSettings.ReportInfo.reportScope == 1)
                {
                    // A null list, as passed when the caller resolved none, makes scope 1 write
                    // nothing.
                    if ((list != null) && (webapplication.Version.Family != SPVersionFamily.SP2003))
                    {
                        this.GetAllListInventoryCSOM(list, webapplication, jobId);
                    }
                }
                else if (this.taskSettings.ReportInfo.reportScope == 2)
                {
                    foreach (Pelvera.SharePoint.Remoting.SPList current in webapplication.Lists)
                    {
                        if (webapplication.Version.Family != SPVersionFamily.SP2003)
                        {
                            this.GetAllListInventoryCSOM(current, webapplication, jobId);
                        }
                    }
                }
                else if (this.taskSettings.ReportInfo.reportScope == 3)
                {
                    foreach (Pelvera.SharePoint.Remoting.SPList current in webapplication.Lists)
                    {
                        if (webapplication.Version.Family != SPVersionFamily.SP2003)
                        {
                            this.GetAllListInventoryCSOM(current, webapplication, jobId);
                        }
                    }
                    // The recursive call passes null for the list, which scope 3 never reads. Each
                    // subweb's call has its own handler, so one failing subweb does not stop its
                    // siblings.
                    if (webapplication.Webs.Count > 0)
                    {
                        foreach (Pelvera.SharePoint.Remoting.SPWeb web in webapplication.Webs)
                        {
                            this.CollectListInventory(null, web, jobId);
                        }
                    }
                }
            }
            catch (Exception exception)
            {
                // An exception while enumerating this web's lists or subwebs abandons the rest of
                // this web. Errors inside a single list are already handled by
                // GetAllListInventoryCSOM and do not reach here.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskRunnerCore", "GetAllListInventoryCSOM", exception.Message);
            }
        }

        /// <summary>
        /// Applies the same scope rules as CollectListInventory but writes per-item rows through
        /// CollectListItemInventoryIntoDB. Scope 1 covers the given list and 2 every list of this
        /// web. Scope 3 covers every list here and in all nested subwebs. SP2003 webs are skipped.
        /// </summary>
        private void CollectListItemInventory(Pelvera.SharePoint.Remoting.SPList splist, Pelvera.SharePoint.Remoting.SPWeb webapplication, int jobId)
        {
            try
            {
                if (this.taskSettings.ReportInfo.reportScope == 1)
                {
                    if ((splist != null) && (webapplication.Version.Family != SPVersionFamily.SP2003))
                    {
                        this.CollectListItemInventoryIntoDB(splist, webapplication, jobId);
                    }
                }
                else if (this.taskSettings.ReportInfo.reportScope == 2)
                {
                    foreach (Pelvera.SharePoint.Remoting.SPList current in webapplication.Lists)
                    {
                        if (webapplication.Version.Family != SPVersionFamily.SP2003)
                        {
                            this.CollectListItemInventoryIntoDB(current, webapplication, jobId);
                        }
                    }
                }
                else if (this.taskSettings.ReportInfo.reportScope == 3)
                {
                    foreach (Pelvera.SharePoint.Remoting.SPList current in webapplication.Lists)
                    {
                        if (webapplication.Version.Family != SPVersionFamily.SP2003)
                        {
                            this.CollectListItemInventoryIntoDB(current, webapplication, jobId);
                        }
                    }
                    // Recursion passes a null list and relies on scope 3 still being set, so every
                    // nested level enumerates its own lists.
                    if (webapplication.Webs.Count > 0)
                    {
                        foreach (Pelvera.SharePoint.Remoting.SPWeb web in webapplication.Webs)
                        {
                            this.CollectListItemInventory(null, web, jobId);
                        }
                    }
                }
            }
            catch (Exception exception)
            {
                // Failures while enumerating this web are logged and end this web's scan only;
                // per-list failures are caught inside the writer.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskRunnerCore", "GetAllListInventoryCSOM", exception.Message);
            }
        }

        /// <summary>
        /// Summarises File_x0020_Type values over the loaded items: distinct non-empty types in
        /// first-seen order, each with its count, then an Others count for items without a type.
        /// Items typed docx, docx and pdf plus one untyped item give docx: 2; pdf: 1; Others: 1. An
        /// empty collection gives an empty string, and a null one throws in the first loop and is
        /// logged, also giving an empty string.
        /// </summary>
        private string GetListItemFileTypes(ListItemCollection items, string url)
        {
            string fileTypes = "";
            try
            {
                int countedItems = 0;
                List<string> typeNames = new List<string>();
                foreach (ListItem item in items)
                {
                    // The first pass collects distinct non-empty type names; Contains keeps the
                    // first occurrence only, so output order follows item order.
                    if (((item["File_x0020_Type"] != null) && !string.IsNullOrEmpty(item["File_x0020_Type"].ToString())) && !typeNames.Contains(item["File_x0020_Type"].ToString()))
                    {
                        typeNames.Add(item["File_x0020_Type"].ToString());
                    }
                }
                int typeCount;
                if (typeNames.Count != 0)
                {
                    foreach (string typeName in typeNames)
                    {
                        try
                        {
                            if (typeName != null)
                            {
                                typeCount = 0;
                                if (items != null)
                                {
                                    // The second pass recounts the whole collection for each type,
                                    // so the work grows with the number of types times the number
                                    // of items.
                                    foreach (ListItem typedItem in items)
                                    {
                                        // Items with a null type do not match and land in Others.
                                        if ((typedItem["File_x0020_Type"] != null) && (typedItem["File_x0020_Type"].ToString() == typeName))
                                        {
                                            typeCount++;
                                        }
                                    }
                                }
                                fileTypes = fileTypes + typeName + ": " + typeCount.ToString() + "; ";
                                // countedItems accumulates the typed items so Others can be
                                // derived as the remainder of items.Count.
                                countedItems += typeCount;
                                typeCount = 0;
                            }
                        }
                        catch (Exception exception)
                        {
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskRunnerCore", "GetListItemFileTypes", exception.Message);
                        }
                    }
                }
                // Others is appended only when some items lack a type. When every item is typed,
                // the string ends with the separator of its last entry, as in docx: 2; with a
                // trailing space.
                if ((items.Count != 0) && ((items.Count - countedItems) != 0))
                {
                    fileTypes = fileTypes + "Others: " + (items.Count - countedItems).ToString();
                }
            }
            catch (Exception exception2)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskRunnerCore", "GetListItemFileTypes", exception2.Message);
            }
            return fileTypes;
        }

        /// <summary>
        /// Writes one ReportListItemInventory row per item, role assignment and role definition
        /// bound to it. An item with two assignments holding one and two definitions yields three
        /// rows. Each row is saved on its own, and nested handlers let a bad row, assignment or
        /// item be logged and skipped while the rest continue. A null list writes nothing.
        /// </summary>
        private void CollectListItemInventoryIntoDB(Pelvera.SharePoint.Remoting.SPList list, Pelvera.SharePoint.Remoting.SPWeb web, int jobId)
        {
            Pelvera.SharePoint.Remoting.SPList webApplicationList = list;
            try
            {
                ClientContext context = null;
                Microsoft.SharePoint.Client.List targetList = null;
                string itemUrl = "";
                // A web that already carries a client context reuses it. Otherwise spRequest
                // builds one for the web's URL, which requires CollectInventoryReports to have set
                // spRequest.
                if (web.ClientContext == null)
                {
                    context = this.spRequest.CreateClientContext(web.Url);
                }
                else
                {
                    context = web.ClientContext;
                }
                if (webApplicationList != null)
                {
                    // When the remoting list has no CSOM list attached, the web's lists are loaded
                    // and matched by ID. No match leaves targetList null, and GetItems then throws
                    // into the outer handler, so that list writes nothing.
                    if (webApplicationList.CSOMList == null)
                    {
                        context.Load<Web>(context.Web, new Expression<Func<Web, object>>[] { m => m.Lists });
                        context.ExecuteQuery();
                        targetList = context.Web.Lists.Where<Microsoft.SharePoint.Client.List>(m => m.Id == webApplicationList.ID).FirstOrDefault<Microsoft.SharePoint.Client.List>();
                    }
                    else
                    {
                        targetList = webApplicationList.CSOMList;
                    }
                    // The CAML view only orders by ID and sets no row limit or filter, so every
                    // item the server returns arrives in one collection.
                    CamlQuery query = new CamlQuery {
                        ViewXml = "<View><Query><OrderBy><FieldRef Name='ID'/></OrderBy></Query></View>"
                    };
                    ListItemCollection items = targetList.GetItems(query);
                    context.Load<ListItemCollection>(items, new Expression<Func<ListItemCollection, object>>[0]);
                    context.ExecuteQuery();
                    if (items.Count > 0)
                    {
                        foreach (ListItem listItem in items)
                        {
                            try
                            {
                                // Each item costs its own round trip for display name, file
                                // timestamps, existence, length and role assignments, and each
                                // assignment below costs another.
                                context.Load<ListItem>(listItem, new Expression<Func<ListItem, object>>[] { m => m.DisplayName, m => m.FileSystemObjectType, m => m.Id, m => m.File.TimeCreated, m => m.File.TimeLastModified, m => m.File.Exists, m => m.File.Length, m => m.RoleAssignments, m => m.HasUniqueRoleAssignments });
                                context.ExecuteQuery();
                                string fileSizeInMB = "";
                                string fileType = "";
                                // Only document, XML form and picture libraries read file size and
                                // type. Other lists still get an item URL but keep an empty
                                // FileType and no FileSizeinMB.
                                if (this.CanGetVersion(targetList))
                                {
                                    // The item URL keeps only the scheme, host and port of the web
                                    // URL and appends the item's FileRef value.
                                    itemUrl = new Uri(web.Url).GetLeftPart(UriPartial.Authority) + listItem["FileRef"].ToString();
                                    if (listItem.File.Exists)
                                    {
                                        double fileLength = Convert.ToDouble(listItem.File.Length);
                                        // Length in bytes is divided by 1048576 and rounded to
                                        // three decimals: 2621440 bytes become 2.5, and a missing
                                        // file leaves the size empty.
                                        fileSizeInMB = Math.Round((double)(fileLength / 1048576.0), 3).ToString();
                                    }
                                    // A null File_x0020_Type leaves fileType empty.
                                    if ((listItem["File_x0020_Type"] != null) && !string.IsNullOrEmpty(listItem["File_x0020_Type"].ToString()))
                                    {
                                        fileType = listItem["File_x0020_Type"].ToString();
                                    }
                                }
                                else
                                {
                                    itemUrl = new Uri(web.Url).GetLeftPart(UriPartial.Authority) + listItem["FileRef"].ToString();
                                }
                                // One SharePointContext serves all rows of this item and is
                                // disposed when the item is done.
                                using (SharePointContext dbContext = new SharePointContext(this.dbConnectionString.GetConnectionString()))
                                {
                                    foreach (Microsoft.SharePoint.Client.RoleAssignment assignment in listItem.RoleAssignments)
                                    {
                                        context.Load<Microsoft.SharePoint.Client.RoleAssignment>(assignment, new Expression<Func<Microsoft.SharePoint.Client.RoleAssignment, object>>[] { m => m.RoleDefinitionBindings, m => m.Member.LoginName, m => m.Member.Title });
                                        context.ExecuteQuery();
                                        try
                                        {
                                            foreach (Microsoft.SharePoint.Client.RoleDefinition definition in assignment.RoleDefinitionBindings)
                                            {
                                                try
                                                {
                                                    // Author, Editor, FileDirRef and _UIVersionString
                                                    // are read with ToString. A null value throws here,
                                                    // and only that row is skipped by the innermost
                                                    // handler. ListName comes from the remoting list's
                                                    // Title.
                                                    ReportListItemInventory inventory = new ReportListItemInventory {
                                                        ListName = list.Title,
                                                        ListItemURL = itemUrl,
                                                        ListItemID = listItem.Id.ToString(),
                                                        ListItemTitle = listItem.DisplayName,
                                                        Author = listItem["Author"].ToString(),
                                                        CreatedDate = listItem.File.TimeCreated,
                                                        Editor = listItem["Editor"].ToString(),
                                                        ModifiedDate = listItem.File.TimeLastModified,
                                                        FileDirectory = listItem["FileDirRef"].ToString(),
                                                        FileType = fileType,
                                                        Version = listItem["_UIVersionString"].ToString()
                                                    };
                                                    if (this.CanGetVersion(targetList))
                                                    {
                                                        inventory.FileSizeinMB = fileSizeInMB;
                                                    }
                                                    // PermissionType reflects the item's own
                                                    // HasUniqueRoleAssignments, repeated on each of its
                                                    // rows.
                                                    if (listItem.HasUniqueRoleAssignments)
                                                    {
                                                        inventory.PermissionType = "Unique";
                                                    }
                                                    else
                                                    {
                                                        inventory.PermissionType = "Inherited";
                                                    }
                                                    inventory.PermissionLevels = definition.Name;
                                                    inventory.GroupsOrUsers = assignment.Member.LoginName;
                                                    inventory.DisplayName = assignment.Member.Title;
                                                    inventory.jobId = jobId;
                                                    // SaveChanges after each Add commits rows one at a
                                                    // time, so rows written before a later failure stay
                                                    // in the database.
                                                    dbContext.ReportListItemInventories.Add(inventory);
                                                    dbContext.SaveChanges();
                                                }
                                                catch (Exception exception)
                                                {
                                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskRunnerCore", "CollectListItemInventoryIntoDB()", exception.Message);
                                                }
                                            }
                                        }
                                        catch (Exception exception2)
                                        {
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskRunnerCore", "CollectListItemInventoryIntoDB()", exception2.Message);
                                        }
                                    }
                                }
                            }
                            catch (Exception exception3)
                            {
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskRunnerCore", "CollectListItemInventoryIntoDB()", exception3.Message);
                            }
                        }
                    }
                }
            }
            catch (Exception exception4)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskRunnerCore", "CollectListItemInventoryIntoDB", exception4.Message);
            }
        }

        /// <summary>
        /// Returns true only for document libraries, XML form libraries and picture libraries. The
        /// list template, web part and web template catalogs, template id 212 and every other
        /// template return false. The cast reads BaseTemplate, so the list must have that property
        /// loaded before the call.
        /// </summary>
        private bool CanGetVersion(Microsoft.SharePoint.Client.List list)
        {
            Pelvera.SharePoint.Remoting.SPListTemplateType baseTemplate = (Pelvera.SharePoint.Remoting.SPListTemplateType)list.BaseTemplate;
            if ((baseTemplate == Pelvera.SharePoint.Remoting.SPListTemplateType.ListTemplateCatalog) || (baseTemplate == Pelvera.SharePoint.Remoting.SPListTemplateType.WebPartCatalog) || (baseTemplate == Pelvera.SharePoint.Remoting.SPListTemplateType.WebTemplateCatalog))
            {
                return false;
            }
            if ((int)baseTemplate == 212)
            {
                return false;
            }
            if ((baseTemplate == Pelvera.SharePoint.Remoting.SPListTemplateType.DocumentLibrary) || (baseTemplate == Pelvera.SharePoint.Remoting.SPListTemplateType.XMLForm) || (baseTemplate == Pelvera.SharePoint.Remoting.SPListTemplateType.PictureLibrary))
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Writes one ReportListInventory row per role assignment of the list and per role
        /// definition bound to it. Each row carries the list's title, URL, dates, template, base
        /// type, item count, column count and file type summary. A null list writes nothing, and
        /// any failure ends this list with a logged message while keeping rows already saved.
        /// </summary>
        private void GetAllListInventoryCSOM(Pelvera.SharePoint.Remoting.SPList list, Pelvera.SharePoint.Remoting.SPWeb web, int jobId)
        {
            Pelvera.SharePoint.Remoting.SPList webApplicationList = list;
            try
            {
                ClientContext context = null;
                Microsoft.SharePoint.Client.List targetList = null;
                // As in the item writer, a web without its own client context gets one from
                // spRequest, so spRequest must be set first.
                if (web.ClientContext == null)
                {
                    context = this.spRequest.CreateClientContext(web.Url);
                }
                else
                {
                    context = web.ClientContext;
                }
                if (webApplicationList != null)
                {
                    // An unmatched ID leaves targetList null, and the Load below then throws into
                    // the handler, so nothing is written for that list.
                    if (webApplicationList.CSOMList == null)
                    {
                        context.Load<Web>(context.Web, new Expression<Func<Web, object>>[] { m => m.Lists });
                        context.ExecuteQuery();
                        targetList = context.Web.Lists.Where<Microsoft.SharePoint.Client.List>(m => m.Id == webApplicationList.ID).FirstOrDefault<Microsoft.SharePoint.Client.List>();
                    }
                    else
                    {
                        targetList = webApplicationList.CSOMList;
                    }
                    string listTitle = webApplicationList.Title;
                    // listUrl is the web URL followed by the DefaultViewUrl string held by the
                    // remoting list.
                    string listUrl = web.Url + webApplicationList.DefaultViewUrl;
                    // These properties are loaded in one query before any row is built, since the
                    // row fields below read them from targetList.
                    Expression<Func<Microsoft.SharePoint.Client.List, object>>[] expressions = new Expression<Func<Microsoft.SharePoint.Client.List, object>>[] { m => m.RoleAssignments, m => m.HasUniqueRoleAssignments, m => m.Fields, m => m.Title, m => m.DefaultViewUrl, m => m.Created, m => m.LastItemModifiedDate, m => m.BaseType, m => m.BaseTemplate, m => m.ItemCount };
                    context.Load<Microsoft.SharePoint.Client.List>(targetList, expressions);
                    context.ExecuteQuery();
                    using (SharePointContext dbContext = new SharePointContext(this.dbConnectionString.GetConnectionString()))
                    {
                        foreach (Microsoft.SharePoint.Client.RoleAssignment assignment in targetList.RoleAssignments)
                        {
                            context.Load<Microsoft.SharePoint.Client.RoleAssignment>(assignment, new Expression<Func<Microsoft.SharePoint.Client.RoleAssignment, object>>[] { m => m.RoleDefinitionBindings, m => m.Member.LoginName, m => m.Member.Title });
                            context.ExecuteQuery();
                            CamlQuery query = new CamlQuery {
                                ViewXml = "<View><Query><OrderBy><FieldRef Name='ID'/></OrderBy></Query></View>"
                            };
                            // The item query sits inside the assignment loop, so items are
                            // reloaded once per assignment, and the file type summary is
                            // recomputed for every row.
                            ListItemCollection items = targetList.GetItems(query);
                            context.Load<ListItemCollection>(items, new Expression<Func<ListItemCollection, object>>[0]);
                            context.ExecuteQuery();
                            foreach (Microsoft.SharePoint.Client.RoleDefinition definition in assignment.RoleDefinitionBindings)
                            {
                                // Casting BaseTemplate to the remoting template enum and
                                // converting it to a string gives the enum member name for defined
                                // values and the plain number otherwise.
                                ReportListInventory inventory = new ReportListInventory {
                                    ListTitle = listTitle,
                                    ListUrl = listUrl,
                                    CreatedDate = targetList.Created,
                                    ModifiedDate = targetList.LastItemModifiedDate,
                                    Description = targetList.Description,
                                    ListTemplate = Convert.ToString((Pelvera.SharePoint.Remoting.SPListTemplateType)targetList.BaseTemplate),
                                    BaseType = targetList.BaseType.ToString(),
                                    NumberOfListItems = targetList.ItemCount
                                };
                                // PermissionType follows the list's own HasUniqueRoleAssignments
                                // and is the same on every row of the list.
                                if (targetList.HasUniqueRoleAssignments)
                                {
                                    inventory.PermissionType = "Unique";
                                }
                                else
                                {
                                    inventory.PermissionType = "Inherited";
                                }
                                inventory.jobId = jobId;
                                inventory.PermissionLevels = definition.Name;
                                inventory.GroupsOrUsers = assignment.Member.LoginName;
                                inventory.DisplayName = assignment.Member.Title;
                                inventory.FileType = this.GetListItemFileTypes(items, listUrl);
                                inventory.NumberOfColumns = targetList.Fields.Count;
                                dbContext.ReportListInventories.Add(inventory);
                                dbContext.SaveChanges();
                            }
                        }
                    }
                }
            }
            catch (Exception exception)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskRunnerCore", "CollectListInventoryIntoDB", exception.Message);
            }
        }

        /// <summary>
        /// Inventories a web and, only under report scope 2, every subweb recursively. Webs of the
        /// SP2003 family are read through the remoting web's own collections instead of CSOM. A
        /// null web is ignored. Scope 2 means recursive here, while the list collectors recurse
        /// under scope 3.
        /// </summary>
        private void CollectSiteInventory(Pelvera.SharePoint.Remoting.SPWeb web, int jobId)
        {
            try
            {
                if (web != null)
                {
                    if (web.Version.Family != SPVersionFamily.SP2003)
                    {
                        this.GetAllSiteInventoryCSOM(web, jobId);
                    }
                    else
                    {
                        this.CollectSiteInventoryIntoDBSOAP(web, jobId);
                    }
                    if ((this.taskSettings.ReportInfo.reportScope == 2) && (web.Webs.Count > 0))
                    {
                        foreach (Pelvera.SharePoint.Remoting.SPWeb subWeb in web.Webs)
                        {
                            // Each recursive call has its own handler, so a failing subweb is
                            // logged without stopping the remaining ones.
                            this.CollectSiteInventory(subWeb, jobId);
                        }
                    }
                }
            }
            catch (Exception exception)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskRunnerCore", "GetAllSiteInventory", exception.Message);
            }
        }

        /// <summary>
        /// Writes ReportSiteInventory rows from the remoting web: one per user permission and role,
        /// then one per site group and role. All rows share the same title, URL, description and
        /// counts. CreatedDate and ModifiedDate take the current time when each row is built, not
        /// dates read from the site.
        /// </summary>
        private void CollectSiteInventoryIntoDBSOAP(Pelvera.SharePoint.Remoting.SPWeb web, int jobId)
        {
            try
            {
                string title = web.Title;
                string url = web.Url;
                // These four preparation calls run before the counts and loops below read
                // UserGroupCollection and UserPermissions.
                web.InitializeSiteUserGroupTable();
                web.LoadSiteUserGroupTable(false);
                web.PrepareSiteGroups();
                web.PrepareRoleDefinitions();
                using (SharePointContext context = new SharePointContext(this.dbConnectionString.GetConnectionString()))
                {
                    // Counts are taken once, so every row of this web repeats the same figures.
                    int fieldCount = web.Fields.Count;
                    int subWebCount = web.Webs.Count;
                    int listCount = web.Lists.Count;
                    int groupCount = web.UserGroupCollection.Count;
                    int contentTypeCount = web.ContentTypes.Count;
                    foreach (Pelvera.SharePoint.Remoting.SharePointUser user in web.UserPermissions)
                    {
                        foreach (Pelvera.SharePoint.Remoting.SPRoleDefinition definition in user.AssociatedRoles)
                        {
                            ReportSiteInventory inventory = new ReportSiteInventory {
                                SiteTitle = title,
                                SiteUrl = url,
                                CreatedDate = DateTime.Now,
                                ModifiedDate = DateTime.Now,
                                Description = web.Description,
                                NumberOfColumns = fieldCount,
                                NumberOfSubWebs = subWebCount,
                                NumberOfLists = listCount,
                                NumberOfGroups = groupCount,
                                NumberOfContentTypes = contentTypeCount
                            };
                            if (web.HasUniqueSecurity)
                            {
                                inventory.PermissionType = "Unique";
                            }
                            else
                            {
                                inventory.PermissionType = "Inherited";
                            }
                            inventory.jobId = jobId;
                            inventory.PermissionLevels = definition.Name;
                            inventory.GroupsOrUsers = user.LoginName;
                            inventory.DisplayName = user.Name;
                            context.ReportSiteInventories.Add(inventory);
                            context.SaveChanges();
                        }
                    }
                    // Group rows use the group name for both GroupsOrUsers and DisplayName.
                    foreach (Pelvera.SharePoint.Remoting.SPUserGroup group in web.UserGroupCollection)
                    {
                        foreach (Pelvera.SharePoint.Remoting.SPRoleDefinition groupDefinition in group.AssociatedRoles)
                        {
                            ReportSiteInventory groupInventory = new ReportSiteInventory {
                                SiteTitle = title,
                                SiteUrl = url,
                                CreatedDate = DateTime.Now,
                                ModifiedDate = DateTime.Now,
                                Description = web.Description,
                                NumberOfColumns = fieldCount,
                                NumberOfSubWebs = subWebCount,
                                NumberOfLists = listCount,
                                NumberOfGroups = groupCount,
                                NumberOfContentTypes = contentTypeCount
                            };
                            if (web.HasUniqueSecurity)
                            {
                                groupInventory.PermissionType = "Unique";
                            }
                            else
                            {
                                groupInventory.PermissionType = "Inherited";
                            }
                            groupInventory.jobId = jobId;
                            groupInventory.PermissionLevels = groupDefinition.Name;
                            groupInventory.GroupsOrUsers = group.Name;
                            groupInventory.DisplayName = group.Name;
                            context.ReportSiteInventories.Add(groupInventory);
                            context.SaveChanges();
                        }
                    }
                }
            }
            catch (Exception exception)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskRunnerCore", "CollectSiteInventoryIntoDBSOAP", exception.Message);
            }
        }

        /// <summary>
        /// Loads the web's description, dates, permissions and collections in a single query. It
        /// then writes one ReportSiteInventory row per role assignment and bound role definition.
        /// Counts come from the loaded AvailableFields, Webs, Lists, SiteGroups and
        /// AvailableContentTypes. Title and URL come from the remoting web, the other fields from
        /// the client context's Web.
        /// </summary>
        private void GetAllSiteInventoryCSOM(Pelvera.SharePoint.Remoting.SPWeb web, int jobId)
        {
            try
            {
                ClientContext context = null;
                string title = web.Title;
                string siteUrl = web.Url;
                if (web.ClientContext == null)
                {
                    context = this.spRequest.CreateClientContext(web.Url);
                }
                else
                {
                    context = web.ClientContext;
                }
                // Every property read in the row below must be listed here; reading one that was
                // not loaded raises an exception when the row is built.
                Expression<Func<Web, object>>[] expressions = new Expression<Func<Web, object>>[] { m => m.Description, m => m.HasUniqueRoleAssignments, m => m.Created, m => m.LastItemModifiedDate, m => m.RoleAssignments, m => m.RoleDefinitions, m => m.AvailableFields, m => m.Webs, m => m.Lists, m => m.SiteGroups, m => m.AvailableContentTypes };
                context.Load<Web>(context.Web, expressions);
                context.ExecuteQuery();
                using (SharePointContext dbContext = new SharePointContext(this.dbConnectionString.GetConnectionString()))
                {
                    foreach (Microsoft.SharePoint.Client.RoleAssignment assignment in context.Web.RoleAssignments)
                    {
                        // Bindings and member names need one more query per assignment before the
                        // inner loop can read them.
                        context.Load<Microsoft.SharePoint.Client.RoleAssignment>(assignment, new Expression<Func<Microsoft.SharePoint.Client.RoleAssignment, object>>[] { m => m.RoleDefinitionBindings, m => m.Member.LoginName, m => m.Member.Title });
                        context.ExecuteQuery();
                        foreach (Microsoft.SharePoint.Client.RoleDefinition definition in assignment.RoleDefinitionBindings)
                        {
                            ReportSiteInventory inventory = new ReportSiteInventory {
                                SiteTitle = title,
                                SiteUrl = siteUrl,
                                CreatedDate = context.Web.Created,
                                ModifiedDate = context.Web.LastItemModifiedDate,
                                Description = context.Web.Description,
                                NumberOfColumns = context.Web.AvailableFields.Count,
                                NumberOfSubWebs = context.Web.Webs.Count,
                                NumberOfLists = context.Web.Lists.Count,
                                NumberOfGroups = context.Web.SiteGroups.Count,
                                NumberOfContentTypes = context.Web.AvailableContentTypes.Count
                            };
                            if (context.Web.HasUniqueRoleAssignments)
                            {
                                inventory.PermissionType = "Unique";
                            }
                            else
                            {
                                inventory.PermissionType = "Inherited";
                            }
                            inventory.jobId = jobId;
                            inventory.PermissionLevels = definition.Name;
                            inventory.GroupsOrUsers = assignment.Member.LoginName;
                            inventory.DisplayName = assignment.Member.Title;
                            dbContext.ReportSiteInventories.Add(inventory);
                            dbContext.SaveChanges();
                        }
                    }
                }
            }
            catch (Exception exception)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskRunnerCore", "CollectSiteInventoryIntoDB", exception.Message);
            }
        }

        /// <summary>
        /// Constructs an AgentExceptionWriter without keeping a reference, so any effect comes from
        /// its constructor; RunTask calls it before sending agent messages on the T101 and
        /// live-compare paths.
        /// </summary>
        private void InitializeAgentExceptionWriter()
        {
            new AgentExceptionWriter();
        }

        /// <summary>
        /// Creates a broadcast callback around liveCompare and gives liveCompare an empty
        /// SnapshotDetails list. RunTask calls this before GenerateMessage, which appends to that
        /// list.
        /// </summary>
        private void CreateBroadCastService()
        {
            new BroadcastServiceCallback(this.liveCompare);
            this.liveCompare.SnapshotDetails = new BindingList<Pelvera.SPInsight.Core.Models.Snapshot>();
        }

        /// <summary>
        /// Dispatches by the base task type. T101 loads task settings and sends one agent message,
        /// and T111 loads task settings and collects inventory locally. T106 to T108 call
        /// GenerateMessage directly. Every other type loads live-compare settings for a multi-site
        /// send. Returns Started if an exception escapes before a dispatch result, otherwise the
        /// dispatch result.
        /// </summary>
        public RunTaskResult RunTask(string taskName, ref bool isScheduledRun)
        {
            this.currentTaskName = taskName;
            RunTaskResult result = RunTaskResult.Started;
            try
            {
                // Status is raised with each value of the first-site flag, so listeners for both
                // values receive the settings stage.
                this.TaskRunnerEventSource.OnTaskRunnerStatusUpdate(false, "", "Collecting Task Settings", 0x0uL, 0x0uL, 0x0uL, 0x0uL, 0x0uL, 0x0uL, 0x0uL, 0x0uL, 0x0uL, "", 0, 0);
                this.TaskRunnerEventSource.OnTaskRunnerStatusUpdate(true, "", "Collecting Task Settings", 0x0uL, 0x0uL, 0x0uL, 0x0uL, 0x0uL, 0x0uL, 0x0uL, 0x0uL, 0x0uL, "", 0, 0);
                // settingsPath is set by CreateTaskActivityPersistance, which must run before
                // RunTask.
                if (!ApplicationDataFolder.DoesFolderExistsInApplicationData(this.settingsPath))
                {
                    ApplicationDataFolder.CreateFolderInApplicationData(this.settingsPath);
                }
                if (base.TaskType == "T101")
                {
                    this.taskSettings = TaskSettings.CreateInstance(this.currentTaskName, base.TaskType);
                    // Saved credentials are fetched only for scheduled runs; interactive runs
                    // leave networkCredential and credentials unset.
                    if (isScheduledRun && this.taskSettings.SourceSite.SaveCredentials)
                    {
                        this.networkCredential = ProfileManagerBase.GetNetworkCredential(this.taskSettings.SourceSite.DomainUserName);
                        this.credentials = this.networkCredential;
                    }
                    this.InitializeAgentExceptionWriter();
                    // File.Copy without overwrite throws when Details.xml already exists in the
                    // settings folder. A repeated run in the same folder is therefore logged and
                    // returns Started without sending anything.
                    System.IO.File.Copy(this.taskSettings.TaskSettingsFile, this.settingsPath + @"\Details.xml");
                    result = this.GenerateMessage();
                }
                else if ((base.TaskType == "T106") || (base.TaskType == "T107") || (base.TaskType == "T108"))
                {
                    // No settings are loaded on this path. Because the type is not T101,
                    // GenerateMessage takes its multi-site branch, so liveCompareSettings must
                    // already be loaded on this instance.
                    result = this.GenerateMessage();
                }
                else if (base.TaskType == "T111")
                {
                    this.taskSettings = TaskSettings.CreateInstance(this.currentTaskName, base.TaskType);
                    if (isScheduledRun && this.taskSettings.SourceSite.SaveCredentials)
                    {
                        this.networkCredential = ProfileManagerBase.GetNetworkCredential(this.taskSettings.SourceSite.DomainUserName);
                        this.credentials = this.networkCredential;
                    }
                    System.IO.File.Copy(this.taskSettings.TaskSettingsFile, this.settingsPath + @"\Details.xml");
                    // Unlike the agent paths, no exception writer is set up before local
                    // collection.
                    result = this.CollectInventoryReports();
                }
                else
                {
                    this.liveCompareSettings = LiveCompareSettings.CreateInstance(this.currentTaskName, base.TaskType);
                    this.InitializeAgentExceptionWriter();
                    // CreateBroadCastService must reset SnapshotDetails before GenerateMessage
                    // adds one pending Snapshot per site sent.
                    this.CreateBroadCastService();
                    System.IO.File.Copy(this.liveCompareSettings.TaskSettingsFile, this.settingsPath + @"\Details.xml");
                    result = this.GenerateMessage();
                }
                // Reached only when the dispatch did not throw; progress is forced to 100
                // regardless of whether the result is InProgress or Incomplete.
                this.progressPercentage = 100;
            }
            catch (Exception exception)
            {
                // The task name is logged with the message so a failed run can be traced to its
                // task.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskRunner", "RunTask", new object[] { taskName, exception.Message });
            }
            return result;
        }

        /// <summary>
        /// Sets IsCancel and raises the cancel event with false. It returns false whether or not
        /// raising the event succeeds, and a failure is logged under the runtime type name.
        /// </summary>
        public bool CancelTask()
        {
            try
            {
                this.IsCancel = true;
                this.eventSource.OnTaskRunnerCancel(false);
                return false;
            }
            catch (Exception exception)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(base.GetType().ToString(), MethodBase.GetCurrentMethod().Name, exception.Message);
            }
            return false;
        }

        /// <summary>
        /// Posts a report request to the agent of the farm owning the report URL. The URL is
        /// URL-decoded first, the Job name follows the report category, and the message also
        /// carries the encrypted connection string. Nothing is caught here, so database, lookup or
        /// proxy errors reach the caller. When no agent server and port are found, the message is
        /// not sent.
        /// </summary>
        public void SendMessage(Pelvera.SPInsight.Core.Models.ReportProperties _reportProperties, int jobId)
        {
            _reportProperties.Url = HttpUtility.UrlDecode(_reportProperties.Url);
            DBConnectionString dbConnection = new DBConnectionString();
            string connectionString = dbConnection.GetConnectionString();
            // The connection string is encrypted, the fixed suffix appended, and the result
            // encrypted again. ConString carries that doubly encrypted value, while the local
            // connection keeps the plain string.
            string encryptedConnectionString = dbConnection.GetConnectionString();
            encryptedConnectionString = Models.Utility.Encrypt(encryptedConnectionString);
            encryptedConnectionString = Models.Utility.Encrypt(encryptedConnectionString + "SPINSIGHT");
            XElement content = new XElement("AgentMessage", new object[] { new XElement("Job", new XAttribute("Name", "")), new XElement("ReportName", _reportProperties.Name), new XElement("JobId", jobId), new XElement("ReportScope", _reportProperties.Scope), new XElement("Url", _reportProperties.Url), new XElement("DateRange", _reportProperties.DateRange), new XElement("NoOfDays", _reportProperties.Days), new XElement("StartDate", _reportProperties.StartDate), new XElement("EndDate", _reportProperties.EndDate), new XElement("ReportADUsers", _reportProperties.reportADUsers), new XElement("ReportADScope", _reportProperties.reportADScope), new XElement("ADServerName", _reportProperties.ADServerName), new XElement("ListTemplates", _reportProperties.ListTemplates), new XElement("IsLastVisitedDateNeeded", _reportProperties.isLastVisitedDateNeeded), new XElement("User", _reportProperties.UserId), new XElement("ConString", encryptedConnectionString) });
            XElement jobElement = content.Elements("Job").First<XElement>();
            // An unlisted category leaves the Job Name empty, but the message is still built and
            // sent.
            switch (_reportProperties.Category)
            {
                case "Configuration":
                    jobElement.Attribute("Name").Value = "Get-ConfigurationReports";
                    break;

                case "Usage":
                    jobElement.Attribute("Name").Value = "Get-UsageReports";
                    break;

                case "Security":
                    jobElement.Attribute("Name").Value = "Get-SecurityReports";
                    break;

                case "Policy":
                    jobElement.Attribute("Name").Value = "Get-PolicyReports";
                    break;

                case "Audit & Compliance":
                    jobElement.Attribute("Name").Value = "Get-AuditReports";
                    break;

                case "WebInstance":
                    jobElement.Attribute("Name").Value = "Get-WebInstanceID";
                    break;

                case "MigrationPlanning":
                    jobElement.Attribute("Name").Value = "Get-MigrationPlanning";
                    break;
            }
            using (SqlConnection connection = new SqlConnection(connectionString))
            {
                connection.Open();
                // For WebInstance requests ReportListOfURL is dropped if present and recreated
                // empty with an identity id and two URL columns, so earlier rows are gone before
                // the message is sent.
                if (_reportProperties.Category == "WebInstance")
                {
                    if (CommonFunctions.DoesTableExistsInDatabase("ReportListOfURL"))
                    {
                        new SqlCommand("drop table ReportListOfURL", connection).ExecuteNonQuery();
                    }
                    new SqlCommand("Create table ReportListOfURL ([id] int identity(1,1) , [URL] varchar(2500), [AbsoluteUrl] varchar(2500))", connection).ExecuteNonQuery();
                    connection.Close();
                }
            }
            XDocument document = new XDocument();
            document.Add(content);
            Stream messageBody = new MemoryStream();
            document.Save(messageBody);
            StreamReader reader = new StreamReader(messageBody);
            reader.ReadToEnd();
            // The stream is rewound after Save so the proxy reads the saved document from its
            // start.
            messageBody.Position = 0L;
            Binding binding = new Binding();
            string serverName = "";
            string port = "";
            SharePointContext context = new SharePointContext(connectionString);
            string reportUrl = _reportProperties.Url;
            // A site collection matches when its Url equals the report URL ignoring case, or when
            // the uppercased report URL starts with the stored Url. Rows are read without change
            // tracking.
            Expression<Func<ProvisionSiteCollection, bool>> predicate = m => (m.Url.ToUpper() == reportUrl.ToUpper()) || reportUrl.ToUpper().StartsWith(m.Url);
            List<ProvisionSiteCollection> siteCollections = context.ProvisionSiteCollections.AsNoTracking().Where<ProvisionSiteCollection>(predicate).ToList<ProvisionSiteCollection>();
            if (siteCollections.Count > 0)
            {
                // The first matching site collection decides the agent: its web application's farm
                // supplies the first provision agent's server name and port.
                ProvisionAgent agent = siteCollections.FirstOrDefault<ProvisionSiteCollection>().WebApplication.Farm.ProvisionAgents.FirstOrDefault<ProvisionAgent>();
                serverName = agent.ServerName;
                port = agent.Port;
            }
            // Both values stay empty when nothing matches, and then no message is sent.
            if ((serverName != "") && (port != ""))
            {
                binding.CreateProxy(serverName, port).ProcessMessage(messageBody);
            }
        }

        private string GetDomainUserName(ICredentials credential)
        {
            string userName = string.Empty;
            if (this.taskSettings.SourceSite.Provider == StsProvider.ADFS)
            {
                userName = "Federated Identity";
            }
            else
            {
                userName = System.Environment.UserDomainName + @"\" + System.Environment.UserName;
            }
            try
            {
                if (credential != null)
                {
                    NetworkCredential networkCredential = (NetworkCredential)credential;
                    if (!string.IsNullOrEmpty(networkCredential.Domain) && !string.IsNullOrEmpty(networkCredential.UserName))
                    {
                        userName = networkCredential.Domain + @"\" + networkCredential.UserName;
                    }
                    else if (!string.IsNullOrEmpty(networkCredential.UserName) && networkCredential.UserName.Contains("@"))
                    {
                        userName = networkCredential.UserName;
                    }
                    else if (!string.IsNullOrEmpty(networkCredential.UserName))
                    {
                        userName = networkCredential.UserName;
                    }
                }
            }
            catch (Exception exception)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskRunnerCore", "GetDomainUserName", exception.Message);
            }
            return userName;
        }

        /// <summary>
        /// Exposes the service field only through the interface; it holds the callback set by the
        /// parameterless constructor.
        /// </summary>
        BroadcastServiceCallback ITaskRunner.Service
        {
            get
            {
                return this.service;
            }
        }

        /// <summary>
        /// Returns the one eventSource shared by all status updates, the history update and
        /// CancelTask's cancel event.
        /// </summary>
        public TaskRunnerStatusUpdateEventSource TaskRunnerEventSource
        {
            get
            {
                return this.eventSource;
            }
        }

        public static void method()
        {
        }

        /// <summary>
        /// Stores the activity folder and derives logs and settings subfolders from it, creating
        /// each if missing: for C:\Runs\A they are C:\Runs\A\logs and C:\Runs\A\settings.
        /// GenerateMessage and CollectInventoryReports read TaskHistory.xml from this folder, and
        /// RunTask copies Details.xml into settings, so this must run first. It returns false and
        /// logs when a folder cannot be created; fields assigned before the failure keep their
        /// values.
        /// </summary>
        public bool CreateTaskActivityPersistance(string activityLogPath)
        {
            bool flag = false;
            try
            {
                this.activityLogPath = activityLogPath;
                this.logsPath = activityLogPath + @"\logs";
                this.settingsPath = activityLogPath + @"\settings";
                if (!Directory.Exists(this.logsPath))
                {
                    Directory.CreateDirectory(this.logsPath);
                }
                if (!Directory.Exists(this.settingsPath))
                {
                    Directory.CreateDirectory(this.settingsPath);
                }
                flag = true;
            }
            catch (Exception exception)
            {
                flag = false;
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskRunnerCore.Track", "CreateTaskActivityPersistance", exception.Message);
            }
            return flag;
        }

        /// <summary>
        /// Flushes, closes and disposes both activity writers, then clears the fields. Both writers
        /// must be set, so a second call throws NullReferenceException.
        /// </summary>
        public bool CloseTaskActivityPersistance()
        {
            this.activityLogWriter.Flush();
            this.activityLogWriter.Close();
            this.activityLogWriter.Dispose();
            this.activityLogWriter = null;
            this.activitySettingsWriter.Flush();
            this.activitySettingsWriter.Close();
            this.activitySettingsWriter.Dispose();
            this.activitySettingsWriter = null;
            return true;
        }

        /// <summary>
        /// Upper bound read by the ProcessIndex setter; set it before assigning the index, because
        /// the percentage is computed only on that assignment.
        /// </summary>
        public double ProcessIndexMax
        {
            get
            {
                return this.processIndexMax;
            }
            set
            {
                this.processIndexMax = value;
            }
        }

        public double ProcessIndex
        {
            get
            {
                return this.processIndex;
            }
            // Assigning the index recomputes progressPercentage as the ratio rounded to two
            // decimals times 100: index 1 of max 3 gives 0.33 and then 33. An index below zero or
            // above the max, or a max of zero or less, gives 100.
            set
            {
                this.processIndex = value;
                try
                {
                    if (((this.ProcessIndex >= 0.0) && (this.ProcessIndex <= this.ProcessIndexMax)) && (this.ProcessIndexMax > 0.0))
                    {
                        this.progressPercentage = (int)(Math.Round((double)(this.ProcessIndex / this.ProcessIndexMax), 2) * 100.0);
                    }
                    else
                    {
                        this.progressPercentage = 100;
                    }
                }
                catch (Exception)
                {
                    this.progressPercentage = 0;
                }
            }
        }

        /// <summary>
        /// Resolves the user name reported for a scheduled connection. The environment identity is
        /// logged first, then replaced with Federated Identity for ADFS sources or with
        /// GetDomainUserName's result for networkCredential. The finally block raises the
        /// connection event with that name and a Terminated abnormally status in every case, even
        /// when resolution failed and the environment identity remains.
        /// </summary>
        private void TrackConnectionUserDetails()
        {
            this.connectionUserName = System.Environment.UserDomainName + @"\" + System.Environment.UserName;
            try
            {
                try
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskRunner", "RunTask", new object[] { "Environment Credential", this.connectionUserName });
                    // Checking ADFS here means an ADFS source always reports Federated Identity,
                    // even when a saved credential would give GetDomainUserName a named account.
                    if (this.taskSettings.SourceSite.Provider == StsProvider.ADFS)
                    {
                        this.connectionUserName = "Federated Identity";
                    }
                    else
                    {
                        this.connectionUserName = this.GetDomainUserName(this.networkCredential);
                    }
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskRunner", "RunTask", new object[] { "Source User Credential", this.connectionUserName });
                }
                catch (Exception exception)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskRunnerCore", "TrackConnectionUserDetails", exception.Message);
                }
            }
            finally
            {
                try
                {
                    // A failure to raise the event is logged separately, so it never hides the
                    // name resolution logged above.
                    this.eventSource.OnTaskRunnerScheduledUserConnection(this.connectionUserName, "Terminated abnormally");
                }
                catch (Exception exception2)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskRunnerCore", "TrackConnectionUserDetails", new object[] { "Updating task history instance", exception2.Message });
                }
            }
        }

        internal enum LoopControl
        {
            None,
            Continue,
            Break
        }

        private enum RunCompletion
        {
            Incomplete,
            Complete,
            InCompleteByEvalLimit,
            InCompleteByCancellation,
            CouldntContinue
        }

        internal enum InventoryScope
        {
            Farm,
            WebApplication,
            SiteCollection
        }
    }
}
