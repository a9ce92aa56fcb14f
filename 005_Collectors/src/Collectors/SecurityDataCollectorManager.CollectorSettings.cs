/*
 * Runs one report's data collector, chosen by the report name, and then writes a closing "Data"
 * XML record that marks the job as completed. OnCollect maps Manager.ReportName to a collector and
 * runs it through a new ReportScopeExecutor. It then calls CreateXmlForClient, which writes the
 * job id, the report name and, for some reports, an AvailableDate taken from SharePoint or from
 * the settings. CreateXmlForClient also closes the writer, rewinds the message stream and passes
 * any temp file on to the activity listener, so it must run last and only once.
 */
namespace Collectors
{
    using Microsoft.SharePoint;
    using System;
    using System.DirectoryServices;
    using System.IO;
    using System.Web;
    using Pelvera.DockitSPMgrService.Reporting;
    using Infrastructure;

    internal sealed class SecurityDataCollectorManager : DataCollectorBase
    {
        /// <summary>
        /// Passes a fixed collector name and the shared settings object to the base class, which
        /// exposes them as Manager and Settings.
        /// </summary>
        public SecurityDataCollectorManager(Infrastructure.CollectorSettings manager) : base("SecurityDataCollectorManager", manager)
        {
        }

        /// <summary>
        /// Returns true when the collector and the completion record finish without an exception
        /// escaping, and false when the dispatch throws.
        /// </summary>
        protected override bool OnCollect()
        {
            // Set just before the record is written, so the catch block writes the record only if
            // the failure came first and never writes it a second time after the writer was
            // closed.
            bool recordAttempted = false;
            try
            {
                string s = Manager.ReportName;
                // Names must match exactly and case-sensitively. A name with no matching case runs
                // no collector, but the completion record is still written. Each case builds its
                // own ReportScopeExecutor over the same Manager.
                switch (s)
                {
                    case "Audit Checked-In Items":
                        new ReportScopeExecutor(Manager).Execute(new AuditCheckedInItemsDataCollector(Manager));
                        break;
                    case "Audit Checked-Out Items":
                        new ReportScopeExecutor(Manager).Execute(new AuditCheckedOutItemsDataCollector(Manager));
                        break;
                    case "Audit Copied Items":
                        new ReportScopeExecutor(Manager).Execute(new AuditCopiedItemsDataCollector(Manager));
                        break;
                    case "Audit Custom Events":
                        new ReportScopeExecutor(Manager).Execute(new AuditCustomEventsDataCollector(Manager));
                        break;
                    case "Audit Deleted Lists":
                        new ReportScopeExecutor(Manager).Execute(new AuditDeletedListsDataCollector(Manager));
                        break;
                    case "Audit Deleted Sites":
                        new ReportScopeExecutor(Manager).Execute(new AuditDeletedSitesDataCollector(Manager));
                        break;
                    case "Audit Group Member Changes":
                        new ReportScopeExecutor(Manager).Execute(new AuditGroupMemberChangesDataCollector(Manager));
                        break;
                    case "Audit Item Actions":
                        new ReportScopeExecutor(Manager).Execute(new AuditItemActionsDataCollector(Manager));
                        break;
                    case "Audit Log Trimming":
                        new ReportScopeExecutor(Manager).Execute(new AuditLogTrimmingDataCollector(Manager));
                        break;
                    case "Audit Page Visits":
                        new ReportScopeExecutor(Manager).Execute(new AuditPageVisitsDataCollector(Manager));
                        break;
                    case "Audit Permission Changes":
                        new ReportScopeExecutor(Manager).Execute(new AuditPermissionChangesDataCollector(Manager));
                        break;
                    case "Audit Permission Level Changes":
                        new ReportScopeExecutor(Manager).Execute(new AuditPermissionLevelChangesDataCollector(Manager));
                        break;
                    case "Audit Profile Changed":
                        new ReportScopeExecutor(Manager).Execute(new AuditProfileChangedDataCollector(Manager));
                        break;
                    case "Audit Renamed Items":
                        new ReportScopeExecutor(Manager).Execute(new AuditRenamedItemsDataCollector(Manager));
                        break;
                    case "Audit Restored Items":
                        new ReportScopeExecutor(Manager).Execute(new AuditRestoredItemsDataCollector(Manager));
                        break;
                    case "Audit Search":
                        new ReportScopeExecutor(Manager).Execute(new AuditSearchDataCollector(Manager));
                        break;
                    case "Audit Settings Changes":
                        new ReportScopeExecutor(Manager).Execute(new AuditSettingsChangesDataCollector(Manager));
                        break;
                    case "Audit Visited Items":
                        new ReportScopeExecutor(Manager).Execute(new AuditVisitedItemsDataCollector(Manager));
                        break;
                    case "Checked Out Documents (Library Only)":
                        new ReportScopeExecutor(Manager).Execute(new CheckedOutDocumentsLibraryOnlyDataCollector(Manager));
                        break;
                    case "Farm Features":
                        new ReportScopeExecutor(Manager).Execute(new FarmFeaturesDataCollector(Manager));
                        break;
                    case "Last Deleted Items":
                        new ReportScopeExecutor(Manager).Execute(new LastDeletedItemsDataCollector(Manager));
                        break;
                    case "Last Modified Items":
                        new ReportScopeExecutor(Manager).Execute(new LastModifiedItemsDataCollector(Manager));
                        break;
                    case "Newly Added Items":
                        new ReportScopeExecutor(Manager).Execute(new NewlyAddedItemsDataCollector(Manager));
                        break;
                    case "Sandboxed Solutions":
                        new ReportScopeExecutor(Manager).Execute(new SandboxedSolutionsDataCollector(Manager));
                        break;
                    case "Site Collection Features":
                        new ReportScopeExecutor(Manager).Execute(new SiteCollectionFeaturesDataCollector(Manager));
                        break;
                    case "Site Features":
                        new ReportScopeExecutor(Manager).Execute(new SiteFeaturesDataCollector(Manager));
                        break;
                    case "Web Application Features":
                        new ReportScopeExecutor(Manager).Execute(new WebApplicationFeaturesDataCollector(Manager));
                        break;
                    case "Web Application User Permissions":
                        new ReportScopeExecutor(Manager).Execute(new WebApplicationUserPermissionsDataCollector(Manager));
                        break;
                    case "Web Part Pages Security":
                        new ReportScopeExecutor(Manager).Execute(new WebPartPagesSecurityDataCollector(Manager));
                        break;
                    // This report name maps to UserActivitiesDataCollector, whose name does not
                    // follow the report name.
                    case "User Visits":
                        new ReportScopeExecutor(Manager).Execute(new UserActivitiesDataCollector(Manager));
                        break;

                }
                recordAttempted = true;
                CreateXmlForClient();

            }
            catch (Exception exception)
            {
                DiagnosticsHost.ErrorLogHost.GetInstance().WriteError("SecurityDataCollectorManager", "OnCollect()", new string[] { exception.Message });
                if (!recordAttempted)
                {
                    CreateXmlForClient();
                }
                return false;
            }
            // A failing collector is logged and reported as failure; the completion record is
            // still written when the collector failed before it.
            return true;
        }

