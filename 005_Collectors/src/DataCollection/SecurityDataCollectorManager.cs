/*
 * Runs one security report chosen by the manager's ReportName, then writes a short completion
 * message for the client. OnCollect matches the name against fixed report titles, builds a
 * ReportScopeExecutor over the manager and hands it the matching collector, so the report data
 * itself comes from those collectors. CreateXMLForClient then writes a Data element that marks the
 * job Completed, closes and rewinds the message stream, and passes the report log file to the
 * broadcast callback as the activity log. OnCollect reports success in every case, and errors are
 * only logged.
 */
using System;
using System.IO;
using AgentCore;
using Reporting;
using ErrorLogger = ErrorLogHost.ErrorLogger;

namespace DataCollection
{
    internal sealed class SecurityDataCollectorManager : DataCollectorBase
    {
        /// <summary>
        /// Alias for the inherited Manager, read on every access. It holds no state of its own, so
        /// both names refer to the same manager.
        /// </summary>
        private ReportRequestManager _manager { get { return Manager; } }
        public SecurityDataCollectorManager(ReportRequestManager manager)
            : base("SecurityDataCollectorManager", manager)
        {
        }
        /// <summary>
        /// Collect Security Data
        /// </summary>
        /// <returns></returns>
        protected override bool OnCollect()
        {
            // The casts to IReportManager are explicit. A manager that does not implement that
            // interface throws InvalidCastException, which the catch below logs, and no completion
            // message is written.
            try
            {
                string ReportName = this.Manager.ReportName;
                // A C# string switch matches exactly and is case-sensitive. A ReportName with
                // different spelling, casing or spacing matches no case; then no collector runs,
                // but the completion message is still written.
                switch (ReportName)
                {
                    case "Authentication Providers":
                        {
                            // Every case follows this pattern: a new executor for the run over the
                            // manager, given one collector built from the same manager. Adding a
                            // report means adding a case that pairs its title with its collector
                            // class.
                            ReportScopeExecutor executor = new ReportScopeExecutor((IReportManager)Manager);
                            ICollectReport operation = new AuthenticationProvidersDataCollector((IReportManager)Manager);
                            executor.Execute(operation);
                        }
                        break;
                    case "Effective Permissions of List Items":
                        {
                            ReportScopeExecutor executor = new ReportScopeExecutor((IReportManager)Manager);
                            ICollectReport operation = new EffectivePermissionsOfListItemsDataCollector((IReportManager)Manager);
                            executor.Execute(operation);
                        }
                        break;
                    case "Effective Permissions of Lists":
                        {
                            ReportScopeExecutor executor = new ReportScopeExecutor((IReportManager)Manager);
                            ICollectReport operation = new EffectivePermissionsOfListsDataCollector((IReportManager)Manager);
                            executor.Execute(operation);
                        }
                        break;
                    case "Effective Permissions of Sites":
                        {
                            ReportScopeExecutor executor = new ReportScopeExecutor((IReportManager)Manager);
                            ICollectReport operation = new EffectivePermissionsOfSitesDataCollector((IReportManager)Manager);
                            executor.Execute(operation);
                        }
                        break;
                    case "Inheritance Broken but no changes to Permission":
                        {
                            ReportScopeExecutor executor = new ReportScopeExecutor((IReportManager)Manager);
                            ICollectReport operation = new InheritanceBrokenButNoChangesToPermissionsDataCollector((IReportManager)Manager);
                            executor.Execute(operation);
                        }
                        break;
                    case "Deleted Users in AD":
                        {
                            ReportScopeExecutor executor = new ReportScopeExecutor((IReportManager)Manager);
                            ICollectReport operation = new DeletedUsersInADDataCollector((IReportManager)Manager);
                            executor.Execute(operation);
                        }
                        break;
                    case "Disabled Users in AD":
                        {
                            ReportScopeExecutor executor = new ReportScopeExecutor((IReportManager)Manager);
                            ICollectReport operation = new DisabledUsersInADDataCollector((IReportManager)Manager);
                            executor.Execute(operation);
                        }
                        break;
                    case "Limited Access Permissions":
                        {
                            ReportScopeExecutor executor = new ReportScopeExecutor((IReportManager)Manager);
                            ICollectReport operation = new LimitedAccessPermissionsDataCollector((IReportManager)Manager);
                            executor.Execute(operation);
                        }
                        break;
                    case "List Folders Security":
                        {
                            ReportScopeExecutor executor = new ReportScopeExecutor((IReportManager)Manager);
                            ICollectReport operation = new ListFoldersSecurityDataCollector((IReportManager)Manager);
                            executor.Execute(operation);
                        }
                        break;
                    case "List Item Security":
                        {
                            ReportScopeExecutor executor = new ReportScopeExecutor((IReportManager)Manager);
                            ICollectReport operation = new ListItemSecurityDataCollector((IReportManager)Manager);
                            executor.Execute(operation);
                        }
                        break;
                    case "List Items with Empty Permission":
                        {
                            ReportScopeExecutor executor = new ReportScopeExecutor((IReportManager)Manager);
                            ICollectReport operation = new ListItemsWithEmptyPermissionDataCollector((IReportManager)Manager);
                            executor.Execute(operation);
                        }
                        break;
                    case "List Items with Unique Permissions":
                        {
                            ReportScopeExecutor executor = new ReportScopeExecutor((IReportManager)Manager);
                            ICollectReport operation = new ListItemsWithUniquePermissionsDataCollector((IReportManager)Manager);
                            executor.Execute(operation);
                        }
                        break;

                    case "Lists with Empty Permission":
                        {
                            ReportScopeExecutor executor = new ReportScopeExecutor((IReportManager)Manager);
                            ICollectReport operation = new ListsWithEmptyPermissionDataCollector((IReportManager)Manager);
                            executor.Execute(operation);
                        }
                        break;
                    case "Lists with Unique Permissions":
                        {
                            ReportScopeExecutor executor = new ReportScopeExecutor((IReportManager)Manager);
                            ICollectReport operation = new ListsWithUniquePermissionsDataCollector((IReportManager)Manager);
                            executor.Execute(operation);
                        }
                        break;
                    case "Site Collection Administrators":
                        {
                            ReportScopeExecutor executor = new ReportScopeExecutor((IReportManager)Manager);
                            ICollectReport operation = new SiteCollectionAdministratorsDataCollector((IReportManager)Manager);
                            executor.Execute(operation);
                        }
                        break;
                    case "Site Group Settings":
                        {
                            ReportScopeExecutor executor = new ReportScopeExecutor((IReportManager)Manager);
                            ICollectReport operation = new SiteGroupSettingsDataCollector((IReportManager)Manager);
                            executor.Execute(operation);
                        }
                        break;
                    case "List Permissions":
                        {
                            ReportScopeExecutor executor = new ReportScopeExecutor((IReportManager)Manager);
                            ICollectReport operation = new ListPermissionsDataCollector((IReportManager)Manager);
                            executor.Execute(operation);
                        }
                        break;
                    case "Site Permission Levels":
                        {
                            ReportScopeExecutor executor = new ReportScopeExecutor((IReportManager)Manager);
                            ICollectReport operation = new SitePermissionLevelsDataCollector((IReportManager)Manager);
                            executor.Execute(operation);
                        }
                        break;
                    case "Site Permissions":
                        {
                            ReportScopeExecutor executor = new ReportScopeExecutor((IReportManager)Manager);
                            ICollectReport operation = new SitePermissionsDataCollector((IReportManager)Manager);
                            executor.Execute(operation);
                        }
                        break;
                    case "Site Security":
                        {
                            ReportScopeExecutor executor = new ReportScopeExecutor((IReportManager)Manager);
                            ICollectReport operation = new SiteSecurityDataCollector((IReportManager)Manager);
                            executor.Execute(operation);
                        }
                        break;
                    case "Sites with Empty Permission":
                        {
                            ReportScopeExecutor executor = new ReportScopeExecutor((IReportManager)Manager);
                            ICollectReport operation = new SitesWithEmptyPermissionDataCollector((IReportManager)Manager);
                            executor.Execute(operation);
                        }
                        break;
                    case "Sites with Unique Permissions":
                        {
                            ReportScopeExecutor executor = new ReportScopeExecutor((IReportManager)Manager);
                            ICollectReport operation = new SitesWithUniquePermissionsDataCollector((IReportManager)Manager);
                            executor.Execute(operation);
                        }
                        break;
                    case "Inaccessible Objects":
                        {
                            // This report title is served by
                            // SharePointObjectsUserPermDataCollector, whose class name differs
                            // from the title.
                            ReportScopeExecutor executor = new ReportScopeExecutor((IReportManager)Manager);
                            ICollectReport operation = new SharePointObjectsUserPermDataCollector((IReportManager)Manager);
                            executor.Execute(operation);
                        }
                        break;
                    case "Effective Permissions of Users":
                        {
                            ReportScopeExecutor executor = new ReportScopeExecutor((IReportManager)Manager);
                            ICollectReport operation = new EffectivePermissionsOfUsersDataCollector((IReportManager)Manager);
                            executor.Execute(operation);
                        }
                        break;
                }
                // Reached only when the chosen collector returns normally. An exception from
                // Execute jumps to the catch, so that run writes no completion message and this
                // path does not close the writer.
                CreateXMLForClient();
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLoggerInstance().WriteLog("SecurityDataCollectorManager", "OnCollect()", new string[] { ex.Message });
            }

            // Returns true even when collection or message writing failed; failures show only in
            // the error log.
            return true;
        }

