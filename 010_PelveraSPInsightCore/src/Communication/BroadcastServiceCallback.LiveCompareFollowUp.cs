/*
 * Runs the follow-up actions of a live compare job between two sites: it reads the license type of
 * each site's agent from the database, then runs export, email and publish in that order, each
 * only when its schedule flag is set. All three steps build the same list of tree nodes by pairing
 * each id in TempJobId with the SiteDetails entry at the same index, and the export and publish
 * steps both pass the two license types to the workbook exporter. Each step catches and logs its
 * own exception, so a failed step does not stop the next one. Each step's finally block records a
 * NotificationCenter row with status and timing, then raises a notification refresh.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.ServiceModel;
using Pelvera.SPInsight.Core.Common;
using Pelvera.SPInsight.Core.Exporting;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.Windows.Application;
using Pelvera.Windows.Application.Logging;
using Microsoft.SharePoint.Client;
using Pelvera.SPInsight.Core.Compare;
using System.Threading.Tasks;
using System.Xml.XPath;
using DocumentFormat.OpenXml.Math;
using System.Data.Entity;

namespace Pelvera.SPInsight.Core.Communication
{
    public partial class BroadcastServiceCallback : IBroadcastServiceCallback, IDisposable
    {
        #region Event Handler

        /// <summary>
        /// Runs the scheduled follow-ups for the current job using _jobData, _DBInfo and TempJobId.
        /// Any exception that escapes a step's finally block, such as a failed database save,
        /// reaches the outer catch and skips the steps after it.
        /// </summary>
        public async Task runtask()
        {

            try
            {
                // Supplies the connection string for the agent license lookup. The steps below
                // take theirs from _DBInfo instead.
                DBConnectionString _dbConn = new DBConnectionString();


                #region Live Compare
                string connectionString;

                connectionString = _dbConn.GetConnectionString();
                // Both license types default to Eval and keep that value when there are no live
                // compare settings.
                EvalTypeEnum entity1AgentLicenceType = Common.EvalTypeEnum.Eval, entity2AgentLicenceType = Common.EvalTypeEnum.Eval;

                // SiteDetails is read at index 0 and index 1, so the settings must hold at least
                // two sites: the first and second compared entities.
                if (this._jobData._liveCompareSettings != null)
                {
                    var entity1AgentName = this._jobData._liveCompareSettings.SiteDetails[0].SourceAgent.AgentName;
                    var entity2AgentName = this._jobData._liveCompareSettings.SiteDetails[1].SourceAgent.AgentName;
                    var entity1AgentPort = this._jobData._liveCompareSettings.SiteDetails[0].SourceAgent.AgentPortNumber;
                    var entity2AgentPort = this._jobData._liveCompareSettings.SiteDetails[1].SourceAgent.AgentPortNumber;
                    using (SharePointContext context = new SharePointContext(connectionString))
                    {
                        // Finds the agent row whose ServerName and Port match the first site's
                        // source agent. FirstOrDefault returns the first match if several rows
                        // share that pair.
                        ProvisionAgent ProvisionAgent1 = context.ProvisionAgents.
                        Where(m =>
                        m.ServerName == entity1AgentName
                        && m.Port == entity1AgentPort).FirstOrDefault();
                        // The stored LicenseType is cast straight to EvalTypeEnum, so its numeric
                        // value must match a member of that enum.
                        entity1AgentLicenceType = (Common.EvalTypeEnum)ProvisionAgent1.LicenseType;
                        ProvisionAgent ProvisionAgent2 = context.ProvisionAgents.
                        Where(m => m.ServerName == entity2AgentName
                        && m.Port == entity2AgentPort).FirstOrDefault();
                        entity2AgentLicenceType = (Common.EvalTypeEnum)ProvisionAgent2.LicenseType;
                    }
                }

                // Start and end times begin at DateTime.MinValue. When a step fails before its end
                // time is set, the notification records MinValue as the end.
                DateTime exportStartTime = DateTime.MinValue;
                DateTime exportEndTime = DateTime.MinValue;
                DateTime emailStartTime = DateTime.MinValue;
                DateTime emailEndTime = DateTime.MinValue;
                DateTime publishStartTime = DateTime.MinValue;
                DateTime publishEndTime = DateTime.MinValue;
                // Each flag becomes true only on the last line of its step's try block. The
                // finally block reads it to choose between the success and failure texts.
                bool exportSucceeded = false;
                bool emailSucceeded = false;
                bool publishSucceeded = false;

                // Without ScheduleInfo no follow-up runs and no notification is written.
                if (this._jobData.ScheduleInfo != null)
                {

                    // Export step: writes the compare workbook to the user-chosen export path and
                    // file name.
                    if (this._jobData.ScheduleInfo.isExportNeeded)
                    {
                        try
                        {
                            // Set before any work, so the recorded start time covers node building
                            // as well as the export.
                            exportStartTime = DateTime.Now;
                            #region export
                            List<SPTreeNodeInformation> _treenodeInfo1 = new List<SPTreeNodeInformation>();
                            // TempJobId is a comma-separated list of job ids, one for each
                            // compared site. For example, "12,15" yields two nodes: JobId 12 with
                            // the Scope of SiteDetails[0], and JobId 15 with the Scope of
                            // SiteDetails[1]. A non-numeric id makes Convert.ToInt32 throw, which
                            // sends the step to its catch block.
                            string[] jobids = this.TempJobId.Split(',');
                            int jobidexp = 0;
                            foreach (string s in jobids)
                            {
                                SPTreeNodeInformation nodeInfo = new SPTreeNodeInformation();
                                // Only the first node, the one at index 0, is marked primary.
                                if (jobidexp == 0)
                                {
                                    nodeInfo.IsPrimary = true;
                                }
                                nodeInfo.JobId = System.Convert.ToInt32(s);
                                // The node at index i takes its scope from SiteDetails[i], so
                                // SiteDetails needs an entry for every id in TempJobId.
                                nodeInfo.Scope = this._jobData._liveCompareSettings.SiteDetails[jobidexp].SourceSite.Scope;
                                _treenodeInfo1.Add(nodeInfo);
                                jobidexp++;
                            }

                            // Only the first site's Scope decides the node type for the whole
                            // export. A Scope of 3 selects List, and any other value keeps Site.
                            var type = SPTreeNodeType.Site;
                            if (this._jobData._liveCompareSettings.SiteDetails[0].SourceSite.Scope == 3)
                            {
                                type = SPTreeNodeType.List;
                            }

                            // The output path is exportPath and exportFileName joined with a
                            // backslash. The exporter is given the node list, the chosen type and
                            // the _DBInfo connection string.
                            using (XlsxExporter _xlsxExport = new XlsxExporter(null, this._DBInfo.dataAccessUtility.mv.GetConnectionString(), this._jobData.ScheduleInfo.exportPath + "\\" + this._jobData.ScheduleInfo.exportFileName, _treenodeInfo1, type,Common.Product.EvalType))
                            {
                                _xlsxExport.entity1AgentLicenseType = entity1AgentLicenceType;
                                _xlsxExport.entity2AgentLicenseType = entity2AgentLicenceType;
                                // The license types must be set on the exporter before
                                // CompareExcel runs, which is why they are assigned just above it.
                                await _xlsxExport.CompareExcel();
                            }
                            // Reached only if CompareExcel completes without throwing.
                            exportEndTime = DateTime.Now;
                            exportSucceeded = true;
                            #endregion
                        }
                        catch (Exception ex)
                        {
                            // Only the exception message is logged. Control then falls through to
                            // the finally block, which records the failure.
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "runtask", "export", ex.Message);

                        }
                        finally
                        {

                            // The notification is written whether the export succeeded or failed,
                            // using a separate database context that is disposed right after the
                            // save.
                            using (SharePointContext objContext = new SharePointContext(_DBInfo.dataAccessUtility.mv.GetConnectionString()))
                            {
                                NotificationCenter _notification = new NotificationCenter();
                                _notification.ReportName = this._jobData.reportName;
                                _notification.ReportType = this._jobData.TaskType;
                                _notification.ReportUrl = this._jobData._liveCompareSettings.SiteDetails[0].SourceSite.URL + "," + 
                                    this._jobData._liveCompareSettings.SiteDetails[1].SourceSite.URL;
                                // The status and Remarks texts depend only on exportSucceeded.
                                _notification.ReportStatus = exportSucceeded ? "Exported Successfully" : "Export Failed";
                                _notification.ReportAgentName = this._jobData._liveCompareSettings.SiteDetails[0].SourceAgent.AgentName;
                                // The recorded path is the schedule's export location, the same
                                // text the exporter was given.
                                _notification.exportPath = _jobData.ScheduleInfo.exportPath + "\\" + _jobData.ScheduleInfo.exportFileName;
                                _notification.PublishPath = _jobData.ScheduleInfo.publishPath;
                                _notification.NotificationType = "Export";
                                _notification.Description = this._DBInfo.dataAccessUtility.GetReportType(this._jobData.TaskType);
                                _notification.Remarks = exportSucceeded ? "Report Successfully Exported" : "Report Export Failed";
                                _notification.JobId = this.TempJobId;
                                // The times are stored as strings in the current culture's format.
                                _notification.StartTime = exportStartTime.ToString();
                                _notification.EndTime = exportEndTime.ToString();
                                // For example, a start of 10:00:00 and an end of 11:02:05 give
                                // "01:02:05". Days are not part of the format, so a span of 26
                                // hours shows as "02:00:00".
                                TimeSpan ts = (exportEndTime - exportStartTime);
                                string elapsedTime = String.Format("{0:D2}:{1:D2}:{2:D2}", ts.Hours, ts.Minutes, ts.Seconds);
                                _notification.ElapsedTime = elapsedTime;
                                // SaveChanges commits the row before the refresh event is raised,
                                // so listeners that reload notifications can see it.
                                objContext.NotificationCenters.Add(_notification);
                                objContext.SaveChanges();
                            }

                            // Raised after every export attempt, whether or not it succeeded.
                            TaskRunnerEventSource.OnRefreshNotification();
                        }
                    }

                    // Email step: runs after the export step whatever that step's outcome. It
                    // rebuilds the same node list and type independently of the export step.
                    if (this._jobData.ScheduleInfo.isEmailNeeded)
                    {
                        try
                        {
                            emailStartTime = DateTime.Now;
                            #region email
                            List<SPTreeNodeInformation> _treenodeInfo1 = new List<SPTreeNodeInformation>();
                            string[] jobids = this.TempJobId.Split(',');
                            int jobidexp = 0;
                            foreach (string s in jobids)
                            {
                                SPTreeNodeInformation nodeInfo = new SPTreeNodeInformation();
                                if (jobidexp == 0)
                                {
                                    nodeInfo.IsPrimary = true;
                                }
                                nodeInfo.JobId = System.Convert.ToInt32(s);
                                nodeInfo.Scope = this._jobData._liveCompareSettings.SiteDetails[jobidexp].SourceSite.Scope;
                                _treenodeInfo1.Add(nodeInfo);
                                jobidexp++;
                            }

                            var type = SPTreeNodeType.Site;
                            if (this._jobData._liveCompareSettings.SiteDetails[0].SourceSite.Scope == 3)
                            {
                                type = SPTreeNodeType.List;
                            }

                            // Both names start empty and are filled by reference from the settings
                            // read below.
                            var _strServerName = "";
                            var _strSMTPServerName = "";
                            Pelvera.SPInsight.Core.Models.EmailFile _emailFile = new Pelvera.SPInsight.Core.Models.EmailFile();
                            _emailFile._reportName = this._jobData.TaskName;
                            // The settings read returns false when the SMTP settings cannot be
                            // obtained. The send is then skipped and no exception is thrown, so
                            // the step ends with emailSucceeded still false.
                            if( _emailFile.GetSMTPServerSettingsFromXML(ref _strServerName, ref _strSMTPServerName) )
                            {
                                await _emailFile.ExporttoLocalForLiveCompare(_treenodeInfo1, type, _strSMTPServerName,
                                    this._jobData.ScheduleInfo.toAddress, this._jobData.TaskName,this._jobData.ScheduleInfo.emailDescription,
                                        _strServerName,false);
                                // Set only after the send task completes without throwing.
                                emailSucceeded = true;
                            }
                            // Set whether or not the mail was sent, so a skipped send still
                            // records a real end time.
                            emailEndTime = DateTime.Now;
                            #endregion
                        }
                        catch (Exception ex)
                        {
                            // Logged under the "email" tag. The finally block below still records
                            // the attempt.
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "runtask", "email", ex.Message);

                        }
                        finally
                        {

                            // Same notification shape as the export step, with the type set to
                            // Email and the email-specific status and Remarks texts.
                            using (SharePointContext objContext = new SharePointContext(_DBInfo.dataAccessUtility.mv.GetConnectionString()))
                            {
                                NotificationCenter _notification = new NotificationCenter();
                                _notification.ReportName = this._jobData.reportName;
                                _notification.ReportType = this._jobData.TaskType;
                                _notification.ReportUrl = this._jobData._liveCompareSettings.SiteDetails[0].SourceSite.URL + "," +
                                    this._jobData._liveCompareSettings.SiteDetails[1].SourceSite.URL;
                                _notification.ReportStatus = emailSucceeded ? "Emailed Successfully" : "Email Failed";
                                _notification.ReportAgentName = this._jobData._liveCompareSettings.SiteDetails[0].SourceAgent.AgentName;
                                _notification.exportPath = _jobData.ScheduleInfo.exportPath + "\\" + _jobData.ScheduleInfo.exportFileName;
                                _notification.PublishPath = _jobData.ScheduleInfo.publishPath;
                                _notification.NotificationType = "Email";
                                _notification.Description = this._DBInfo.dataAccessUtility.GetReportType(this._jobData.TaskType);
                                // Any failure, including the skipped send, produces the "Email Not
                                // Sent" text.
                                _notification.Remarks = emailSucceeded ? "Email Sent" : "Email Not Sent";
                                _notification.JobId = this.TempJobId;
                                // If the send threw, emailEndTime is still MinValue at this point.
                                _notification.StartTime = emailStartTime.ToString();
                                _notification.EndTime = emailEndTime.ToString();
                                TimeSpan ts = (emailEndTime - emailStartTime);
                                string elapsedTime = String.Format("{0:D2}:{1:D2}:{2:D2}", ts.Hours, ts.Minutes, ts.Seconds);
                                _notification.ElapsedTime = elapsedTime;
                                objContext.NotificationCenters.Add(_notification);
                                objContext.SaveChanges();
                            }

                            TaskRunnerEventSource.OnRefreshNotification();
                        }
                    }

                    
                    // Publish step: builds the workbook again at a fixed location under the config
                    // folder, then hands that file to the publisher.
                    if (this._jobData.ScheduleInfo.isPublishNeeded)
                    {

                        // Declared outside the try block so the path stays in scope for the whole
                        // step.
                        string exportPath = "";
                        try
                        {
                            publishStartTime = DateTime.Now;
                            #region export
                            List<SPTreeNodeInformation> _treenodeInfo1 = new List<SPTreeNodeInformation>();
                            string[] jobids = this.TempJobId.Split(',');
                            int jobidexp = 0;
                            foreach (string s in jobids)
                            {
                                SPTreeNodeInformation nodeInfo = new SPTreeNodeInformation();
                                if (jobidexp == 0)
                                {
                                    nodeInfo.IsPrimary = true;
                                }
                                nodeInfo.JobId = System.Convert.ToInt32(s);
                                nodeInfo.Scope = this._jobData._liveCompareSettings.SiteDetails[jobidexp].SourceSite.Scope;
                                _treenodeInfo1.Add(nodeInfo);
                                jobidexp++;
                            }

                            var type = SPTreeNodeType.Site;
                            if (this._jobData._liveCompareSettings.SiteDetails[0].SourceSite.Scope == 3)
                            {
                                type = SPTreeNodeType.List;
                            }

                            // The workbook goes to the config folder rather than to the user's
                            // export path, so this step does not depend on the export step having
                            // run.
                            string configFolderPath = TaskManagerBase.ConfigFolderPath; 
                            exportPath = string.Empty;
                            // For example, a report named "Weekly" gives
                            // "<ConfigFolderPath>\Weekly.xlsx". A later run with the same report
                            // name builds its workbook at the same path.
                            exportPath = string.Format("{0}\\{1}.xlsx", configFolderPath ,this._jobData.reportName);

                            using (XlsxExporter _xlsxExport = new XlsxExporter(null, this._DBInfo.dataAccessUtility.mv.GetConnectionString(), exportPath, _treenodeInfo1, type,Common.Product.EvalType))
                            {
                                _xlsxExport.entity1AgentLicenseType = entity1AgentLicenceType;
                                _xlsxExport.entity2AgentLicenseType = entity2AgentLicenceType;
                                await _xlsxExport.CompareExcel();
                            }

                            // The publisher gets the report name, the _DBInfo job id, the live
                            // compare settings and the task name. LiveComparePublish receives the
                            // workbook path just written.
                            var _publish = new PublishForSchedule(this._jobData.reportName, this._DBInfo.jobId, this._jobData._liveCompareSettings, this._jobData.TaskName);
                            _publish.LiveComparePublish(exportPath);
                            publishEndTime = DateTime.Now;
                            // Marked successful only after both the export and the publish call
                            // return without throwing.
                            publishSucceeded = true;
                            #endregion
                        }
                        catch (Exception ex)
                        {
                            // Logged under the "publish" tag. A failure in either the workbook
                            // export or the publish call ends up here.
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "runtask", "publish", ex.Message);

                        }
                        finally
                        {

                            using (SharePointContext objContext = new SharePointContext(_DBInfo.dataAccessUtility.mv.GetConnectionString()))
                            {
                                NotificationCenter _notification = new NotificationCenter();
                                _notification.ReportName = this._jobData.reportName;
                                _notification.ReportType = this._jobData.TaskType;
                                _notification.ReportUrl = this._jobData._liveCompareSettings.SiteDetails[0].SourceSite.URL + "," +
                                    this._jobData._liveCompareSettings.SiteDetails[1].SourceSite.URL;
                                _notification.ReportStatus = publishSucceeded ? "Published Successfully" : "Publish Failed";
                                _notification.ReportAgentName = this._jobData._liveCompareSettings.SiteDetails[0].SourceAgent.AgentName;
                                // Records the schedule's export path, not the config-folder path
                                // that was actually published.
                                _notification.exportPath = _jobData.ScheduleInfo.exportPath + "\\" + _jobData.ScheduleInfo.exportFileName;
                                _notification.PublishPath = _jobData.ScheduleInfo.publishPath;
                                _notification.NotificationType = "Publish";
                                _notification.Description = this._DBInfo.dataAccessUtility.GetReportType(this._jobData.TaskType);
                                _notification.Remarks = publishSucceeded ? "Successfully Published to the Document Library" : "Failed to Publish to the Document Library";
                                _notification.JobId = this.TempJobId;
                                _notification.StartTime = publishStartTime.ToString();
                                _notification.EndTime = publishEndTime.ToString();
                                TimeSpan ts = (publishEndTime - publishStartTime);
                                string elapsedTime = String.Format("{0:D2}:{1:D2}:{2:D2}", ts.Hours, ts.Minutes, ts.Seconds);
                                _notification.ElapsedTime = elapsedTime;
                                objContext.NotificationCenters.Add(_notification);
                                objContext.SaveChanges();
                            }

                            // Raised after the publish notification is saved, as in the other two
                            // steps.
                            TaskRunnerEventSource.OnRefreshNotification();
                        }
                    }                
                }
                #endregion
            }
            catch (Exception ex)
            {
                // Catches anything the step-level handlers do not: the connection setup, the agent
                // license lookup, and errors thrown inside a finally block.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "runtask", "Completed", "Live Compare", ex.Message);
            }
            
        }
        #endregion
    }
}
