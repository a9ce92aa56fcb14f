/*
 * Sends a security report request to the data collector whose report name matches, runs that
 * collector through a ReportScopeExecutor, and then writes a short completion record to the
 * message stream. The record holds a Scope of "Completed", the job id and the report name. After
 * it is written, the writer is closed, the stream is rewound and any activity log file is handed
 * to the message broadcaster. The completion record is written both when collection succeeds and
 * when the chosen collector throws, so the client gets it in either case.
 */
using System;
using System.Collections.Generic;
using ReportCollection;
using Reporting;

namespace Collectors
{
    sealed class SecurityDataCollectorManager : CollectorBase
    {
        #region Constructor
        /// <summary>
        /// Passes the fixed collector name and the request manager to the base class.
        /// </summary>
        public SecurityDataCollectorManager(ReportRequestManager manager)
            : base("SecurityDataCollectorManager",manager)
        {
        }
        #endregion

        /// <summary>
        /// Returns false when the collector throws, after logging the error.
        /// </summary>
        protected override bool OnCollect()
        {
            // This flag is set just before the completion record is written, so the catch can tell
            // whether CreateXMLForClient has already been entered and must not be called a second
            // time on a closed writer.
            bool recordAttempted = false;
            try
            {
                // Report names are matched exactly and are case-sensitive. A name with no matching
                // case runs no collector, yet the completion record is still written and true is
                // returned.
                string reportName = Manager.ReportName;
                switch (reportName)
                {
                    // Each case builds a new ReportScopeExecutor over the same manager and hands
                    // it a newly built collector for that report.
                    case "Authentication Providers": new ReportScopeExecutor(Manager).Execute(new AuthenticationProvidersDataCollector(Manager));
                        break;
                    case "Effective Permissions of List Items": new ReportScopeExecutor(Manager).Execute(new EffectivePermissionsOfListItemsDataCollector(Manager));
                    break;
                    case "Effective Permissions of Lists": new ReportScopeExecutor(Manager).Execute(new EffectivePermissionsOfListsDataCollector(Manager));
                    break;
                    case "Effective Permissions of Sites": new ReportScopeExecutor(Manager).Execute(new EffectivePermissionsOfSitesDataCollector(Manager));
                    break;
                    case "Inheritance Broken but no changes to Permission": new ReportScopeExecutor(Manager).Execute(new InheritanceBrokenButNoChangesToPermissionsDataCollector(Manager));
                    break;
                    case "Deleted Users in AD" : new ReportScopeExecutor(Manager).Execute(new DeletedUsersInADDataCollector(Manager));
                    break;
                    case "Disabled Users in AD": new ReportScopeExecutor(Manager).Execute(new DisabledUsersInADDataCollector(Manager));
                    break;
                    case "Limited Access Permissions" : new ReportScopeExecutor(Manager).Execute(new LimitedAccessPermissionsDataCollector(Manager));
                    break;
                    case "List Folders Security" : new ReportScopeExecutor(Manager).Execute(new ListFoldersSecurityDataCollector(Manager));
                    break;
                    case "List Item Security" : new ReportScopeExecutor(Manager).Execute(new ListItemSecurityDataCollector(Manager));
                    break;
                    case "List Items with Empty Permission" : new ReportScopeExecutor(Manager).Execute(new ListItemsWithEmptyPermissionDataCollector(Manager));
                    break;
                    case "List Items with Unique Permissions" : new ReportScopeExecutor(Manager).Execute(new ListItemsWithUniquePermissionsDataCollector(Manager));
                    break;
                    case "Lists with Empty Permission" : new ReportScopeExecutor(Manager).Execute(new ListsWithEmptyPermissionDataCollector(Manager));
                    break;
                    case "Lists with Unique Permissions" : new ReportScopeExecutor(Manager).Execute(new ListsWithUniquePermissionsDataCollector(Manager));
                    break;
                    case "Site Collection Administrators" : new ReportScopeExecutor(Manager).Execute(new SiteCollectionAdministratorsDataCollector(Manager));
                    break;
                    case "Site Group Settings" : new ReportScopeExecutor(Manager).Execute(new SiteGroupSettingsDataCollector(Manager));
                    break;
                    case "List Permissions" : new ReportScopeExecutor(Manager).Execute(new ListPermissionsDataCollector(Manager));
                    break;
                    case "Site Permission Levels" : new ReportScopeExecutor(Manager).Execute(new SitePermissionLevelsDataCollector(Manager));
                    break;
                    case "Site Permissions" : new ReportScopeExecutor(Manager).Execute(new SitePermissionsDataCollector(Manager));
                    break;
                    case "Site Security" : new ReportScopeExecutor(Manager).Execute(new SiteSecurityDataCollector(Manager));
                    break;
                    case "Sites with Empty Permission" : new ReportScopeExecutor(Manager).Execute(new SitesWithEmptyPermissionDataCollector(Manager));
                    break;
                    case "Sites with Unique Permissions" : new ReportScopeExecutor(Manager).Execute(new SitesWithUniquePermissionsDataCollector(Manager));
                    break;
                    case "Inaccessible Objects": new ReportScopeExecutor(Manager).Execute(new SharePointObjectsUserPermDataCollector(Manager));
                    break;
                    case "Effective Permissions of Users": new ReportScopeExecutor(Manager).Execute(new EffectivePermissionsOfUsersDataCollector(Manager));
                    break;

                }

                // If the selected collector throws, the error is logged and the completion
                // message is written from the catch instead.
                recordAttempted = true;
                CreateXMLForClient();
            }
            catch (Exception exception)
            {
                ErrorLogHost.ErrorLogger.GetInstance().WriteErrorLogFile("SecurityDataCollectorManager", "OnCollect()", new string[] { exception.Message }); 
                if (!recordAttempted)
                {
                    // This call is reached only when the failure came from the dispatch above,
                    // before any completion record was written.
                    CreateXMLForClient();
                }
                return false;
            }
            return true;
        }

