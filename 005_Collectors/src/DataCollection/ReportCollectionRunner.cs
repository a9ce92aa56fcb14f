/*
 * Runs the collector for one named report and then writes the completion message for the client.
 * OnCollect maps the manager's page name to a report-specific collector and passes it to a fresh
 * ReportScopeExecutor. CreateXMLForClient then writes a Data element with the job ID, the report
 * name and, for audit, item-history and checked-out-document reports, an AvailableDate taken from
 * SharePoint or from the manager. After the message stream is closed and rewound, any file stream
 * the manager holds is reopened by its path and handed to the broadcast callback. Exceptions are
 * swallowed or traced along the way, and OnCollect always returns true.
 */
using System;
using System.IO;
using System.Linq;
using Microsoft.SharePoint;
using AgentCore;
using Reporting;

namespace DataCollection {
    internal sealed class ReportCollectionRunner : DataCollectorBase {
        /// <summary>
        /// Alias for the base class's Manager, used by the XML-writing code.
        /// </summary>
        private ReportRequestManager reportManager { get { return Manager; } }
        public ReportCollectionRunner(ReportRequestManager manager)
            : base("SecurityDataCollectorManager", manager) {
        }

        /// <summary>
        /// If the page matches no case, including a null page, nothing is collected, but the
        /// completion XML is still written. If a collector throws, the empty catch swallows it and
        /// CreateXMLForClient is skipped, so no completion element is written, yet true is still
        /// returned.
        /// </summary>
        protected override bool OnCollect() {
            try {                
                // The switch matches the exact, case-sensitive page string, while
                // CreateXMLForClient later branches on ReportName. The two are separate manager
                // fields, and only ReportName decides which AvailableDate is written.
                switch (Manager.page) {
                    
                        // Every case follows the same pattern: a new executor and a new collector
                        // are both built on the same Manager, and the collector is passed to
                        // Execute. Adding a report means adding a case with its own collector
                        // class.
                        case "Audit Checked-In Items":
                        ReportScopeExecutor ObjOrgCheckedInItemsData = new ReportScopeExecutor(Manager);
                        ICollectReport ObjresultDataCheckedInItems = new AuditCheckedInItemsDataCollector(Manager);
                        ObjOrgCheckedInItemsData.Execute(ObjresultDataCheckedInItems);
                        break;

                    case "Audit Checked-Out Items":
                        ReportScopeExecutor ObjOrgCheckedOutItemsData = new ReportScopeExecutor(Manager);
                        ICollectReport ObjresultDataCheckedOutItems = new AuditCheckedOutItemsDataCollector(Manager);
                        ObjOrgCheckedOutItemsData.Execute(ObjresultDataCheckedOutItems);
                        break;

                    case "Audit Copied Items":
                        ReportScopeExecutor ObjOrgCopiedItemsData = new ReportScopeExecutor(Manager);
                        ICollectReport ObjresultDataCopiedItems = new AuditCopiedItemsDataCollector(Manager);
                        ObjOrgCopiedItemsData.Execute(ObjresultDataCopiedItems);
                        break;

                    case "Audit Custom Events":
                        ReportScopeExecutor ObjOrgCustomEventsData = new ReportScopeExecutor(Manager);
                        ICollectReport ObjresultDataCustomEvents = new AuditCustomEventsDataCollector(Manager);
                        ObjOrgCustomEventsData.Execute(ObjresultDataCustomEvents);
                        break;
                    case "Audit Deleted Lists":
                        ReportScopeExecutor ObjOrgDeletedListsData = new ReportScopeExecutor(Manager);
                        ICollectReport ObjresultDataDeletedLists = new AuditDeletedListsDataCollector(Manager);
                        ObjOrgDeletedListsData.Execute(ObjresultDataDeletedLists);
                        break;

                    case "Audit Deleted Sites":
                        ReportScopeExecutor ObjOrgDeletedSitesData = new ReportScopeExecutor(Manager);
                        ICollectReport ObjresultDataDeletedSites = new AuditDeletedSitesDataCollector(Manager);
                        ObjOrgDeletedSitesData.Execute(ObjresultDataDeletedSites);
                        break;

                    case "Audit Group Member Changes":
                        ReportScopeExecutor ObjOrgGroupMemberChangesData = new ReportScopeExecutor(Manager);
                        ICollectReport ObjresultDataGroupMemberChanges = new AuditGroupMemberChangesDataCollector(Manager);
                        ObjOrgGroupMemberChangesData.Execute(ObjresultDataGroupMemberChanges);
                        break;

                    case "Audit Item Actions":
                        ReportScopeExecutor ObjOrgItemsActionsData = new ReportScopeExecutor(Manager);
                        ICollectReport ObjresultDataItemsActions = new AuditItemActionsDataCollector(Manager);
                        ObjOrgItemsActionsData.Execute(ObjresultDataItemsActions);
                        break;

                    case "Audit Log Trimming":
                        ReportScopeExecutor ObjOrgLogTrimmingData = new ReportScopeExecutor(Manager);
                        ICollectReport ObjresultDataLogTrimming = new AuditLogTrimmingDataCollector(Manager);
                        ObjOrgLogTrimmingData.Execute(ObjresultDataLogTrimming);
                        break;

                    case "Audit Page Visits":
                        ReportScopeExecutor ObjOrgPageVisitsData = new ReportScopeExecutor(Manager);
                        ICollectReport ObjresultDataPageVisits = new AuditPageVisitsDataCollector(Manager);
                        ObjOrgPageVisitsData.Execute(ObjresultDataPageVisits);
                        break;

                    case "Audit Permission Changes":
                        ReportScopeExecutor ObjOrgPermissionChangesData = new ReportScopeExecutor(Manager);
                        ICollectReport ObjresultDataPermissionChanges = new AuditPermissionChangesDataCollector(Manager);
                        ObjOrgPermissionChangesData.Execute(ObjresultDataPermissionChanges);
                        break;

                    case "Audit Permission Level Changes":
                        ReportScopeExecutor ObjOrgPermissionLevelChangesData = new ReportScopeExecutor(Manager);
                        ICollectReport ObjresultDataPermissionLevelChanges = new AuditPermissionLevelChangesDataCollector(Manager);
                        ObjOrgPermissionLevelChangesData.Execute(ObjresultDataPermissionLevelChanges);
                        break;

                    case "Audit Profile Changed":
                        ReportScopeExecutor ObjOrgProfileChangedData = new ReportScopeExecutor(Manager);
                        ICollectReport ObjresultDataProfileChanged = new AuditProfileChangedDataCollector(Manager);
                        ObjOrgProfileChangedData.Execute(ObjresultDataProfileChanged);
                        break;

                    case "Audit Renamed Items":
                        ReportScopeExecutor ObjOrgRenamedItemsData = new ReportScopeExecutor(Manager);
                        ICollectReport ObjresultDataRenamedItems = new AuditRenamedItemsDataCollector(Manager);
                        ObjOrgRenamedItemsData.Execute(ObjresultDataRenamedItems);
                        break;

                    case "Audit Restored Items":
                        ReportScopeExecutor ObjOrgRestoredItemsData = new ReportScopeExecutor(Manager);
                        ICollectReport ObjresultDataRestoredItems = new AuditRestoredItemsDataCollector(Manager);
                        ObjOrgRestoredItemsData.Execute(ObjresultDataRestoredItems);
                        break;

                    case "Audit Search":
                        ReportScopeExecutor ObjOrgSearchData = new ReportScopeExecutor(Manager);
                        ICollectReport ObjresultDataSearch = new AuditSearchDataCollector(Manager);
                        ObjOrgSearchData.Execute(ObjresultDataSearch);
                        break;

                    case "Audit Settings Changes":
                        ReportScopeExecutor ObjOrgSettingsChangesData = new ReportScopeExecutor(Manager);
                        ICollectReport ObjresultDataSettingsChanges = new AuditSettingsChangesDataCollector(Manager);
                        ObjOrgSettingsChangesData.Execute(ObjresultDataSettingsChanges);
                        break;

                    case "Audit Visited Items":
                        ReportScopeExecutor ObjOrgVisitedItemsData = new ReportScopeExecutor(Manager);
                        ICollectReport ObjresultDataVisitedItems = new AuditVisitedItemsDataCollector(Manager);
                        ObjOrgVisitedItemsData.Execute(ObjresultDataVisitedItems);
                        break;


                    // The non-audit reports follow. Their AvailableDate handling in
                    // CreateXMLForClient depends on the exact report names checked there.
                    case "Checked Out Documents (Library Only)":
                        ReportScopeExecutor ObjOrgCheckedOutDocumentsLibraryOnlyData = new ReportScopeExecutor(Manager);
                        ICollectReport ObjresultCheckedOutDocumentsLibraryOnly = new CheckedOutDocumentsLibraryOnlyDataCollector(Manager);
                        ObjOrgCheckedOutDocumentsLibraryOnlyData.Execute(ObjresultCheckedOutDocumentsLibraryOnly);
                        break;

                    case "Farm Features":
                        ReportScopeExecutor ObjOrgFarmFeaturesData = new ReportScopeExecutor(Manager);
                        ICollectReport ObjresultDataFarmFeatures = new FarmFeaturesDataCollector(Manager);
                        ObjOrgFarmFeaturesData.Execute(ObjresultDataFarmFeatures);
                        break;

                    case "Last Deleted Items":
                        ReportScopeExecutor ObjOrgLastDeletedItemsData = new ReportScopeExecutor(Manager);
                        ICollectReport ObjresultDataLastDeletedItems = new LastDeletedItemsDataCollector(Manager);
                        ObjOrgLastDeletedItemsData.Execute(ObjresultDataLastDeletedItems);
                        break;

                    case "Last Modified Items":
                        ReportScopeExecutor ObjOrgLastModifiedItemsData = new ReportScopeExecutor(Manager);
                        ICollectReport ObjresultDataLastModifiedItems = new LastModifiedItemsDataCollector(Manager);
                        ObjOrgLastModifiedItemsData.Execute(ObjresultDataLastModifiedItems);
                        break;

                    case "Newly Added Items":
                        ReportScopeExecutor ObjOrgNewlyAddedItemsData = new ReportScopeExecutor(Manager);
                        ICollectReport ObjresultDataNewlyAddedItems = new NewlyAddedItemsDataCollector(Manager);
                        ObjOrgNewlyAddedItemsData.Execute(ObjresultDataNewlyAddedItems);
                        break;

                    case "Sandboxed Solutions":
                        ReportScopeExecutor ObjOrgSandboxedSolutionsData = new ReportScopeExecutor(Manager);
                        ICollectReport ObjresultDataSandboxedSolutions = new SandboxedSolutionsDataCollector(Manager);
                        ObjOrgSandboxedSolutionsData.Execute(ObjresultDataSandboxedSolutions);
                        break;

                    case "Site Collection Features":
                        ReportScopeExecutor ObjOrgSiteCollectionFeaturesData = new ReportScopeExecutor(Manager);
                        ICollectReport ObjresultDataSiteCollectionFeatures = new SiteCollectionFeaturesDataCollector(Manager);
                        ObjOrgSiteCollectionFeaturesData.Execute(ObjresultDataSiteCollectionFeatures);
                        break;

                    case "Site Features":
                        ReportScopeExecutor ObjOrgSiteFeaturesData = new ReportScopeExecutor(Manager);
                        ICollectReport ObjresultDataSiteFeatures = new SiteFeaturesDataCollector(Manager);
                        ObjOrgSiteFeaturesData.Execute(ObjresultDataSiteFeatures);
                        break;

                    case "Web Application Features":
                        ReportScopeExecutor ObjOrgWebApplicationFeaturesData = new ReportScopeExecutor(Manager);
                        ICollectReport ObjresultDataWebApplicationFeatures = new WebApplicationFeaturesDataCollector(Manager);
                        ObjOrgWebApplicationFeaturesData.Execute(ObjresultDataWebApplicationFeatures);
                        break;

                    case "Web Application User Permissions":
                        ReportScopeExecutor ObjOrgWebApplicationUserPermissionsData = new ReportScopeExecutor(Manager);
                        ICollectReport ObjresultDataWebApplicationUserPermissions = new WebApplicationUserPermissionsDataCollector(Manager);
                        ObjOrgWebApplicationUserPermissionsData.Execute(ObjresultDataWebApplicationUserPermissions);
                        break;

                    case "Web Part Pages Security":
                        ReportScopeExecutor ObjOrgWebPartPagesSecurityData = new ReportScopeExecutor(Manager);
                        ICollectReport ObjresultDataWebPartPagesSecurity = new WebPartPagesSecurityDataCollector(Manager);
                        ObjOrgWebPartPagesSecurityData.Execute(ObjresultDataWebPartPagesSecurity);
                        break;

                    // The "User Visits" page is served by UserActivitiesDataCollector, so the page
                    // name and the collector name differ here.
                    case "User Visits":
                        ReportScopeExecutor ObjOrgUserVisitsData = new ReportScopeExecutor(Manager);
                        ICollectReport ObjresultDataUserVisits = new UserActivitiesDataCollector(Manager);
                        ObjOrgUserVisitsData.Execute(ObjresultDataUserVisits);
                        break;
                }

                // Reached only when the selected collector returns without throwing.
                CreateXMLForClient();
            }
            catch (Exception)
            {
            }
            return true;
        }