        #region Supporting methods
        /// <summary>
        /// Writes the completion Data element, then in the finally closes the writer and rewinds
        /// the stream before handing over the activity log. Exceptions thrown from the finally are
        /// not caught here and reach the catch in OnCollect.
        /// </summary>
        private void CreateXMLForClient()
        {
            try
            {
                MessageWriter.WriteStartElement("Data");
                // Scope carries the fixed value Completed here, marking the end of the job rather
                // than a request scope.
                XmlWriterExtensions.WriteElement(MessageWriter, "Scope", "Completed");
                XmlWriterExtensions.WriteElement(MessageWriter, "JobId", _manager.JobID);
                XmlWriterExtensions.WriteElement(MessageWriter, "ReportName", _manager.ReportName);
                MessageWriter.WriteEndElement();
            }
            catch (Exception ex)
            {
                // Errors here are logged under the label UsageDataCollecterManager, not under this
                // class name, which matters when searching the log.
                ErrorLogger.GetLoggerInstance().WriteLog("UsageDataCollecterManager", "CreateXMLForClient()", new string[] { ex.Message });
            }
            finally
            {
                // Flush, close and rewind run even after a write error, so the reader starts at
                // position 0 of whatever was written.
                MessageWriter.Flush();
                MessageWriter.Close();
                Streams.MessageStream.Position = 0;

                if (_manager.reportLogWriter != null)
                {
                    // The file name is read before Dispose because the writer is not used after
                    // disposal. The file is then reopened by path.
                    string path = _manager.reportLogWriter.GetFileName();
                    _manager.reportLogWriter.Dispose();
                    // FileMode.Open needs the file to exist and throws otherwise; such an
                    // exception ends up logged by OnCollect, which still returns true.
                    FileStream activityStream = new FileStream(path, FileMode.Open); ;
                    // The stream is handed on only when a callback is set, and it starts at the
                    // beginning of the file.
                    if (BroadcastCallback != null)
                        BroadcastCallback.OnActivityLog(activityStream);

                }

            }
        }
        #endregion
    }
}
