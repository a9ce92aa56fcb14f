/*
 * Runs saved tasks. A task is looked up by id or name, its settings file is loaded, and the
 * effective agent license type is resolved from the source agent and then from the destination
 * agent. runtask carries out a schedule's export, email and publish steps in that order, each in
 * its own try block. It writes a NotificationCenter row for each step that succeeded and then
 * raises a refresh event. runtaskAsync also runs a transfer pipeline for TransferPipeline tasks
 * and, when scheduling is enabled, runs either an in-place migration or the same three steps for
 * each schedule of the given job; both methods log errors through the active error log writer
 * instead of rethrowing them.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Entity;
using System.IO;
using System.Linq;
using System.ServiceModel;
using System.Threading.Tasks;
using System.Xml;
using Pelvera.SPInsight.Core.Common;
using Pelvera.SPInsight.Core.Exporting;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.Windows.Management;
using SysIO = System.IO;
namespace Pelvera.SPInsight.Core.Communication
{
    /// <summary>
    /// This class handles the client callback.
    /// </summary>
    public partial class BroadcastServiceCallback : IBroadcastServiceCallback,IDisposable
    {
        /// <summary>
        /// This method is used for run the task.
        /// </summary>
        /// <param name="taskId"></param>
        /// <param name="jobId"></param>
        /// <param name="ScheduleInfo"></param>
        public void RunTask(int taskId, int jobId, ScheduleDetails ScheduleInfo)
        {
            // GetTaskForSchedule serves only as an existence check and as the source of the task's
            // name. runtask later reloads the task by that name with its jobs included.
            Models.Task _task = DataManager.GetTaskForSchedule(taskId);

            // When no task has this id, the method returns without doing anything and without
            // logging.
            if(_task != null)
            {
                // A fresh callback instance does the work, and the call is synchronous, so RunTask
                // returns only after the export, email and publish steps finish.
                BroadcastServiceCallback bServiceCallback = new BroadcastServiceCallback();
                // Argument order matters here: taskId becomes runtask's id, which each
                // notification stores as its JobId, while jobId is passed to the email step.
                bServiceCallback.runtask(_task.Name, taskId, ScheduleInfo, jobId);
            }
        }

        /// <summary>
        /// This method is used for run the task in asynchronous.
        /// </summary>
        /// <param name="taskId"></param>
        /// <param name="jobId"></param>
        /// <param name="ScheduleInfo"></param>
        /// <returns></returns>
        private async System.Threading.Tasks.Task RunTaskAsync(int taskId, int jobId, ScheduleDetails ScheduleInfo)
        {
            // Only an existing task is run. The job id is passed on, so notifications written by
            // that run record it.
            Models.Task _task = DataManager.GetTask(taskId);

            if (_task != null)
            {
                BroadcastServiceCallback bServiceCallback = new BroadcastServiceCallback();
                // runtaskAsync takes the id first and the name second, the reverse of runtask;
                // jobId becomes its id parameter.
                await bServiceCallback.runtaskAsync(taskId, _task.Name, jobId);
            }
        }

        /// <summary>
        /// this method is used to live compare the items of check in  task.
        /// </summary>
        /// <param name="TaskName"></param>
        /// <param name="jobId"></param>
        /// <param name="_liveCompareSettings"></param>
        public void RunLiveCompare(string TaskName, int jobId, LiveCompareSettings _liveCompareSettings)
        {
            // All lookups, including those through the task's Job collection and the job's
            // Snapshot collection, run while this context is still open; it is disposed at the end
            // of the block.
            using (SharePointContext ctx = new SharePointContext())
            {
                // Every task is loaded and then filtered in memory by exact, case-sensitive name;
                // if two tasks share a name, the first one returned is used.
                List<Models.Task> _tasks = DataManager.GetTasksFrom(ctx);
                Models.Task _task = _tasks.FirstOrDefault(m => m.Name == TaskName);
                if (_task != null)
                {

                    // The job is matched on uniqueId and the snapshot on JobID, both against the
                    // same jobId, so the two levels must agree on that id.
                    Models.DataModels.Job _job = _task.Job.FirstOrDefault(m => m.uniqueId == jobId);
                    if (_job != null)
                    {
                        Snapshot _snapshot = _job.Snapshot.FirstOrDefault(a => a.JobID == jobId);

                        // A missing task, job or snapshot ends the method silently, before either
                        // file is read.
                        if (_snapshot != null)
                        {
                            // Both files are read whole into memory. A missing or unreadable path
                            // throws out of this method, since nothing here catches the exception.
                            byte[] FromFile1 = File.ReadAllBytes(_liveCompareSettings.entity1XmlFile);

                            byte[] FromFile2 = File.ReadAllBytes(_liveCompareSettings.entity2XmlFile);

                            // The two raw byte arrays go to the loader with the snapshot's stored
                            // XML, entity1 first and entity2 second.
                            LiveCompare.LoadLiveCompareXmlForAgentActivation(FromFile1, FromFile2, _snapshot.SnapshotXml);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// This method is used for run the task for schedule.
        /// </summary>
        /// <param name="TaskName"></param>
        /// <param name="id"></param>
        /// <param name="ScheduleInfo"></param>
        /// <param name="jobId"></param>
        public void runtask(string TaskName, int id, ScheduleDetails ScheduleInfo, int jobId)
        {
            // reportName becomes either a catalog file name or the task name below, and it is the
            // value substituted for the &NodeLabel& placeholder.
            string reportName = "";
            try
            {
                Models.Task _task;
                using (SharePointContext ctx = new SharePointContext())
                {
                    // The task is found by name with its Job collection eagerly included.
                    // FirstOrDefault yields null for an unknown name; the next line then throws a
                    // NullReferenceException, which the outer catch logs, and no step runs.
                    _task = ctx.Task.Include(a => a.Job).FirstOrDefault(m => m.Name == TaskName); 
                }


                // Document library and audit trail tasks are labelled with the catalog URL's file
                // name without its extension: a Url ending in /Shared/Report.xml gives Report.
                // Every other task type uses the task name.
                if (_task.TaskType == TaskType.DocumentLibrary)
                {
                    reportName = Path.GetFileNameWithoutExtension(_task.TaskTable.Catalog.Url);
                }
                else if (_task.TaskType == TaskType.AuditTrail)
                {
                    reportName = Path.GetFileNameWithoutExtension(_task.TaskAuditTrail.Catalog.Url);
                }
                else
                {
                    reportName = _task.Name;
                }
                // Placeholders are expanded in place on the ScheduleInfo object the caller passed
                // in. Example: publishPath C:\Out\&TaskName&\&NodeLabel& with TaskName Weekly and
                // reportName Docs becomes C:\Out\Weekly\Docs.
                ScheduleInfo.publishPath = ScheduleInfo.publishPath.Replace("&NodeLabel&", reportName);
                ScheduleInfo.publishPath = ScheduleInfo.publishPath.Replace("&TaskName&", TaskName);
                // The label is expanded after publishPath received it, but publishPath's own
                // &TaskName& pass on the previous line already covered any token the label
                // carried. From here on, every &NodeLabel& substitution inserts the expanded
                // label.
                reportName = reportName.Replace("&TaskName&", TaskName);
                ScheduleInfo.exportFileName = ScheduleInfo.exportFileName.Replace("&NodeLabel&", reportName);
                ScheduleInfo.exportFileName = ScheduleInfo.exportFileName.Replace("&TaskName&", TaskName);
                ScheduleInfo.emailDescription = ScheduleInfo.emailDescription.Replace("&TaskName&", TaskName);
                ScheduleInfo.emailDescription = ScheduleInfo.emailDescription.Replace("&NodeLabel&", reportName);
                ScheduleInfo.exportPath = ScheduleInfo.exportPath.Replace("&NodeLabel&", reportName);
                ScheduleInfo.exportPath = ScheduleInfo.exportPath.Replace("&TaskName&", TaskName);
                string taskType = _task.TaskType;

                // The settings file supplies the agents, report info and schedule settings that
                // every step below reads.
                TaskSettings _taskSettings = LoadTaskSettings(_task.TaskSettingsPath);
                // The license type starts as the source agent's. The destination agent is asked
                // only when that value is Enterprise, and its answer replaces it. So source
                // Enterprise with a destination of another type yields that other type, and a
                // non-Enterprise source is kept without contacting the destination.
                EvalTypeEnum AgentLicenseType = AgentUtility.GetLicenseTypeOfAgent(_taskSettings.SourceAgent.AgentMachineName, _taskSettings.SourceAgent.AgentPortNumber);

                if (AgentLicenseType == EvalTypeEnum.Enterprise)
                {
                    AgentLicenseType = AgentUtility.GetLicenseTypeOfAgent(_taskSettings.DestinationAgent.AgentMachineName, _taskSettings.DestinationAgent.AgentPortNumber);

                }
                // The connection string is read once and reused to open a separate context for
                // each notification row.
                var connection = DataManager.GetActiveConnectionString();
                // Each of the three steps has its own catch, so a failing export does not stop the
                // email or publish step. An exception thrown inside a finally block, such as a
                // failed SaveChanges, escapes to the outer catch and skips the remaining steps.
                if (ScheduleInfo.isExport)
                {
                    // Both timestamps are set only on the success path. The notification below is
                    // written only when nothing threw, so both hold real times by then.
                    DateTime exportStartTime = default(DateTime);
                    DateTime exportEndTime = default(DateTime);
                    bool exportFailed = false;
                    try
                    {
                        exportStartTime = DateTime.Now;
                        // The export target is exportPath and exportFileName joined with a
                        // backslash; D:\Exports and Docs.xlsx give D:\Exports\Docs.xlsx.
                        ExportForSchedule export = new ExportForSchedule(reportName, id, ScheduleInfo.exportPath + "\\" + ScheduleInfo.exportFileName,TaskName);
                        export.cac = AgentLicenseType;

                        // LoadReportDetails receives false only when the task's schedule settings
                        // exist and scheduling is enabled. Null settings and a disabled schedule
                        // both pass true.
                        if(_taskSettings.ScheduleSettings!=null)
                        {
                            if(_taskSettings.ScheduleSettings.EnableSchedule)
                            {
                                export.LoadReportDetails(false);
                            }
                            else
                            {
                                export.LoadReportDetails(true);
                            }
                        }
                        else
                        {
                            export.LoadReportDetails(true);
                        }

                        exportEndTime = DateTime.Now;
                    }
                    catch (Exception ex)
                    {
                        // Only the exception message is logged, tagged with the step name, and the
                        // failure flag suppresses this step's notification.
                        Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(BroadcastServiceCallback), nameof(runtask), new[] {"export" ,ex.Message});
                        exportFailed = true;
                    }
                    finally
                    {
                        // This runs in finally, so the view is refreshed whether or not the
                        // export threw. The notification row is written only when the export
                        // completed.
                        if (!exportFailed)
                        using(SharePointContext ctx = new SharePointContext(connection.GetConnectionString()))
                        {
                            // The row records the label, task type, report URL, source agent name,
                            // resolved paths and timing. JobId receives id, which RunTask fills
                            // with the task id.
                            NotificationCenter _notify = new NotificationCenter();
                            _notify.ReportName = (reportName);
                            
                            _notify.ReportType = (taskType);
                            
                            _notify.ReportUrl = (_taskSettings.ReportInfo.reportURL);

                            _notify.ReportStatus = ("Exported Successfully");
                            
                            _notify.ReportAgentName = (_taskSettings.SourceAgent.AgentName);
                            
                            _notify.exportPath = (ScheduleInfo.exportPath + "\\" + ScheduleInfo.exportFileName);
                            
                            _notify.PublishPath = (ScheduleInfo.publishPath);

                            _notify.NotificationType = ("Export");

                            _notify.Description = (GetReportType(taskType));

                            _notify.Remarks = (@"Report Successfully Exported ");

                            _notify.JobId = (id.ToString());

                            _notify.StartTime = (exportStartTime.ToString());

                            _notify.EndTime = (exportEndTime.ToString());

                            // Elapsed time is written as two-digit hours, minutes and seconds: a
                            // run of 1 hour 2 minutes 5 seconds gives 01:02:05. The format has no
                            // days field, and fractions of a second are dropped.
                            TimeSpan ts = exportEndTime.Subtract(exportStartTime);

                            string ElapsedTime = string.Format("{0:D2}:{1:D2}:{2:D2}",
                                     ts.Hours,
                                     ts.Minutes,
                                     ts.Seconds);

                            _notify.ElapsedTime = (ElapsedTime);

                            ctx.NotificationCenters.Add(_notify);
                            ctx.SaveChanges();
                        }

                        TaskRunnerEvent.TaskRunnerEventSource.OnRefreshNotification();
                    }                    
                }

                // The email step is attempted whether or not the export above succeeded.
                if (ScheduleInfo.isEmail)
                {
                    DateTime emailStartTime = default(DateTime);
                    DateTime emailEndTime = default(DateTime);
                    bool emailSent = false;
                    try
                    {
                        string fileName = "";
                        string ExportFilePath = "";
                     

                        EMailForSchedule email = new EMailForSchedule(TaskName);
                        email.bzx = AgentLicenseType;

                        // Timing starts only once the email object is built.
                        emailStartTime = DateTime.Now;

                        // GetSMTPServerSettingsFromXML fills fileName and ExportFilePath through
                        // its ref parameters, and ExporttoLocal receives both of them. When it
                        // returns false, emailSent stays false and the step leaves no notification
                        // and no log entry.
                        if (email.GetSMTPServerSettingsFromXML(ref fileName, ref ExportFilePath))
                        {
                            // This step passes jobId, while the export and publish steps pass id.
                            // The recipients and the expanded description come from ScheduleInfo.
                            email.ExporttoLocal(reportName, jobId, ExportFilePath, ScheduleInfo.toAddress, reportName, ScheduleInfo.emailDescription, fileName, false, false, "");
                            emailSent = true;
                        }

                        emailEndTime = DateTime.Now;
                    }
                    catch (Exception ex)
                    {
                        Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(BroadcastServiceCallback), nameof(runtask), new[] {"email" ,ex.Message });
                    }
                    finally
                    {
                        // Like the export step, the email notification is written in finally, and
                        // only when the email was sent.
                        if (emailSent)
                        using (SharePointContext ctx = new SharePointContext(connection.GetConnectionString()))
                        {

                            NotificationCenter _notify = new NotificationCenter();
                            _notify.ReportName = (reportName);

                            _notify.ReportType = (taskType);

                            _notify.ReportUrl = (_taskSettings.ReportInfo.reportURL);

                            _notify.ReportStatus = ("Emailed Successfully");

                            _notify.ReportAgentName = (_taskSettings.SourceAgent.AgentName);

                            _notify.exportPath = (ScheduleInfo.exportPath + "\\" + ScheduleInfo.exportFileName);

                            _notify.PublishPath = (ScheduleInfo.publishPath);

                            _notify.NotificationType = ("Email");

                            _notify.Description = (GetReportType(taskType));

                            _notify.Remarks = (@"Email Sent");

                            _notify.JobId = (id.ToString());

                            _notify.StartTime = (emailStartTime.ToString());

                            _notify.EndTime = (emailEndTime.ToString());

                            TimeSpan ts = emailEndTime.Subtract(emailStartTime);

                            string ElapsedTime = string.Format("{0:D2}:{1:D2}:{2:D2}",
                                     ts.Hours,
                                     ts.Minutes,
                                     ts.Seconds);

                            _notify.ElapsedTime = (ElapsedTime);

                            ctx.NotificationCenters.Add(_notify);

                            ctx.SaveChanges();
                        }
                        TaskRunnerEvent.TaskRunnerEventSource.OnRefreshNotification();
                    }
                }

                if (ScheduleInfo.isPublish)
                {
                    DateTime publishStartTime = default(DateTime);
                    DateTime publishEndTime = default(DateTime);
                    bool publishFailed = false;

                    try
                    {
                        publishStartTime = DateTime.Now;
                        // Publishing receives the whole task settings and jobId. The object
                        // initializer sets the license type before PublishReport runs.
                        new PublishForSchedule(reportName, jobId, _taskSettings,TaskName) { crp = AgentLicenseType }.PublishReport();
                        publishEndTime = DateTime.Now;
                    }
                    catch (Exception ex)
                    {
                        Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(BroadcastServiceCallback), nameof(runtask), new[] { "publish" ,ex.Message });
                        publishFailed = true;
                    }
                    finally
                    {

                        // Like the other steps, the publish notification is written in finally, and
                        // only when PublishReport did not throw.
                        if (!publishFailed)
                        using (SharePointContext ctx = new SharePointContext(connection.GetConnectionString()))
                        {
                            NotificationCenter _notify = new NotificationCenter();
                            _notify.ReportName = (reportName);

                            _notify.ReportType = (taskType);

                            _notify.ReportUrl = (_taskSettings.ReportInfo.reportURL);

                            _notify.ReportStatus = ("Published Successfully");

                            _notify.ReportAgentName = (_taskSettings.SourceAgent.AgentName);

                            _notify.exportPath = (ScheduleInfo.exportPath + "\\" + ScheduleInfo.exportFileName);

                            _notify.PublishPath = (ScheduleInfo.publishPath);

                            _notify.NotificationType = ("Publish");

                            _notify.Description = (GetReportType(taskType));

                            _notify.Remarks = (@"Successfully Published to the Document Library");

                            _notify.JobId = (id.ToString());

                            _notify.StartTime = (publishStartTime.ToString());

                            _notify.EndTime = (publishEndTime.ToString());

                            TimeSpan ts = publishEndTime.Subtract(publishStartTime);

                            string ElapsedTime = string.Format("{0:D2}:{1:D2}:{2:D2}",
                                     ts.Hours,
                                     ts.Minutes,
                                     ts.Seconds);

                            _notify.ElapsedTime = (ElapsedTime);

                            ctx.NotificationCenters.Add(_notify);
                            ctx.SaveChanges();
                        }

                        TaskRunnerEvent.TaskRunnerEventSource.OnRefreshNotification();
                    }
                }
            }
            catch (Exception ex)
            {
                // Anything a step does not catch ends the method here with only its message
                // logged. Examples are an unknown task name, a null member of the settings, or a
                // failing notification save.
                Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(BroadcastServiceCallback), nameof(runtask), new[] { ex.Message });
            }
        }

        /// <summary>
        /// This method is used for run the task in asynchronous mode.
        /// </summary>
        /// <param name="TaskName"></param>
        /// <param name="id"></param>
        /// <returns></returns>
        private async System.Threading.Tasks.Task runtaskAsync(int taskID, string TaskName, int id)
        {
            // reportName and the three node lists live for the whole method. Pretables collects
            // pre-table nodes from both the transfer branch and the migration cases, so a single
            // call can add to it twice.
            string reportName = "";
            List<SPTreeNodeInformation> Pretables = new List<SPTreeNodeInformation>();
            List<SPTreeNodeInformation> Posttables = new List<SPTreeNodeInformation>();
            List<SPTreeNodeInformation> tables = new List<SPTreeNodeInformation>();

            try
            {
                Models.Task _task;
                using (SharePointContext ctx = new SharePointContext())
                {
                    // First, unlike the FirstOrDefault in runtask, throws for an unknown name. The
                    // outer catch logs it and nothing runs.
                    _task = ctx.Task.Include(a => a.Job).First(m => m.Name == TaskName); 
                }
                // Labelling follows the same catalog-file-name or task-name rule as runtask.
                if (_task.TaskType == TaskType.DocumentLibrary)
                {
                    reportName = Path.GetFileNameWithoutExtension(_task.TaskTable.Catalog.Url);
                }
                else if (_task.TaskType == TaskType.AuditTrail)
                {
                    reportName = Path.GetFileNameWithoutExtension(_task.TaskAuditTrail.Catalog.Url);
                }
                else
                {
                    reportName = _task.Name;
                }

                string taskType = _task.TaskType;

                TaskSettings _taskSettings = LoadTaskSettings(_task.TaskSettingsPath);
                // _scheduleSettings may be null. It is checked only after the transfer branch, so
                // a transfer pipeline runs regardless of schedule settings.
                ScheduleSettings _scheduleSettings = _taskSettings.ScheduleSettings;

                // The license type is resolved the same way as in runtask: from the source agent
                // first, and from the destination agent only when the source reports Enterprise.
                EvalTypeEnum AgentLicenseType = AgentUtility.GetLicenseTypeOfAgent(_taskSettings.SourceAgent.AgentMachineName, _taskSettings.SourceAgent.AgentPortNumber);

                if (AgentLicenseType == EvalTypeEnum.Enterprise)
                {
                    AgentLicenseType = AgentUtility.GetLicenseTypeOfAgent(_taskSettings.DestinationAgent.AgentMachineName, _taskSettings.DestinationAgent.AgentPortNumber);

                }

                var connection = DataManager.GetActiveConnectionString();

                // Once this branch is entered, its finally block writes the transfer notification
                // whether the transfer succeeded, failed or had nothing to transfer.
                if (taskType == TaskType.TransferPipeline)
                {
                    try
                    {
                        #region AgentActivation check
                        // These names and ports decide below whether the source is read directly
                        // or through an agent.
                        string sourceAgentName = _taskSettings.SourceAgent.AgentMachineName;
                        string destinationAgentName = _taskSettings.DestinationAgent.AgentMachineName;
                        string sourcePortNumber = _taskSettings.SourceAgent.AgentPortNumber;
                        string destinationPortNumber = _taskSettings.DestinationAgent.AgentPortNumber;

                        
                        #endregion


                        #region RunTransferTask
                        // The tree file yields a four-part tuple: selected source nodes, selected
                        // destination nodes, content type settings and conflict details, unpacked
                        // below as Item1 to Item4.
                        var treeSettingsFromPath = DataTableExtension.ReadTreeSettingsFromTransferTask(_taskSettings.Entity1TreeFile);

                        EntityInfo sourceEntity = _taskSettings.SourceInfo;
                        EntityInfo destEntity = _taskSettings.DestinationInfo;

                        List<ConflictDetails> conflictDetails = treeSettingsFromPath.Item4;

                        List<SPTreeNodeInformation> selectedSourceNodes = treeSettingsFromPath.Item1;
                        List<SPTreeNodeInformation> selectedDestinationNodes = treeSettingsFromPath.Item2;
                        SPContentTypeTreeInfo ctSettings = treeSettingsFromPath.Item3;


                        List<SPTreeNodeInformation> Source;
                        List<SPTreeNodeInformation> Destination;

                        #region MergeUnMergeIncludeNodes
                        // sourceTreeSettings is serialised later with GetSettings(false) to build
                        // the XML used for field filtering.
                        SettingManager sourceTreeSettings = new SettingManager();
                        string tempFile = sourceTreeSettings.GetTempFile();
                        // The merge receives the selected source node list and the tree file, and
                        // it runs before that list is partitioned below.
                        ConflictExtension.MergeTreeSettingsNodeForAgentActivation(EntityType.SPField, selectedSourceNodes, sourceEntity, _taskSettings.Entity1TreeFile);
                        #endregion

                        #region selectedNodes
                        // Selected source nodes are split by taskNodeType into pre-table, site
                        // content and post-table groups. Unselected nodes and nodes of other types
                        // are left out.
                        List<SPTreeNodeInformation> PretablelistSource = selectedSourceNodes.Where(x => x.IsSelected == SelectState.Selected && x.taskNodeType == SPTreeNodeType.PreTable).ToList();
                        Pretables.AddRange(PretablelistSource);

                        tables = selectedSourceNodes.Where(x => x.IsSelected == SelectState.Selected && x.taskNodeType == SPTreeNodeType.SiteContent).ToList();

                        List<SPTreeNodeInformation> PosttablelistSource = selectedSourceNodes.Where(x => x.IsSelected == SelectState.Selected && x.taskNodeType == SPTreeNodeType.PostTable).ToList();
                        Posttables.AddRange(PosttablelistSource);
                        #endregion

                        #region PrepareSourceList
                        // Only site content nodes are fetched from SharePoint. An agent name of
                        // exactly Localhost, compared case-sensitively, means a direct read; any
                        // other name goes through the agent at the given port.
                        if (tables.Count > 0)
                        {
                            Source = sourceAgentName == "Localhost" ? SharePointDataManager.FromSharePoint(sourceEntity.Url, sourceEntity.User, sourceEntity.Password, tables) : SharePointDataManager.FromSharePointThroughAgent(sourceEntity.Url, sourceEntity.User, sourceEntity.Password, sourceAgentName, sourcePortNumber, tables);
                            // Nodes named Title, Colors, Fonts, Links or Pages are dropped when
                            // they have no MappingNode; the same names with a mapping are kept.
                            Source.RemoveAll(r => r.NodeText == "Title" && r.MappingNode == null);
                            Source.RemoveAll(r => r.NodeText == "Colors" && r.MappingNode == null);
                            Source.RemoveAll(r => r.NodeText == "Fonts" && r.MappingNode == null);
                            Source.RemoveAll(r => r.NodeText == "Links" && r.MappingNode == null);
                            Source.RemoveAll(r => r.NodeText == "Pages" && r.MappingNode == null);
                            // The fetched nodes are ordered against the selected source nodes, and
                            // only the first item of the sort result is kept.
                            var compareInfo = Sorter.EntityBasedSort(selectedSourceNodes, Source);
                            Source = compareInfo.Item1;
                        }
                        else
                        {
                            Source = new List<SPTreeNodeInformation>();
                        }

                        // The final source order is pre-tables, then sorted site content, then
                        // post-tables. For example, 1 pre-table, 3 fetched nodes and 2 post-tables
                        // give 6 nodes in that order.
                        Source = Pretables.Concat(Source).ToList();
                        Source = Source.Concat(Posttables).ToList();
                        // The destination list is taken unchanged from the tree file.
                        Destination = selectedDestinationNodes;
                        #endregion

                        // With no source nodes at all, no folder is created and nothing is
                        // synchronised.
                        if (Source.Count > 0)
                        {
                            // The folder returned by UniqueTempFolders is created before use and
                            // later receives FinalOut1.xml and FinalOut2.xml.
                            string baseFolder = CompareExplorer.UniqueTempFolders();
                            SysIO.Directory.CreateDirectory(baseFolder);

                            try
                            {
                                // The serialised settings are wrapped in a single tree root
                                // element so they parse as one XML document.
                                string sourceTreeForFilter = "<tree>" + sourceTreeSettings.GetSettings(false) + "</tree>";

                                string destTreeForFilter = "<tree>" + sourceTreeSettings.GetSettings(false) + "</tree>";

                                // Filter field types come from destination nodes whose
                                // TypeDescriptor is SPField, with each Tag cast to SPField. A Tag
                                // of another type throws, and the catch below logs it.
                                FieldType[] filterFieldTypes = selectedDestinationNodes.Where(m => m.TypeDescriptor == SPTreeNodeType.SPField).Select(m => ((SPField)m.Tag).FieldTypeClass).ToArray();

                                var sourceXmlDocumentForFilter = sourceTreeForFilter.ToXmlDocument();

                                // The XPath picks elements marked as FIELD and selected. The TABLE
                                // query is used only when the first call returns null.
                                var sourceSelectedFields = sourceXmlDocumentForFilter.SelectNodes("//*[@datatype='FIELD' and @selected='True']") ?? sourceXmlDocumentForFilter.SelectNodes("//*[@datatype='TABLE']");

                                // Each matched element's nodeInfo attribute string is converted to
                                // SPTreeNodeInformation, and the SPField in its Tag gives the
                                // field type. An element without that attribute throws.
                                FieldType[] sourceFields = sourceSelectedFields.Cast<XmlNode>().Select(node => ((SPField)(((SPTreeNodeInformation)node.Attributes["nodeInfo"].Value).Tag)).FieldTypeClass).ToArray();

                                var destXmlDocumentForFilter = destTreeForFilter.ToXmlDocument();

                                var destSelectedFields = destXmlDocumentForFilter.SelectNodes("//*[@datatype='FIELD' and @selected='True']") ?? destXmlDocumentForFilter.SelectNodes("//*[@datatype='TABLE']");

                                FieldType[] destFields = destSelectedFields.Cast<XmlNode>().Select(node => ((SPField)(((SPTreeNodeInformation)node.Attributes["nodeInfo"].Value).Tag)).FieldTypeClass).ToArray();

                                // Mapping gets the source and destination lists on both sides, the
                                // filters, the conflicts and the license type. ctSettings is
                                // passed by reference in both slots, so both refer to the same
                                // variable.
                                selectedDestinationNodes = CompareExplorer.MapSourceDataForReplication(Source, Destination, Source, Destination, filterFieldTypes, sourceFields, destFields, conflictDetails, AgentLicenseType, ref ctSettings, ref ctSettings);

                                // The working copies are written first and then read back, so the
                                // byte checks below see the newly written content.
                                FileUtilityExtension.CreateWorkingCopyForTransferPipeline(sourceEntity.WorkingXmlFile, Source,AgentLicenseType);
                                FileUtilityExtension.CreateWorkingCopyForTransferPipeline(destEntity.WorkingXmlFile, Destination,AgentLicenseType);

                                byte[] FromFile1 = File.ReadAllBytes(sourceEntity.WorkingXmlFile);

                                byte[] FromFile2 = File.ReadAllBytes(destEntity.WorkingXmlFile);

                                // When a file's first three bytes match this sequence, they are
                                // removed and the file is rewritten without them. A file shorter
                                // than three bytes makes the index throw, and the catch below logs
                                // it.
                                if (FromFile1[0] == 239 && FromFile1[1] == 187 && FromFile1[2] == 191)
                                {
                                    File.WriteAllBytes(sourceEntity.WorkingXmlFile, FromFile1.Skip(3).ToArray());
                                }

                                if (FromFile2[0] == 239 && FromFile2[1] == 187 && FromFile2[2] == 191)
                                {
                                    File.WriteAllBytes(destEntity.WorkingXmlFile, FromFile2.Skip(3).ToArray());
                                }

                                // Synchronisation receives the output paths inside the run's
                                // folder, the content type settings, both entities, the
                                // destination working file and the task's tree file.
                                CompareExplorer.SynchronizeDataForAgentActivation(SysIO.Path.Combine(baseFolder, "FinalOut1.xml"), SysIO.Path.Combine(baseFolder, "FinalOut2.xml"), ctSettings, sourceEntity, destEntity, destEntity.WorkingXmlFile, _taskSettings.Entity1TreeFile);
                            }
                            catch (Exception ex)
                            {
                                // A failure while mapping or synchronising is logged here and does
                                // not reach the enclosing catch of this branch.
                                Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(BroadcastServiceCallback), nameof(runtask), new[] {"transfer",ex.Message });
                            }
                        }
                        #endregion
                    }
                    catch(Exception ex)
                    {
                        // Failures while reading the tree settings, merging or fetching source
                        // nodes are logged here instead.
                        Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(RunTaskAsync), "Agent Activation", ex.Message);
                    }
                    finally
                    {
                        // The agent column joins the source and destination agent names with ->,
                        // and PublishPath is left empty.
                        using (SharePointContext ctx = new SharePointContext(connection.GetConnectionString()))
                        {
                            NotificationCenter _notify = new NotificationCenter();
                            _notify.ReportName = (reportName);

                            _notify.ReportType = (taskType);

                            _notify.ReportUrl = (_taskSettings.ReportInfo.reportURL);

                            _notify.ReportStatus = ("Transfer Successfull");

                            _notify.ReportAgentName = (_taskSettings.SourceAgent.AgentName + "->" + _taskSettings.DestinationAgent.AgentName);

                            _notify.PublishPath = ("");

                            _notify.NotificationType = ("Transfer");

                            _notify.Description = (GetReportType(taskType));

                            _notify.Remarks = (@"All are selected items have been Transfered Successfully");

                            _notify.JobId = (id.ToString());

                            // Start and end are both taken when the row is built, in the sortable
                            // yyyy-MM-ddTHH:mm:ss form, and elapsed time is fixed at 00:00:00, so
                            // these fields do not measure the transfer.
                            string startTime = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss");
                            _notify.StartTime = (startTime);

                            string endTime = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss");
                            _notify.EndTime = (endTime);

                            _notify.ElapsedTime = ("00:00:00");

                            ctx.NotificationCenters.Add(_notify);

                            ctx.SaveChanges();
                        }

                        TaskRunnerEvent.TaskRunnerEventSource.OnRefreshNotification();
                    }

                }

                // Scheduled work runs only when schedule settings exist and are enabled; otherwise
                // the method ends after the optional transfer.
                if (_scheduleSettings != null)
                {
                    if (_scheduleSettings.EnableSchedule)
                    {
                        // fileLocation stays empty and is passed unchanged to each MigrateSync
                        // call below.
                        string fileLocation = "";

                        #region In-Place Migration

                        // No export, email or publish option means an in-place migration.
                        // Otherwise the export, email and publish steps run.
                        if ((bool)(_scheduleSettings.scheduleOption.isExport == false && _scheduleSettings.scheduleOption.isEmail == false && _scheduleSettings.scheduleOption.isPublish == false))
                        {
                            // Every case below loads its data from the destination entity's URL
                            // and credentials.
                            EntityInfo syncTaskDestination = _taskSettings.DestinationInfo;

                            string xmlString = _taskSettings.TreeSettings;


                            DataTable[] dataTablesSource;

                            string ocfile = "";

                            // The stored tree settings XML is deserialised into the full node
                            // list.
                            List<SPTreeNodeInformation> selectedSourceNodesNew = SPTreeNodeInformation.GetListFromIEnumarator(SerializeManager.GetContentsFromXML(xmlString));

                            // Only selected nodes whose TypeDescriptor is SPField or Taxonomy are
                            // kept.
                            List<SPTreeNodeInformation> selectedNodesSettings = selectedSourceNodesNew.Where(m => m.IsSelected == SelectState.Selected && (m.TypeDescriptor == SPTreeNodeType.SPField || m.TypeDescriptor == SPTreeNodeType.Taxonomy)).ToList();

                            // sourceFields comes from every node whose taskNodeType is SPField,
                            // selected or not, while destFields comes only from the selected
                            // subset. A Tag that is not an SPField throws, and the outer catch
                            // logs it.
                            FieldType[] sourceFields = selectedSourceNodesNew.Where(m => m.taskNodeType == SPTreeNodeType.SPField).Select(m => ((SPField)(m.Tag)).FieldTypeClass).ToArray();

                            FieldType[] destFields = selectedNodesSettings.Where(m => m.taskNodeType == SPTreeNodeType.SPField).Select(m => ((SPField)(m.Tag)).FieldTypeClass).ToArray();

                            SPContentTypeTreeInfo ctSettings;
                            // Content type settings come from the second node. When content types
                            // are exported, that node is taken from the full list and read against
                            // the source site; otherwise it is taken from the selected list and
                            // read against the destination. A chosen list with fewer than two
                            // nodes throws, and the outer catch logs it.
                            if (_taskSettings.ExportContentTypes == true)
                            {
                                EntityInfo syncTaskSource = _taskSettings.SourceInfo;

                                ctSettings = ((SPContentType)selectedSourceNodesNew[1].Tag).GetTreeInfo(syncTaskSource.Url, syncTaskSource.User, syncTaskSource.Password);
                            }
                            else
                            {
                                ctSettings = ((SPContentType)selectedNodesSettings[1].Tag).GetTreeInfo(syncTaskDestination.Url, syncTaskDestination.User, syncTaskDestination.Password);
                            }

                            List<ConflictDetails> conflictDetails = _taskSettings.ConflictDetails;

                            // Each task type loads data its own way and calls a matching
                            // MigrateSync overload.
                            switch (taskType)
                            {
                                case TaskType.DocumentLibrary:
                                    {
                                        TaskDocumentlibrary syncTask = new TaskDocumentlibrary() { ListTemplate = ListTemplateType.DocumentLibrary };

                                        // When the settings are marked default, every content type
                                        // in the collection is marked default too.
                                        if (ctSettings.IsDefault == true)
                                        {
                                            foreach (SPContentType ct in ctSettings.ContentTypeCollection)
                                            {
                                                ct.IsDefault = true;
                                            }
                                        }

                                        // Selected nodes are grouped by taskNodeType. Pre-tables
                                        // join Pretables, and associations, profiles, taxonomy and
                                        // site users each get their own list.
                                        var preSource = selectedNodesSettings.Where(x => x.taskNodeType == SPTreeNodeType.PreTable).ToList();
                                        Pretables.AddRange(preSource);
                                        var assoc = selectedNodesSettings.Where(x => x.taskNodeType == SPTreeNodeType.Assoc).ToList();
                                        var prof = selectedNodesSettings.Where(x => x.taskNodeType == SPTreeNodeType.Profile).ToList();
                                        var taxo = selectedNodesSettings.Where(x => x.taskNodeType == SPTreeNodeType.Taxonomy).ToList();
                                        var siteUsers = selectedNodesSettings.Where(x => x.taskNodeType == SPTreeNodeType.SiteUsers).ToList();
                                        // Profile nodes come before taxonomy nodes in taxoFields,
                                        // which is passed to MigrateSync.
                                        var taxoFields = prof.Concat(taxo).ToArray();

                                        // When any profile or taxonomy node exists, the content
                                        // type collection is rebuilt from those nodes, replacing
                                        // what GetTreeInfo returned.
                                        if (prof.Count() > 0 || taxo.Count() > 0)
                                        {
                                            List<SPTreeNodeInformation> fieldTypes = prof.Concat(taxo).ToList();

                                            ctSettings.ContentTypeCollection = SPTreeNodeInformation.GetSPContentType(fieldTypes);
                                        }

                                        // The data is loaded whenever the task settings hold
                                        // nodes.
                                        if (selectedSourceNodesNew.Count > 0)
                                        {
                                            // The load is awaited, and only the first returned
                                            // table goes to the migration.
                                            dataTablesSource = await syncTask.LoadFromSharePoint(ctSettings, FieldUtility.GetFilterFieldsFromArray(sourceFields), syncTaskDestination.Url, syncTaskDestination.User, syncTaskDestination.Password, AgentLicenseType);

#pragma warning disable 4014

                                            CompareExplorer.MigrateSync(_task.TaskSettingsPath, dataTablesSource[0], taxoFields, syncTaskDestination.Url, syncTaskDestination.User, syncTaskDestination.Password, assoc, fileLocation, siteUsers, _taskSettings.WorkingXmlFile);

#pragma warning restore 4014
                                        }

                                        // Pre-tables, from this case or from a transfer earlier in
                                        // the same call, replace the content type collection. They
                                        // are then written out through CreateComparisionXml
                                        // together with the working XML file.
                                        if (Pretables.Count > 0)
                                        {
                                            ctSettings.ContentTypeCollection = SPTreeNodeInformation.GetSPContentType(Pretables);

                                            ocfile = fileLocation.Substring(0, fileLocation.IndexOf("."));

                                            FileUtilityExtension.CreateComparisionXml(ocfile + ".xml", ocfile, ctSettings.ContentTypeCollection, _taskSettings.WorkingXmlFile, string.Empty);
                                        }

                                        // The case waits two seconds before leaving the switch,
                                        // and the unawaited MigrateSync may still be running at
                                        // that point.
                                        await System.Threading.Tasks.Task.Delay(2000);

                                        break;
                                    }

                                case TaskType.ContentType:
                                    {
                                        // Content type tasks use the generic list template and
                                        // carry the content type settings on the task object
                                        // itself.
                                        TaskDocumentlibrary syncTask = new TaskDocumentlibrary() { ListTemplate = (int)ListTemplateType.GenericList, SPContentTypes = ctSettings };
                                        if (ctSettings.IsDefault == true)
                                        {
                                            foreach (SPContentType ct in ctSettings.ContentTypeCollection)
                                            {
                                                ct.IsDefault = true;
                                            }
                                        }

                                        // Here taxonomy nodes are picked by taskNodeType. They are
                                        // passed to MigrateSync with the destination field filter
                                        // and no site users list.
                                        var taxonomy = selectedNodesSettings.Where(x => x.taskNodeType == SPTreeNodeType.Taxonomy).ToList();
                                        dataTablesSource = await syncTask.LoadFromSharePoint(ctSettings, FieldUtility.GetFilterFieldsFromArray(sourceFields), syncTaskDestination.Url, syncTaskDestination.User, syncTaskDestination.Password, AgentLicenseType);
#pragma warning disable 4014
                                        CompareExplorer.MigrateSync(_task.TaskSettingsPath, dataTablesSource[0], FieldUtility.GetFilterFieldsFromArray(destFields), syncTaskDestination.Url, syncTaskDestination.User, syncTaskDestination.Password, taxonomy, fileLocation, null, _taskSettings.WorkingXmlFile);
#pragma warning restore 4014
                                        break;
                                    }

                                case TaskType.SiteColumn:
                                    {

                                        // Site column tasks load through TaskManageTerms and call
                                        // the MigrateSync overload that also takes Pretables.
                                        TaskManageTerms syncTask = new TaskManageTerms();
                                        if (ctSettings.IsDefault == true)
                                        {
                                            foreach (SPContentType ct in ctSettings.ContentTypeCollection)
                                            {
                                                ct.IsDefault = true;
                                            }
                                        }

                                        #region Terms and MiS
                                        var preSource = selectedNodesSettings.Where(x => x.taskNodeType == SPTreeNodeType.PreTable).ToList();
                                        Pretables.AddRange(preSource);

                                        // TermsAndMis receives the selected nodes whose
                                        // TypeDescriptor is Taxonomy; it is the same list object,
                                        // not a copy.
                                        List<SPTreeNodeInformation> postMis = selectedNodesSettings.Where(x => x.TypeDescriptor == SPTreeNodeType.Taxonomy).ToList();
                                        List<SPTreeNodeInformation> TermsAndMis = postMis;
                                        #endregion

                                        dataTablesSource = await syncTask.LoadFromSharePoint(ctSettings, FieldUtility.GetFilterFieldsFromArray(sourceFields), syncTaskDestination.Url, syncTaskDestination.User, syncTaskDestination.Password,AgentLicenseType) ;

#pragma warning disable 4014

                                        CompareExplorer.MigrateSync(_task.TaskSettingsPath, dataTablesSource[0], FieldUtility.GetFilterFieldsFromArray(destFields), syncTaskDestination.Url, syncTaskDestination.User, syncTaskDestination.Password, TermsAndMis, Pretables, null, null, fileLocation, _taskSettings.WorkingXmlFile);

#pragma warning restore 4014
                                        break;
                                    }

                                default: {

                                        #region Terms and MiS
                                        var preSource = selectedNodesSettings.Where(x => x.taskNodeType == SPTreeNodeType.PreTable).ToList();
                                        Pretables.AddRange(preSource);

                                        List<SPTreeNodeInformation> postMis = selectedNodesSettings.Where(x => x.TypeDescriptor == SPTreeNodeType.Taxonomy).ToList();
                                        List<SPTreeNodeInformation> TermsAndMis = postMis;
                                        #endregion


                                        // Other task types fetch data through the agent data
                                        // manager, using the selected nodes and destination field
                                        // types, and the first table of the result feeds the
                                        // migration.
                                        dataTablesSource = await SharePointDataManager.FromSharePointThroughAgentAsync(syncTaskDestination.Url, syncTaskDestination.User, syncTaskDestination.Password, selectedNodesSettings, destFields);
#pragma warning disable 4014

                                        CompareExplorer.MigrateSync(_task.TaskSettingsPath, dataTablesSource[0], FieldUtility.GetFilterFieldsFromArray(destFields), syncTaskDestination.Url, syncTaskDestination.User, syncTaskDestination.Password, TermsAndMis,Pretables,null, null,fileLocation, _taskSettings.WorkingXmlFile);

#pragma warning restore 4014

                                        break;
                                    }
                            }
                        }
                        #endregion
                        else
                        {
                            // The schedule details of every job of this task whose uniqueId equals
                            // id are processed in turn. When no job matches, nothing runs.
                            List<ScheduleDetails> getScheduleDetails = _task.Job.Where(x => x.uniqueId.Equals(id)).Select(m => m.ScheduleDetails).ToList();
                            foreach (var ScheduleInfo in getScheduleDetails)
                            {
                                // Placeholders are replaced on each ScheduleDetails object in
                                // place, &NodeLabel& first and &TaskName& second. Unlike in
                                // runtask, reportName itself is not expanded beforehand.
                                ScheduleInfo.publishPath = ScheduleInfo.publishPath.Replace(@"&NodeLabel&", reportName);
                                ScheduleInfo.publishPath = ScheduleInfo.publishPath.Replace(@"&TaskName&", TaskName);
                                ScheduleInfo.exportFileName = ScheduleInfo.exportFileName.Replace(@"&NodeLabel&", reportName);
                                ScheduleInfo.exportFileName = ScheduleInfo.exportFileName.Replace(@"&TaskName&", TaskName);
                                ScheduleInfo.emailDescription = ScheduleInfo.emailDescription.Replace(@"&NodeLabel&", reportName);
                                ScheduleInfo.emailDescription = ScheduleInfo.emailDescription.Replace(@"&TaskName&", TaskName);
                                ScheduleInfo.exportPath = ScheduleInfo.exportPath.Replace(@"&NodeLabel&", reportName);
                                ScheduleInfo.exportPath = ScheduleInfo.exportPath.Replace(@"&TaskName&", TaskName);
                                // Each step follows runtask's pattern, but the step's start time
                                // is captured before its try block.
                                if (ScheduleInfo.isExport)
                                {
                                    // The end time and elapsed span below each read DateTime.Now
                                    // again when the notification is built, so they measure up to
                                    // that moment rather than to the end of the export.
                                    DateTime dtexport = DateTime.Now;
                                    bool exportFailed = false;
                                    try
                                    {
                                        ExportForSchedule export = new ExportForSchedule(reportName, id, ScheduleInfo.exportPath + "\\" + ScheduleInfo.exportFileName, TaskName);
                                        export.cac = AgentLicenseType;

                                        // This branch is reached only with enabled schedule
                                        // settings read from the same property, so
                                        // LoadReportDetails is normally called with false here.
                                        if (_taskSettings.ScheduleSettings != null)
                                        {
                                            if (_taskSettings.ScheduleSettings.EnableSchedule)
                                            {
                                                export.LoadReportDetails(false);
                                            }
                                            else
                                            {
                                                export.LoadReportDetails(true);
                                            }
                                        }
                                        else
                                        {
                                            export.LoadReportDetails(true);
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(BroadcastServiceCallback), nameof(runtaskAsync), new[] { "export", ex.Message });
                                        exportFailed = true;
                                    }
                                    finally
                                    {
                                        // As in runtask, the row is written only when the export
                                        // did not throw, and the refresh event is raised in either
                                        // case.
                                        if (!exportFailed)
                                        using (SharePointContext ctx = new SharePointContext(connection.GetConnectionString()))
                                        {

                                            NotificationCenter _notify = new NotificationCenter();
                                            _notify.ReportName = (reportName);

                                            _notify.ReportType = (taskType);

                                            _notify.ReportUrl = (_taskSettings.ReportInfo.reportURL);

                                            _notify.ReportStatus = ("Exported Successfully");

                                            _notify.ReportAgentName = (_taskSettings.SourceAgent.AgentName);

                                            _notify.exportPath = (ScheduleInfo.exportPath + "\\" + ScheduleInfo.exportFileName);

                                            _notify.PublishPath = (ScheduleInfo.publishPath);

                                            _notify.NotificationType = ("Export");

                                            _notify.Description = (GetReportType(taskType));

                                            _notify.Remarks = (@"Report Successfully Exported ");

                                            _notify.JobId = (id.ToString());

                                            _notify.StartTime = (dtexport.ToString());

                                            _notify.EndTime = (DateTime.Now.ToString());

                                            TimeSpan ts = DateTime.Now.Subtract(dtexport);

                                            string ElapsedTime = string.Format("{0:D2}:{1:D2}:{2:D2}",
                                                     ts.Hours,
                                                     ts.Minutes,
                                                     ts.Seconds);

                                            _notify.ElapsedTime = (ElapsedTime);

                                            ctx.NotificationCenters.Add(_notify);
                                            ctx.SaveChanges();

                                        }
                                        TaskRunnerEvent.TaskRunnerEventSource.OnRefreshNotification();
                                    }
                                }
                                if (ScheduleInfo.isEmail)
                                {
                                    DateTime dtemail = DateTime.Now;
                                    bool emailSent = false;
                                    try
                                    {
                                        string fileName = "";
                                        string ExportFilePath = "";

                                        EMailForSchedule email = new EMailForSchedule(TaskName);
                                        email.bzx = AgentLicenseType;

                                        // The email is sent with id, which here is the job id from
                                        // the caller. It is recorded only when the SMTP settings
                                        // read returns true and ExporttoLocal returns without
                                        // throwing.
                                        if (email.GetSMTPServerSettingsFromXML(ref fileName, ref ExportFilePath))
                                        {
                                            email.ExporttoLocal(reportName, id, ExportFilePath, ScheduleInfo.toAddress, reportName, ScheduleInfo.emailDescription, fileName, false, false, "");
                                            emailSent = true;
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(BroadcastServiceCallback), nameof(runtaskAsync), new[] { "email", ex.Message });
                                    }
                                    finally
                                    {
                                        if (emailSent)
                                        using (SharePointContext ctx = new SharePointContext(connection.GetConnectionString()))
                                        {
                                            NotificationCenter _notify = new NotificationCenter();
                                            _notify.ReportName = (reportName);

                                            _notify.ReportType = (taskType);

                                            _notify.ReportUrl = (_taskSettings.ReportInfo.reportURL);

                                            _notify.ReportStatus = ("Emailed Successfully");

                                            _notify.ReportAgentName = (_taskSettings.SourceAgent.AgentName);

                                            _notify.exportPath = (ScheduleInfo.exportPath + "\\" + ScheduleInfo.exportFileName);

                                            _notify.PublishPath = (ScheduleInfo.publishPath);

                                            _notify.NotificationType = ("Email");

                                            _notify.Description = (GetReportType(taskType));

                                            _notify.Remarks = (@"Email Sent");

                                            _notify.JobId = (id.ToString());

                                            _notify.StartTime = (dtemail.ToString());

                                            _notify.EndTime = (DateTime.Now.ToString());

                                            TimeSpan ts = DateTime.Now.Subtract(dtemail);

                                            string ElapsedTime = string.Format("{0:D2}:{1:D2}:{2:D2}",
                                                     ts.Hours,
                                                     ts.Minutes,
                                                     ts.Seconds);

                                            _notify.ElapsedTime = (ElapsedTime);

                                            ctx.NotificationCenters.Add(_notify);

                                            ctx.SaveChanges();
                                        }
                                        TaskRunnerEvent.TaskRunnerEventSource.OnRefreshNotification();

                                    }
                                }

                                if (ScheduleInfo.isPublish)
                                {
                                    DateTime dtpublish = DateTime.Now;
                                    bool publishFailed = false;

                                    try
                                    {
                                        // Publishing also receives id. A throw sets the flag that
                                        // skips the notification, but the refresh event is still
                                        // raised.
                                        new PublishForSchedule(reportName, id, _taskSettings,TaskName) { crp = AgentLicenseType }.PublishReport();
                                    }
                                    catch (Exception ex)
                                    {
                                        Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(BroadcastServiceCallback), nameof(runtaskAsync), new[] { "publish", ex.Message });
                                        publishFailed = true;
                                    }
                                    finally
                                    {

                                        if (!publishFailed)
                                        using (SharePointContext ctx = new SharePointContext(connection.GetConnectionString()))
                                        {

                                            NotificationCenter _notify = new NotificationCenter();
                                            _notify.ReportName = (reportName);

                                            _notify.ReportType = (taskType);

                                            _notify.ReportUrl = (_taskSettings.ReportInfo.reportURL);

                                            _notify.ReportStatus = ("Published Successfully");

                                            _notify.ReportAgentName = (_taskSettings.SourceAgent.AgentName);

                                            _notify.exportPath = (ScheduleInfo.exportPath + "\\" + ScheduleInfo.exportFileName);

                                            _notify.PublishPath = (ScheduleInfo.publishPath);

                                            _notify.NotificationType = ("Publish");

                                            _notify.Description = (GetReportType(taskType));

                                            _notify.Remarks = (@"Successfully Published to the Document Library");

                                            _notify.JobId = (id.ToString());

                                            _notify.StartTime = (dtpublish.ToString());

                                            _notify.EndTime = (DateTime.Now.ToString());

                                            TimeSpan ts = DateTime.Now.Subtract(dtpublish);

                                            string ElapsedTime = string.Format("{0:D2}:{1:D2}:{2:D2}",
                                                     ts.Hours,
                                                     ts.Minutes,
                                                     ts.Seconds);

                                            _notify.ElapsedTime = (ElapsedTime);

                                            ctx.NotificationCenters.Add(_notify);
                                            ctx.SaveChanges();

                                        }
                                        TaskRunnerEvent.TaskRunnerEventSource.OnRefreshNotification();
                                    }


                                }

                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors not caught by an inner block end the method here with only their message
                // logged. These include an unknown task name, missing settings or a failed save in
                // a finally block.
                Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog(nameof(BroadcastServiceCallback), nameof(RunTaskAsync), new[] { ex.Message });
            }
        }
    }
}
