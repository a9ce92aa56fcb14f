/*
 * Runs one report collection chosen by the request's ReportType, then writes a completion message.
 * OnCollect matches the type string against a fixed set of report labels. For each label it builds
 * a fresh ReportScopeExecutor on the shared manager, builds the matching ICollectReport collector
 * and passes that collector to the executor's Execute. Several collectors also receive the
 * executor's ListOfUrlToCalculateData. Whatever happens in the switch, CreateXMLResponse then
 * writes a Data element with scope Completed, closes the message writer, rewinds the message
 * stream and, when an analysis log exists, reopens its file for the broadcast callback.
 */
using System;
using System.IO;
using AgentCore;
using Reporting;

namespace DataCollection
{
    /// <summary>
    /// This class writes only the completion message itself, and the work for each report is
    /// delegated to the collector handed to the executor.
    /// </summary>
    class ReportDataCollector : DataCollectorBase
    {
        /// <summary>
        /// An alias for the base class's Manager that CreateXMLResponse reads, so both names refer
        /// to the same request object.
        /// </summary>
        private ReportRequestManager _request { get { return Manager; } }
        #region Constructor

        /// <summary>
        /// Registers with the base class under the name UsageDataCollecterBase, which differs from
        /// this class's own name.
        /// </summary>
        public ReportDataCollector(ReportRequestManager manager)
            : base("UsageDataCollecterBase", manager)
        {
        }

        #endregion

        #region Overridden Methods