        /// <summary>
        /// Writes a single Data element with Scope set to "Completed". Its finally block closes
        /// Writer, so no XML can be written after this call.
        /// </summary>
        private void CreateXmlForClient()
        {
            try
            {
                DateTime now;
                Writer.WriteStartElement("Data");
                XmlElementWriter.WriteElement<string>(Writer, "Scope", "Completed");
                XmlElementWriter.WriteElement<string>(Writer, "JobId", Settings.JobID);
                XmlElementWriter.WriteElement<string>(Writer, "ReportName", Settings.ReportName);
                // A case-sensitive substring test that runs before the other branches, so any
                // report name containing "Audit" takes this path. For example, "Audit Search" gets
                // an AvailableDate read from the site's audit log, or the current time if that
                // lookup fails.
                if (Settings.ReportName.Contains("Audit"))
                {
                    now = System.DateTime.Now;
                    FetchLaterTime(Settings.Url, ref now);
                    XmlElementWriter.WriteElement<System.DateTime>(Writer, "AvailableDate", now);
                }
                else if ((Settings.ReportName == "Last Deleted Items") || (Settings.ReportName == "Last Modified Items") || (Settings.ReportName == "Newly Added Items"))
                {
                    XmlElementWriter.WriteElement<System.DateTime>(Writer, "AvailableDate", Settings.DataAvailableSince);
                }
                else if (Settings.ReportName == "Checked Out Documents (Library Only)")
                {
                    now = System.DateTime.Now;
                    FetchLaterTimeForDocument(Settings.Url, ref now);
                    XmlElementWriter.WriteElement<System.DateTime>(Writer, "AvailableDate", now);
                }
                Writer.WriteEndElement();
            }
            catch (Exception exception)
            {
                // Failures while writing are only logged, so OnCollect still returns true when the
                // record is incomplete.
                DiagnosticsHost.ErrorLogHost.GetInstance().WriteError("UsageDataCollectorManager", "CreateXMLForClient()", new string[] { exception.Message });
            }
            finally
            {
                // The writer is flushed and closed before MessageContext.MessageStream is rewound
                // to position 0, so a later reader starts from the beginning of the stream.
                Writer.Flush();
                Writer.Close();
                MessageContext.MessageStream.Position = 0L;

                // The path is read before the temp file object is disposed. The file is then
                // reopened by that path and handed to ActivityListener, if one is set.
                if (Settings.TempFile != null)
                {
                    string path = Settings.TempFile.GetPath();
                    ((IDisposable)Settings.TempFile).Dispose();
                    FileStream _stream = new System.IO.FileStream(path, FileMode.Open);
                    if (ActivityListener != null)
                    {
                        ActivityListener.OnActivityLog(_stream);
                    }
                }

            }
        }
        /// <summary>
        /// Opens the web at the given URL, then reopens it under the user token of the user whose
        /// id is Settings.UserID. The audit query therefore runs as that user. The query is scoped
        /// to the site collection, limited to five rows, and read through the web's Audit object.
        /// When any entries return, dt becomes the Occurred time of the first one. Every exception,
        /// including a non-numeric UserID failing Convert.ToInt32, is swallowed, and dt keeps the
        /// caller's value.
        /// </summary>
        private void FetchLaterTime(string strurl, ref DateTime dt)
        {
            try
            {
                SPWeb objSPWeb = new SPSite(strurl).OpenWeb();
                SPUser objSPUser = objSPWeb.AllUsers.GetByID(System.Convert.ToInt32(Settings.UserID));
                objSPWeb = new SPSite(objSPWeb.Url, objSPUser.UserToken).OpenWeb();
                SPAuditQuery objSPAuditQuery = null;
                SPAuditEntryCollection objSPAuditEntryCollection = null;
                SPAudit objSPAudit = null;
                objSPAuditQuery = new SPAuditQuery(objSPWeb.Site);
                objSPAuditQuery.RowLimit = 5;
                objSPAudit = objSPWeb.Audit;
                objSPAuditEntryCollection = objSPAudit.GetEntries(objSPAuditQuery);
                // When no entries come back, dt is left as the caller's DateTime.Now.
                if ((objSPAuditEntryCollection.Count) > 0)
                {
                    dt = ((SPAuditEntry)objSPAuditEntryCollection[0]).Occurred;
                }
            }
            catch (Exception)
            {
            }
        }
        /// <summary>
        /// Sets dt to the creation time of the web at the URL. If opening the site or web throws,
        /// dt keeps the caller's current time.
        /// </summary>
        private void FetchLaterTimeForDocument(string strurl, ref DateTime dt)
        {
            try
            {
                SPWeb objSPWeb = new SPSite(strurl).OpenWeb();
                dt = objSPWeb.Created;
            }
            catch (Exception)
            {
            }
        }


    }
}
