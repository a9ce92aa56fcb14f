/*
 * Runs the report named by the manager's CurrentReportName. Each known name maps to one data
 * collector, which a fresh ReportScopeExecutor executes. Some collectors also receive the
 * executor's ListOfUrlToCalculateData, so for those the executor is kept in a local before the
 * collector is built. After the switch, CreateXMLForClient writes a Data element scoped Completed,
 * with flags for some reports. It then closes the writer and passes the client message file to the
 * activity logger. An unrecognised report name runs no collector, but the completion XML is still
 * produced.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Reporting;
using ReportCollection;

namespace Collectors
{
    internal sealed class UsageDataCollector : CollectorBase
    {
        #region Constructor

        /// <summary>
        /// The string passed to the base constructor is the name this collector is registered
        /// under, and it differs from the class name.
        /// </summary>
        public UsageDataCollector(ReportRequestManager manager)
            : base("UsageDataCollecterBase", manager)
        {
        }

        #endregion

        #region RedefinedFunction For OperationBase

        /// <summary>
        /// Returns false when the collection throws, after logging the error; otherwise true.
        /// </summary>
        protected override bool OnCollect()
        {
            try
            {
                // Matching is exact and case-sensitive. A name that differs in casing or spacing
                // matches no case, and because there is no default branch, nothing is collected.
                string ReportName = Manager.CurrentReportName;

                switch (ReportName)
                {
                    case "Content Alerts":
                        new ReportScopeExecutor(Manager).Execute(new ContentAlertsDataCollector(Manager));
                        break;
                    case "Content Databases":
                        new ReportScopeExecutor(Manager).Execute(new ContentDatabasesDataCollector(Manager));
                        break;
                    case "Content Type Utilization":
                        new ReportScopeExecutor(Manager).Execute(new ContentTypeUtilizationDataCollector(Manager));
                        break;
                    case "File Types":
                        new ReportScopeExecutor(Manager).Execute(new FileTypesDataCollector(Manager));
                        break;
                    case "Inactive Users":
                        // The executor is created first because the collector's constructor needs
                        // its ListOfUrlToCalculateData. That property is read before Execute runs.
                        // The same pattern is used for List Hits, Page Hits, the Site Hits and
                        // Site Visitors reports, the three Stale reports and Site Usage Summary.
                        ReportScopeExecutor ExecutorInactiveUsers = new ReportScopeExecutor(Manager);
                        ExecutorInactiveUsers.Execute(new InactiveUsersDataCollector(Manager, ExecutorInactiveUsers.ListOfUrlToCalculateData));
                        break;
                    case "Invited Users - Feature Status":
                        new ReportScopeExecutor(Manager).Execute(new InvitedUsersDataCollector(Manager));
                        break;
                    case "List Activity":
                        new ReportScopeExecutor(Manager).Execute(new ListActivityDataCollector(Manager));
                        break;
                    case "List Columns":
                        new ReportScopeExecutor(Manager).Execute(new ListColumnsDataCollector(Manager));
                        break;
                    case "List Hits":
                        ReportScopeExecutor ExecutorListHits = new ReportScopeExecutor(Manager);
                        ExecutorListHits.Execute(new ListHitsDataCollector(Manager, ExecutorListHits.ListOfUrlToCalculateData));
                        break;
                    case "List Hits - Monthly Usage":
                        ReportScopeExecutor ListHitsMonthlyUsageExecutor = new ReportScopeExecutor(Manager);
                        ListHitsMonthlyUsageExecutor.Execute(new ListHitsMonthlyUsageDataCollector(Manager, ListHitsMonthlyUsageExecutor.ListOfUrlToCalculateData));
                        break;
                    case "List Item Metadata":
                        new ReportScopeExecutor(Manager).Execute(new ListItemMetadataDataCollector(Manager));
                        break;
                    case "List Item Summary":
                        new ReportScopeExecutor(Manager).Execute(new ListItemSummaryDataCollector(Manager));
                        break;
                    case "List Summary":
                        new ReportScopeExecutor(Manager).Execute(new ListSummaryDataCollector(Manager));
                        break;
                    case "List Views":
                        new ReportScopeExecutor(Manager).Execute(new ListViewsDataCollector(Manager));
                        break;
                    case "List Visits":
                        new ReportScopeExecutor(Manager).Execute(new ListVisitsDataCollector(Manager));
                        break;
                    case "List Workflow Settings":
                        new ReportScopeExecutor(Manager).Execute(new ListWorkflowSettingsDataCollector(Manager));
                        break;
                    case "List Workflow Status":
                        new ReportScopeExecutor(Manager).Execute(new ListWorkflowStatusDataCollector(Manager));
                        break;
                    case "Managed Metadata Collection":
                        new ReportScopeExecutor(Manager).Execute(new ManagedMetadataCollectionDataCollector(Manager));
                        break;
                    case "Page Hits":
                        ReportScopeExecutor ExecutorPageHits = new ReportScopeExecutor(Manager);
                        ExecutorPageHits.Execute(new PageHitsDataCollector(Manager, ExecutorPageHits.ListOfUrlToCalculateData));
                        break;
                    case "Page Hits - Monthly Usage":
                        ReportScopeExecutor ExecutorPageHitsMonthlyUsage = new ReportScopeExecutor(Manager);
                        ExecutorPageHitsMonthlyUsage.Execute(new PageHitsMonthlyUsageDataCollector(Manager, ExecutorPageHitsMonthlyUsage.ListOfUrlToCalculateData));
                        break;
                    case "Page Visits":
                        new ReportScopeExecutor(Manager).Execute(new PageVisitsDataCollector(Manager));
                        break;
                    case "Publishing Pages and Layouts":
                        new ReportScopeExecutor(Manager).Execute(new PublishingPagesAndLayoutsDataCollector(Manager));
                        break;
                    case "Recycle Bin Summary":
                        new ReportScopeExecutor(Manager).Execute(new RecycleBinSummaryDataCollector(Manager));
                        break;
                    // Site Activity and List Activity also get an AvailableDate element in the
                    // completion XML.
                    case "Site Activity":
                        new ReportScopeExecutor(Manager).Execute(new SiteActivityDataCollector(Manager));
                        break;
                    case "Site Collection Summary":
                        new ReportScopeExecutor(Manager).Execute(new SiteCollectionSummaryDataCollector(Manager));
                        break;
                    case "Site Hits Summary":
                        ReportScopeExecutor ExecutorSiteHitsSummary = new ReportScopeExecutor(Manager);
                        ExecutorSiteHitsSummary.Execute(new SiteHitsSummaryDataCollector(Manager, ExecutorSiteHitsSummary.ListOfUrlToCalculateData));
                        break;
                    case "Site Hits Summary - Monthly Usage":
                        ReportScopeExecutor ExecutorSiteHitsSummaryMonthlyUsage = new ReportScopeExecutor(Manager);
                        ExecutorSiteHitsSummaryMonthlyUsage.Execute(new SiteHitsSummaryMonthlyUsageDataCollector(Manager, ExecutorSiteHitsSummaryMonthlyUsage.ListOfUrlToCalculateData));
                        break;
                    case "Site Summary":
                        new ReportScopeExecutor(Manager).Execute(new SiteSummaryDataCollector(Manager));
                        break;
                    case "Site Usage Summary":
                        ReportScopeExecutor ExecutorSiteUsageSummary = new ReportScopeExecutor(Manager);
                        ExecutorSiteUsageSummary.Execute(new SiteUsageSummaryDataCollector(Manager, ExecutorSiteUsageSummary.ListOfUrlToCalculateData));
                        break;
                    case "Site Visitors":
                        ReportScopeExecutor ExecutorSiteVisitors = new ReportScopeExecutor(Manager);
                        ExecutorSiteVisitors.Execute(new SiteVisitorsDataCollector(Manager, ExecutorSiteVisitors.ListOfUrlToCalculateData));
                        break;
                    case "Site Visitors - Monthly Usage":
                        ReportScopeExecutor ExecutorSiteVisitorsMonthlyUsage = new ReportScopeExecutor(Manager);
                        ExecutorSiteVisitorsMonthlyUsage.Execute(new SiteVisitorsMonthlyUsageDataCollector(Manager, ExecutorSiteVisitorsMonthlyUsage.ListOfUrlToCalculateData));
                        break;
                    // Stale Documents, Stale Lists, Stale Sites and Inactive Users also get a
                    // ShowVisitedDate element in the completion XML.
                    case "Stale Documents":
                        ReportScopeExecutor ExecutorStaleDocuments = new ReportScopeExecutor(Manager);
                        ExecutorStaleDocuments.Execute(new StaleDocumentsDataCollector(Manager, ExecutorStaleDocuments.ListOfUrlToCalculateData));
                        break;
                    case "Stale Lists":
                        ReportScopeExecutor ExecutorStaleLists = new ReportScopeExecutor(Manager);
                        ExecutorStaleLists.Execute(new StaleListsDataCollector(Manager, ExecutorStaleLists.ListOfUrlToCalculateData));
                        break;
                    case "Stale Sites":
                        ReportScopeExecutor ExecutorStaleSites = new ReportScopeExecutor(Manager);
                        ExecutorStaleSites.Execute(new StaleSitesDataCollector(Manager, ExecutorStaleSites.ListOfUrlToCalculateData));
                        break;
                    case "Taxonomy Terms Utilization":
                        new ReportScopeExecutor(Manager).Execute(new TaxonomyTermsUtilizationDataCollector(Manager));
                        break;
                    case "Version History":
                        new ReportScopeExecutor(Manager).Execute(new VersionHistoryDataCollector(Manager));
                        break;
                    case "Web Application Summary":
                        new ReportScopeExecutor(Manager).Execute(new WebApplicationSummaryDataCollector(Manager));
                        break;
                    case "Web Pages":
                        new ReportScopeExecutor(Manager).Execute(new WebPagesDataCollector(Manager));
                        break;
                    case "Web Parts Utilization":
                        new ReportScopeExecutor(Manager).Execute(new WebPartsUtilizationDataCollector(Manager));
                        break;
                }


                // Reached only if the collector returned normally. If a collector throws, the
                // catch below returns false and no completion XML is written.
                CreateXMLForClient();
            }
            catch (Exception ex)
            {
                // Exceptions thrown from CreateXMLForClient's finally block are not caught inside
                // that method, so they land here and make OnCollect return false.
                ErrorLogHost.ErrorLogger.Instance().LogError("UsageDataCollectorManager", "OnCollect()", ex.Message);
                return (false);
            }

            return (true);
        }

        /// <summary>
        /// Writes the completion message for the client and then sends it. It reads the report name
        /// from mProfile.ReportName, while OnCollect switches on Manager.CurrentReportName.
        /// </summary>
        private void CreateXMLForClient()
        {
            try
            {
                XmlWriter2.WriteStartElement("Data");

                // The Completed scope marks the end of collection for the job named in JobId.
                XmlWriterHelper.WriteElement(XmlWriter2, "Scope", "Completed");
                XmlWriterHelper.WriteElement(XmlWriter2, "JobId", mProfile.JobID);
                XmlWriterHelper.WriteElement(XmlWriter2, "ReportName", mProfile.ReportName);

                // ShowVisitedDate is written only for these four report names. Every other report
                // omits the element.
                if (mProfile.ReportName == "Inactive Users" || mProfile.ReportName == "Stale Documents" || mProfile.ReportName == "Stale Lists" || mProfile.ReportName == "Stale Sites")
                {
                    XmlWriterHelper.WriteElement(XmlWriter2, "ShowVisitedDate", mProfile.ShowVisitedDate);
                }

                // AvailableDate carries DataAvailableSince only for the two activity reports.
                if (mProfile.ReportName == "Site Activity" || mProfile.ReportName == "List Activity")
                {
                    XmlWriterHelper.WriteElement(XmlWriter2, "AvailableDate", mProfile.DataAvailableSince);
                }

                XmlWriter2.WriteEndElement();
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.Instance().LogError("UsageDataCollectorManager", "CreateXMLForClient()", ex.Message);
            }

            finally
            {
                // Flush and Close run even when writing an element failed, so a partially written
                // Data element is what gets sent.
                XmlWriter2.Flush();
                XmlWriter2.Close();

                // The stream is reset after the writer is closed and before the client message is
                // written to a file.
                MessageLog.MessageStream.Position = 0;
                if (mProfile.objClientMessage != null)
                {
                    // The file is opened after the client message is disposed. This means the file
                    // written here must still exist after that Dispose call, or FileMode.Open
                    // throws. That exception escapes the finally block.
                    string filename = mProfile.objClientMessage.WriteToMSMQMessageToFile();
                    mProfile.objClientMessage.Dispose();

                    // When an activity logger is set, the stream opened here is handed to it and
                    // not closed in this method; otherwise it is closed here.
                    FileStream fs = new FileStream(filename, FileMode.Open);
                    if (activityLogger != null)
                    {
                        activityLogger.OnActivityLog(fs);
                    }
                    else
                    {
                        fs.Dispose();
                    }
                }
            }
        }

        #endregion
    }
}