        /// <summary>
        /// Returns false only when building or executing a report collector throws. An unrecognised
        /// ReportType matches no case and runs nothing, yet still returns true and writes a
        /// Completed message.
        /// </summary>
        protected override bool OnCollect()
        {
            bool succeeded = true;
            try
            {
                // Labels are compared with ordinary case-sensitive string equality, so spelling,
                // case and spacing must match exactly. For example, "site summary" falls through
                // every case.
                switch (Manager.ReportType)
                {
                    // Every case follows one pattern: a new ReportScopeExecutor on the shared
                    // manager, a new collector for the report, then Execute with that collector.
                    // Nothing carries over between cases.
                    case "Content Alerts":
                        ReportScopeExecutor ContentAlertsReportScopeExecutor = new ReportScopeExecutor(Manager);
                        ICollectReport ContentAlertsDataCollector = new ContentAlertsDataCollector(Manager);
                        ContentAlertsReportScopeExecutor.Execute(ContentAlertsDataCollector);
                        break;

                    // Content Databases uses the manager-only constructor, so the collector
                    // receives no URL list from its executor.
                    case "Content Databases":
                        ReportScopeExecutor rseContentDatabases = new ReportScopeExecutor(Manager);
                        ICollectReport ContentDatabasesDataCollecter = new ContentDatabasesDataCollector(Manager);
                        rseContentDatabases.Execute(ContentDatabasesDataCollecter);
                        break;

                    // Content Type Utilization is a manager-only collector run by its own
                    // executor.
                    case "Content Type Utilization":
                        ReportScopeExecutor ContentTypeUtilizationReportScopeExecutor = new ReportScopeExecutor(Manager);
                        ICollectReport ContentTypeUtilizationDataCollector = new ContentTypeUtilizationDataCollector(Manager);
                        ContentTypeUtilizationReportScopeExecutor.Execute(ContentTypeUtilizationDataCollector);
                       break;

                    // File Types follows the manager-only pattern as well.
                    case "File Types":
                        ReportScopeExecutor FileTypesReportScopeExecutor = new ReportScopeExecutor(Manager);
                        ICollectReport FileTypesDataCollector = new FileTypesDataCollector(Manager);
                        FileTypesReportScopeExecutor.Execute(FileTypesDataCollector);
                        break;

                    // The collector takes the executor's ListOfUrlToCalculateData, so the executor
                    // has to exist before the collector is built. A ReportName of Inactive Users
                    // also adds ShowVisitedDate to the completion message later on.
                    case "Inactive Users":
                        ReportScopeExecutor InactiveUsersReportScopeExecutor = new ReportScopeExecutor(Manager);
                        ICollectReport InactiveUsersDataCollector = new InactiveUsersDataCollector(Manager, InactiveUsersReportScopeExecutor.ListOfUrlToCalculateData);
                        InactiveUsersReportScopeExecutor.Execute(InactiveUsersDataCollector);
                        break;

                    // The label includes the spaced hyphen, so ReportType must carry it exactly
                    // for this case to match.
                    case "Invited Users - Feature Status":
                        ReportScopeExecutor InvitedUsersReportScopeExecutor = new ReportScopeExecutor(Manager);
                        ICollectReport InvitedUsersDataCollector = new InvitedUsersDataCollector(Manager);
                        InvitedUsersReportScopeExecutor.Execute(InvitedUsersDataCollector);
                        break;

                    // List Activity is manager-only. A ReportName of List Activity later adds
                    // AvailableDate to the completion message.
                    case "List Activity":
                        ReportScopeExecutor ListActivityDataCollecterRSE = new ReportScopeExecutor(Manager);
                        ICollectReport ListActivityDataCollecter = new ListActivityDataCollector(Manager);
                        ListActivityDataCollecterRSE.Execute(ListActivityDataCollecter);
                        break;

                    // List Columns, and List Item Metadata, List Item Summary, List Summary and
                    // List Views below, all use manager-only collectors.
                    case "List Columns":
                        ReportScopeExecutor ListColumnDataCollecterRSE = new ReportScopeExecutor(Manager);
                        ICollectReport ListColumnDataCollecter = new ListColumnsDataCollector(Manager);
                        ListColumnDataCollecterRSE.Execute(ListColumnDataCollecter);
                        break;

                    // List Hits receives the URL list read from this executor instance before
                    // Execute runs.
                    case "List Hits":
                        ReportScopeExecutor rseListHits = new ReportScopeExecutor(Manager);
                        ICollectReport ListHitsDataCollecter = new ListHitsDataCollector(Manager, rseListHits.ListOfUrlToCalculateData);
                        rseListHits.Execute(ListHitsDataCollecter);
                        break;

                    // The monthly variant of List Hits is built the same way, using the URL list
                    // of its own executor.
                    case "List Hits - Monthly Usage":
                        ReportScopeExecutor rseListHitsMonthlyUsage = new ReportScopeExecutor(Manager);
                        ICollectReport ListHitsMonthlyUsageDataCollecter = new ListHitsMonthlyUsageDataCollector(Manager, rseListHitsMonthlyUsage.ListOfUrlToCalculateData);
                        rseListHitsMonthlyUsage.Execute(ListHitsMonthlyUsageDataCollecter);
                        break;

                    case "List Item Metadata":
                        ReportScopeExecutor ListItemMetadataDataCollecterRSE = new ReportScopeExecutor(Manager);
                        ICollectReport ListItemMetadataDataCollecter = new ListItemMetadataDataCollector(Manager);
                        ListItemMetadataDataCollecterRSE.Execute(ListItemMetadataDataCollecter);
                        break;

                    case "List Item Summary":
                        ReportScopeExecutor ListItemSummaryDataCollecterRSE = new ReportScopeExecutor(Manager);
                        ICollectReport ListItemSummaryDataCollecter = new ListItemSummaryDataCollector(Manager);
                        ListItemSummaryDataCollecterRSE.Execute(ListItemSummaryDataCollecter);
                        break;

                    case "List Summary":
                        ReportScopeExecutor ListSummaryDataCollecterRSE = new ReportScopeExecutor(Manager);
                        ICollectReport ListSummaryDataCollecter = new ListSummaryDataCollector(Manager);
                        ListSummaryDataCollecterRSE.Execute(ListSummaryDataCollecter);
                        break;

                    case "List Views":
                        ReportScopeExecutor ListViewsDataCollecterRSE = new ReportScopeExecutor(Manager);
                        ICollectReport ListViewsDataCollecter = new ListViewsDataCollector(Manager);
                        ListViewsDataCollecterRSE.Execute(ListViewsDataCollecter);
                        break;

                    // List Visits builds a manager-only collector, unlike List Hits, which
                    // receives the executor's URL list.
                    case "List Visits":
                        ReportScopeExecutor ListVisitsDataCollecterRSE = new ReportScopeExecutor(Manager);
                        ICollectReport ListVisitsDataCollecter = new ListVisitsDataCollector(Manager);
                        ListVisitsDataCollecterRSE.Execute(ListVisitsDataCollecter);
                        break;


                    // Each of the two workflow reports gets its own executor instance, although
                    // they are built identically apart from the collector type.
                    case "List Workflow Settings":
                        ReportScopeExecutor ListWorkflowSettingsReportScopeExecutorDataCollecterRSE = new ReportScopeExecutor(Manager);
                        ICollectReport ListWorkflowSettingsReportScopeExecutorDataCollecter = new ListWorkflowSettingsDataCollector(Manager);
                        ListWorkflowSettingsReportScopeExecutorDataCollecterRSE.Execute(ListWorkflowSettingsReportScopeExecutorDataCollecter);
                        break;

                    case "List Workflow Status":
                        ReportScopeExecutor ListWorkflowStatusReportScopeExecutorDataCollecterRSE = new ReportScopeExecutor(Manager);
                        ICollectReport ListWorkflowStatusReportScopeExecutorDataCollecter = new ListWorkflowStatusDataCollector(Manager);
                        ListWorkflowStatusReportScopeExecutorDataCollecterRSE.Execute(ListWorkflowStatusReportScopeExecutorDataCollecter);
                        break;


                    // Managed Metadata Collection is a manager-only collector.
                    case "Managed Metadata Collection":
                        ReportScopeExecutor ManagedMetadataCollectionReportScopeExecutor = new ReportScopeExecutor(Manager);
                        ICollectReport ManagedMetadataCollectionDataCollector = new ManagedMetadataCollectionDataCollector(Manager);
                        ManagedMetadataCollectionReportScopeExecutor.Execute(ManagedMetadataCollectionDataCollector);
                        break;

                   
                    // Page Hits and its monthly variant below both take the URL list of their own
                    // executor.
                    case "Page Hits":
                        ReportScopeExecutor rsePageHits = new ReportScopeExecutor(Manager);
                        ICollectReport PageHitsDataCollecter = new PageHitsDataCollector(Manager, rsePageHits.ListOfUrlToCalculateData);
                        rsePageHits.Execute(PageHitsDataCollecter);
                        break;

                    case "Page Hits - Monthly Usage":
                        ReportScopeExecutor rsePageHitsMonthlyUsage = new ReportScopeExecutor(Manager);
                        ICollectReport PageHitsMonthlyUsageDataCollecter = new PageHitsMonthlyUsageDataCollector(Manager, rsePageHitsMonthlyUsage.ListOfUrlToCalculateData);
                        rsePageHitsMonthlyUsage.Execute(PageHitsMonthlyUsageDataCollecter);
                        break;

                    // Page Visits receives no URL list, unlike Page Hits.
                    case "Page Visits":
                        ReportScopeExecutor PageVisitsDataCollecterRSE = new ReportScopeExecutor(Manager);
                        ICollectReport PageVisitsDataCollecter = new PageVisitsDataCollector(Manager);
                        PageVisitsDataCollecterRSE.Execute(PageVisitsDataCollecter);
                        break;


                    // Publishing Pages and Layouts is a manager-only collector.
                    case "Publishing Pages and Layouts":
                        ReportScopeExecutor PublishingPagesAndLayoutsReportScopeExecutor = new ReportScopeExecutor(Manager);
                        ICollectReport PublishingPagesAndLayoutsDataCollector = new PublishingPagesAndLayoutsDataCollector(Manager);
                        PublishingPagesAndLayoutsReportScopeExecutor.Execute(PublishingPagesAndLayoutsDataCollector);
                        break;

                    // Recycle Bin Summary is a manager-only collector.
                    case "Recycle Bin Summary":
                        ReportScopeExecutor RecycleBinSummaryDataCollectorRSE = new ReportScopeExecutor(Manager);
                        ICollectReport RecycleBinSummaryDataCollector = new RecycleBinSummaryDataCollector(Manager);
                        RecycleBinSummaryDataCollectorRSE.Execute(RecycleBinSummaryDataCollector);
                        break;

                    // Site Activity is manager-only. A ReportName of Site Activity later adds
                    // AvailableDate to the completion message.
                    case "Site Activity":
                        ReportScopeExecutor SiteActivityDataCollecterRSE = new ReportScopeExecutor(Manager);
                        ICollectReport SiteActivityDataCollecter = new SiteActivityDataCollector(Manager);
                        SiteActivityDataCollecterRSE.Execute(SiteActivityDataCollecter);
                        break;

                    // Site Collection Summary, and Site Summary below, use manager-only
                    // collectors.
                    case "Site Collection Summary":
                        ReportScopeExecutor SiteCollectionSummaryDataCollecterRSE = new ReportScopeExecutor(Manager);
                        ICollectReport SiteCollectionSummaryDataCollecter = new SiteCollectionSummaryDataCollector(Manager);
                        SiteCollectionSummaryDataCollecterRSE.Execute(SiteCollectionSummaryDataCollecter);
                        break;

                    // Site Hits Summary, its monthly variant, Site Usage Summary and both Site
                    // Visitors reports all pass their executor's URL list into the collector.
                    case "Site Hits Summary":
                        ReportScopeExecutor rseSiteHitsSummary = new ReportScopeExecutor(Manager);
                        ICollectReport SiteHistSummaryDataCollecter = new SiteHitsSummaryDataCollector(Manager, rseSiteHitsSummary.ListOfUrlToCalculateData);
                        rseSiteHitsSummary.Execute(SiteHistSummaryDataCollecter);
                        break;

                    case "Site Hits Summary - Monthly Usage":
                        ReportScopeExecutor rseSiteHitsSummaryMonthlyUsage = new ReportScopeExecutor(Manager);
                        ICollectReport SiteHitSummaryMonthlyUsageDataCollecter = new SiteHitsSummaryMonthlyUsageDataCollector(Manager, rseSiteHitsSummaryMonthlyUsage.ListOfUrlToCalculateData);
                        rseSiteHitsSummaryMonthlyUsage.Execute(SiteHitSummaryMonthlyUsageDataCollecter);
                        break;

                    case "Site Summary":
                        ReportScopeExecutor SiteSummaryDataCollecterRSE = new ReportScopeExecutor(Manager);
                        ICollectReport SiteSummaryDataCollecter = new SiteSummaryDataCollector(Manager);
                        SiteSummaryDataCollecterRSE.Execute(SiteSummaryDataCollecter);
                        break;


                    case "Site Usage Summary":
                        ReportScopeExecutor rseSiteUsageSummary = new ReportScopeExecutor(Manager);
                        ICollectReport SiteUsageSummaryDataCollecter = new SiteUsageSummaryDataCollector(Manager, rseSiteUsageSummary.ListOfUrlToCalculateData);
                        rseSiteUsageSummary.Execute(SiteUsageSummaryDataCollecter);
                        break;

                    case "Site Visitors":
                        ReportScopeExecutor rseSiteVisitors = new ReportScopeExecutor(Manager);
                        ICollectReport SiteVisitorsDataCollecter = new SiteVisitorsDataCollector(Manager, rseSiteVisitors.ListOfUrlToCalculateData);
                        rseSiteVisitors.Execute(SiteVisitorsDataCollecter);
                        break;

                    case "Site Visitors - Monthly Usage":
                        ReportScopeExecutor rseSiteVisitorsMonthlyUsage = new ReportScopeExecutor(Manager);
                        ICollectReport SiteVisitorsMonthlyUsageDataCollecter = new SiteVisitorsMonthlyUsageDataCollector(Manager, rseSiteVisitorsMonthlyUsage.ListOfUrlToCalculateData);
                        rseSiteVisitorsMonthlyUsage.Execute(SiteVisitorsMonthlyUsageDataCollecter);
                        break;

                    // Stale Documents, Stale Lists and Stale Sites take the executor's URL list.
                    // Each of these names, when used as ReportName, also adds ShowVisitedDate to
                    // the completion message.
                    case "Stale Documents":
                        ReportScopeExecutor rseStaleDocuments = new ReportScopeExecutor(Manager);
                        ICollectReport StaleDocumentsDataCollecter = new StaleDocumentsDataCollector(Manager, rseStaleDocuments.ListOfUrlToCalculateData);
                        rseStaleDocuments.Execute(StaleDocumentsDataCollecter);
                        break;

                    case "Stale Lists":
                        ReportScopeExecutor rseStaleLists = new ReportScopeExecutor(Manager);
                        ICollectReport StaleListsDataCollecter = new StaleListsDataCollector(Manager, rseStaleLists.ListOfUrlToCalculateData);
                        rseStaleLists.Execute(StaleListsDataCollecter);
                        break;

                    case "Stale Sites":
                        ReportScopeExecutor rseStaleSites = new ReportScopeExecutor(Manager);
                        ICollectReport StaleSitesDataCollecter = new StaleSitesDataCollector(Manager, rseStaleSites.ListOfUrlToCalculateData);
                        rseStaleSites.Execute(StaleSitesDataCollecter);
                        break;

                    // Taxonomy Terms Utilization is a manager-only collector.
                    case "Taxonomy Terms Utilization":
                        ReportScopeExecutor TaxonomyTermsUtilizationReportScopeExecutor = new ReportScopeExecutor(Manager);
                        ICollectReport TaxonomyTermsUtilizationDataCollector = new TaxonomyTermsUtilizationDataCollector(Manager);
                        TaxonomyTermsUtilizationReportScopeExecutor.Execute(TaxonomyTermsUtilizationDataCollector);
                        break;


                    // Version History is a manager-only collector.
                    case "Version History":
                        ReportScopeExecutor VersionHistoryReportScopeExecutor = new ReportScopeExecutor(Manager);
                        ICollectReport VersionHistoryDataCollector = new VersionHistoryDataCollector(Manager);
                        VersionHistoryReportScopeExecutor.Execute(VersionHistoryDataCollector);
                        break;

                    // Web Application Summary, Web Pages and Web Parts Utilization close the list
                    // with manager-only collectors.
                    case "Web Application Summary":
                        ReportScopeExecutor rseWebApplicationSummary = new ReportScopeExecutor(Manager);
                        ICollectReport WebApplicationDataCollecter = new WebApplicationSummaryDataCollector(Manager);
                        rseWebApplicationSummary.Execute(WebApplicationDataCollecter);
                        break;

                    case "Web Pages":
                        ReportScopeExecutor WebPagesDataCollecterRSE = new ReportScopeExecutor(Manager);
                        ICollectReport WebPagesDataCollecter = new WebPagesDataCollector(Manager);
                        WebPagesDataCollecterRSE.Execute(WebPagesDataCollecter);
                        break;

                   
                    // This is the last case, so any ReportType beyond these labels leaves
                    // succeeded true without running a collector.
                    case "Web Parts Utilization":
                        ReportScopeExecutor rseWPUT = new ReportScopeExecutor(Manager);
                        ICollectReport WPUTDataCollecter = new WebPartsUtilizationDataCollector(Manager);
                        rseWPUT.Execute(WPUTDataCollecter);
                        break;

                }
            }
            catch (Exception ex)
            {
                // Only the exception message is logged, and the stack trace is not kept.
                ErrorLogHost.ErrorLogger.GetInstance().LogMessage("UsageDataCollectorManager", "OnCollect()", ex.Message);
                // Marks the run as failed, but control still falls through to CreateXMLResponse
                // below.
                succeeded = false;
            }
            // The response is written also when the report failed.
            CreateXMLResponse();
            // False means the report itself failed even though a Completed message was written.
            return succeeded;
        }