        /// <summary>
        /// Writes the completion element and, if present, passes the manager's file stream to the
        /// callback. Errors while writing elements are traced, and the finally always flushes,
        /// closes and rewinds the message stream.
        /// </summary>
        private void CreateXMLForClient() {
            try {
                MessageWriter.WriteStartElement("Data");
                MessageWriter.WriteElement("Scope", "Completed");
                MessageWriter.WriteElement("JobId", reportManager.JobID);
                MessageWriter.WriteElement("ReportName", reportManager.ReportName);
                // This is a case-sensitive substring test on ReportName, so any report name
                // containing "Audit" takes the audit-log lookup.
                if (reportManager.ReportName.Contains("Audit")) {
                    // Starts at the current time, which is what gets written if the lookup throws
                    // or finds no entries.
                    DateTime availableDate = DateTime.Now;
                    GetAuditCollectionWebSinceDateTime(reportManager.Url, ref availableDate);
                    MessageWriter.WriteElement("AvailableDate", availableDate);
                }
                else if (reportManager.ReportName == "Last Deleted Items" || reportManager.ReportName == "Last Modified Items" || reportManager.ReportName == "Newly Added Items") {
                    // These three item-history reports use the value already stored on the manager
                    // instead of querying SharePoint.
                    MessageWriter.WriteElement("AvailableDate", reportManager.DataAvailableSince);
                }
                else if (reportManager.ReportName == "Checked Out Documents (Library Only)") {
                    // For checked-out documents, the available date is the web's creation time. As
                    // with the audit branch, it stays at the current time if the lookup fails.
                    DateTime availableDate = DateTime.Now;
                    GetDataSourceAvailability(reportManager.Url, ref availableDate);
                    MessageWriter.WriteElement("AvailableDate", availableDate);
                }
                // If an exception occurs before this call, the Data element is left unclosed, but
                // the finally still flushes and closes the writer.
                MessageWriter.WriteEndElement();
            }
            catch (Exception error) {
                ErrorLogHost.ErrorLogger.GetManager().WriteTraceLog("UsageDataCollectorManager", "CreateXMLForClient()", new string[] { error.Message });
            }
            finally {
                MessageWriter.Flush();
                MessageWriter.Close();
                Streams.MessageStream.Position = 0;
                // A null file stream means there is no activity log to hand over, and only the
                // message stream is finalized.
                if (reportManager.fileStream != null) {
                    // The path is read before Dispose because it comes from the object being
                    // disposed.
                    string sFilePath = reportManager.fileStream.GetFilePath();
                    reportManager.fileStream.Dispose();
                    // The file is reopened by path with FileMode.Open, so it must still exist. Any
                    // exception here escapes the finally and is swallowed by OnCollect's catch.
                    // The new stream is passed to the callback and not disposed in this method.
                    FileStream fileStream = new FileStream(sFilePath, FileMode.Open);
                    if (BroadcastCallback != null)
                        BroadcastCallback.OnActivityLog(fileStream);
                }
            }
        }