        /// <summary>
        /// Writes a Data element holding Scope "Completed", JobId and ReportName, taken from
        /// m_rManager. Write errors are logged and not rethrown. The finally block then flushes and
        /// closes the writer, rewinds the stream to position 0 and, when a log writer exists,
        /// passes its file to the broadcaster.
        /// </summary>
        private void CreateXMLForClient()
        {
            try
            {
                
                this.XmlWriter2.WriteStartElement("Data");

                XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "Scope", "Completed");
                XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "JobId", this.m_rManager.JobID);
                
                XmlWriterHelper.WriteElement<string>(this.XmlWriter2, "ReportName", this.m_rManager.ReportName);
                this.XmlWriter2.WriteEndElement();

            }
            catch (Exception exception)
            {
                ErrorLogHost.ErrorLogger.GetInstance().WriteErrorLogFile("UsageDataCollecterManager", "CreateXMLForClient()", new string[] { exception.Message }); 
            }
            finally
            {
                this.XmlWriter2.Flush();
                this.XmlWriter2.Close();
                // Rewinding happens even if writing failed, so a reader always starts at the
                // beginning of whatever was written.
                this.MessageLog.MessageStream.Position = 0L;

                if (this.m_rManager.LogWriter != null)
                {
                    // The file path is read before the writer is disposed, and the file is
                    // reopened only after disposal.
                    string logFilePath = this.m_rManager.LogWriter.GetFilePath();
                    this.m_rManager.LogWriter.Dispose();


                    // FileMode.Open throws if the log file does not exist.
                    System.IO.FileStream fs = new System.IO.FileStream(logFilePath, System.IO.FileMode.Open);

                    if (m_messageBroadcaster != null)
                    {
                        // When a broadcaster is set, the opened stream is handed to OnActivityLog
                        // and is not closed in this method.
                        m_messageBroadcaster.OnActivityLog(fs);
                    }
                }
            }
        }
    }
}