        #endregion

        #region private void CreateXMLResponse()
        /// <summary>
        /// Writes the completion message, then closes the message writer, so this call has to be
        /// the final step of OnCollect.
        /// </summary>
        private void CreateXMLResponse()
        {
            try
            {
                MessageWriter.WriteStartElement("Data");
                MessageWriter.WriteElement<string>("Scope", "Completed");
                MessageWriter.WriteElement<string>("JobId", _request.JobID);
                MessageWriter.WriteElement<string>("ReportName", _request.ReportName);
                // These checks read ReportName, while the switch above read ReportType.
                // ShowVisitedDate is added only for Inactive Users and the three Stale reports.
                if (_request.ReportName == "Inactive Users" || _request.ReportName == "Stale Documents" || _request.ReportName == "Stale Lists" || _request.ReportName == "Stale Sites")
                {
                    MessageWriter.WriteElement<bool>("ShowVisitedDate", _request.GetVisitedDateColumnDetails);
                }

                // AvailableDate, taken from DataAvailableSince, is added only for the two activity
                // reports.
                if (_request.ReportName == "Site Activity" || _request.ReportName == "List Activity")
                {
                    MessageWriter.WriteElement<DateTime>("AvailableDate", _request.DataAvailableSince);
                }

                MessageWriter.WriteEndElement();
            }
            catch (Exception ex)
            {
                // Any write failure is logged, and the finally block still closes the writer.
                ErrorLogHost.ErrorLogger.GetInstance().LogMessage("UsageDataCollectorManager", "CreateXMLForClient()", ex.Message);
            }

            finally
            {
                // Flush runs before Close so that buffered output reaches the stream before it is
                // rewound.
                MessageWriter.Flush();
                MessageWriter.Close();

                // Rewinding to position 0 lets the message stream be read from its first byte.
                Streams.MessageStream.Position = 0;
                if (_request.AnalyzeDataLog != null)
                {
                    // The file name is read first because the log object is disposed on the next
                    // line.
                    string fName = _request.AnalyzeDataLog.GetFileName();
                    _request.AnalyzeDataLog.Dispose();
                    // The file is reopened by name after disposal, and the stream goes to
                    // OnActivityLog only when a callback is registered.
                    FileStream fileSteam = new FileStream(fName, FileMode.Open);
                    if (BroadcastCallback != null)
                        BroadcastCallback.OnActivityLog(fileSteam);
                }
            }
        }
        #endregion
    }
}