        /// <summary>
        /// Sets availableDate to the time of an entry in the site's audit log, read under the
        /// identity of the requesting user. Any failure leaves the caller's value unchanged.
        /// </summary>
        private void GetAuditCollectionWebSinceDateTime(string WebURL, ref DateTime availableDate) {
            try {
                using (SPSite ObjSite = new SPSite(WebURL))
                using (SPWeb ObjWeb = ObjSite.OpenWeb()) {
                // UserID is converted to an integer and looked up among the web's users. A
                // non-numeric ID or an unknown user throws, which the empty catch absorbs.
                SPUser ObjSPUser = ObjWeb.AllUsers.GetByID(Convert.ToInt32(reportManager.UserID));
                // Opening a second SPSite with the user's token makes the audit query run with
                // that user's permissions rather than the process identity's.
                using (SPSite ImpersonateSite = new SPSite(ObjWeb.Url, ObjSPUser.UserToken))
                using (SPWeb ImpersonateWeb = ImpersonateSite.OpenWeb()) {
                SPAuditQuery ObjCollQuery = null;
                SPAuditEntryCollection ObjCollEntries = null;
                //Query for Audit Collection for Web Since the Audit Available Date
                ObjCollQuery = new SPAuditQuery(ImpersonateWeb.Site);
                // At most five entries are requested, but only the first one returned is used.
                ObjCollQuery.RowLimit = 5;
                ObjCollEntries = ImpersonateWeb.Audit.GetEntries(ObjCollQuery);
                // With no audit entries returned, availableDate keeps the value the caller passed
                // in.
                if (ObjCollEntries.Count > 0) {
                    availableDate = ObjCollEntries[0].Occurred;
                }
                }
                }
            }
            catch (Exception) {

            }
        }

        /// <summary>
        /// Sets availableDate to the web's Created time. A failure to open the site or web leaves
        /// the caller's value as it was.
        /// </summary>
        private void GetDataSourceAvailability(string WebURL, ref DateTime availableDate) {
            try {
                using (SPSite ObjSite = new SPSite(WebURL))
                using (SPWeb ObjWeb = ObjSite.OpenWeb())
                    availableDate = ObjWeb.Created;
            }
            catch (Exception) {

            }
        }
    }
}
