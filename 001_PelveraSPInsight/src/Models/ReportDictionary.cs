/*
 * Builds three lookups that describe reports: from an AllReportsEnum value to a display title,
 * from a title to the lowercased display names of a view type's properties, and from a title to
 * that view type. The constructor fills the title map first and then walks it. For each title, a
 * switch picks the view type, records it in the view map and reads its properties through
 * TypeDescriptor to form the column list. The view map starts with a few preset titles that the
 * walk never writes. Any exception stops the filling and is caught, so the maps keep whatever was
 * added before it.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using Pelvera.SPInsight.Core.Models.ViewModels.AuditReports;
using Pelvera.SPInsight.Core.Models.ViewModels.UsageReports;
using Pelvera.SPInsight.Core.Models.ViewModels.PolicyReports;
using Pelvera.SPInsight.Core.Models.ViewModels.SecurityReports;
using Pelvera.SPInsight.Core.Models.ViewModels.ConfigurationReports;

namespace Pelvera.SPInsight.Models
{
    /// <summary>
    /// Keeps its maps in public instance fields. Each new instance repeats the reflection over
    /// every view type, and any holder of an instance can change the maps after construction.
    /// </summary>
    public class ReportDictionary
    {
        /// <summary>
        /// Maps a report enum value to its display title. Keys are stored as boxed Enum, so a
        /// lookup matches only a value of the same enum type and number. An int or a member of
        /// another enum with the same number finds nothing. Two keys may share a title here, but
        /// the column pass then fails on the repeated title.
        /// </summary>
        public Dictionary<Enum, string> _reportDictionary = new Dictionary<Enum, string>();
        /// <summary>
        /// Maps a display title to the lowercased display names of its view's properties. Keys are
        /// titles, not enum values, so an enum lookup goes through the title map first. For
        /// example, AllReportsEnum.ListViews gives "List Views", which then gives the column list.
        /// "List Item Metadata" is present with an empty list and has no view-map entry. The preset
        /// view-map titles have no entry here.
        /// </summary>
        public Dictionary<string, List<string>> _reportandColumns = new Dictionary<string, List<string>>();
        /// <summary>
        /// Keyed by display title: the view type whose properties give that report's columns, filled
        /// beside the column map.
        /// </summary>
        public Dictionary<string, Type> _reportViews = new Dictionary<string, Type>
        {
            // Titles the filter knows (GetCollectionClass) that the title map above has no entry for.
            { "Effective Permissions of List Items", typeof(ReportEffectivePermissionsOfListItemsView) },
            { "Effective Permissions of Lists", typeof(ReportEffectivePermissionsOfListsView) },
            { "Effective Permissions of Sites", typeof(ReportEffectivePermissionsOfSitesView) },
            { "Site Workflows", typeof(ReportSiteWorkflowsView) }
        };

        /// <summary>
        /// Runs the two fill steps in a fixed order. The column pass enumerates the title map, so
        /// it must come after the title map is filled. If the two calls were swapped, the column
        /// pass would find the title map empty, and neither the column map nor any switch-set view
        /// entry would be filled. Field initializers, including the preset view entries, have
        /// already run when this body starts.
        /// </summary>
        public ReportDictionary()
        {
            BindReportDictionary();
            // Visits only the titles the previous call managed to add. If that call stopped early
            // on an exception, the reports it never added get neither columns nor a view type.
            BindReportToColumnsDictionary();
        }

        /// <summary>
        /// Bind Reportandcolumns Dictionary.
        /// </summary>
        private void BindReportToColumnsDictionary()
        {
            // An exception thrown inside the loop ends the whole pass. Entries already written
            // stay in both maps, and the titles not yet visited get nothing. The caller receives
            // no indication of this, because the catch block below is empty.
            try
            {
                // Each pair runs from enum key to title. Only the title drives the switch, and it
                // becomes the key of both maps written in this pass.
                foreach (var report in _reportDictionary)
                {
                    // Creates a fresh list per report, so no two titles share one list object. The
                    // list is stored by reference, so a later change made through the column map
                    // affects that one report only.
                    List<String> colList = new List<String>();
                    // A C# switch on a string compares ordinally and case-sensitively. Each case
                    // label must therefore equal the title text in BindReportDictionary exactly,
                    // including spaces, hyphens and parentheses. Otherwise the title falls to
                    // default. All sections share one declaration space, which is why each case
                    // declares its descriptor collection under its own name, while the foreach
                    // variable col may repeat.
                    switch (report.Value)
                    {
                        // Shows the pattern most cases follow. The assignment inside the call
                        // stores typeof(ReportContentAlertsView) in the view map under the title
                        // and yields that same Type, which TypeDescriptor.GetProperties then
                        // reads. The indexer adds or overwrites and never throws on an existing
                        // key, unlike Add.
                        case "Content Alerts":
                            PropertyDescriptorCollection ReportContentAlertsCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportContentAlertsView));
                            // GetProperties gives descriptors for the properties TypeDescriptor
                            // reports for the type, normally its public properties. DisplayName is
                            // the DisplayNameAttribute text when a property has that attribute,
                            // and otherwise the property name.
                            foreach (System.ComponentModel.PropertyDescriptor col in ReportContentAlertsCol)
                            {
                                // Lowercases with the invariant culture, so the result does not
                                // depend on the machine's locale. For example, a display name
                                // "Created By" is stored as "created by", and a property named
                                // SiteUrl without the attribute becomes "siteurl". List.Contains
                                // compares strings ordinally, so anything checked against this
                                // list must be lowercased first.
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            // The break leads to the shared Add after the switch, and every
                            // matched case relies on that Add. A case must not also add its title
                            // itself, or the shared Add would throw on the duplicate key.
                            break;
                        // Columns follow the properties of the view type exactly. Adding, removing
                        // or renaming a property on ReportContentDatabasesView, or changing its
                        // display name, changes this list with no edit here.
                        case "Content Databases":
                            PropertyDescriptorCollection ReportContentDatabasesCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportContentDatabasesView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ReportContentDatabasesCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // A view type with no properties would give an empty list. The title would
                        // still be added to the column map, unlike a title that reaches default.
                        case "Content Type Utilization":
                            PropertyDescriptorCollection ReportContentTypeUtilizationCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportContentTypeUtilizationView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ReportContentTypeUtilizationCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // Matches only the exact title "File Types". "Blocked File Types" is a
                        // separate title with its own case further down, because the switch
                        // compares whole strings, not parts of them.
                        case "File Types":
                            PropertyDescriptorCollection ReportFileTypesCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportFileTypesView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ReportFileTypesCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // The view type is written to the view map before the columns are
                        // collected. If a step after that assignment fails, such as the shared Add
                        // throwing, the title keeps a view entry but gets no column entry.
                        case "Inactive Users":
                            PropertyDescriptorCollection ReportInactiveUsersCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportInactiveUsersView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ReportInactiveUsersCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // The title carries a hyphenated suffix, while its enum key is plain
                        // InvitedUsers. The label must include the whole suffix to match.
                        case "Invited Users - Feature Status":
                            PropertyDescriptorCollection ReportInvitedUsersCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportInvitedUsersFeatureStatusView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ReportInvitedUsersCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "List Activity":
                            PropertyDescriptorCollection ReportListActivityCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportListActivityView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ReportListActivityCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // "List Columns" names a report, not a column set. Its columns still come
                        // from the properties of ReportListColumnsView, as in every other case.
                        case "List Columns":
                            PropertyDescriptorCollection ReportListColumnsCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportListColumnsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ReportListColumnsCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // "List Hits" and "List Hits - Monthly Usage" are separate keys with
                        // separate view types, so each keeps its own column list and view entry.
                        case "List Hits":
                            PropertyDescriptorCollection ReportListHitsCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportListHitsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ReportListHitsCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // Only the full monthly title reaches this case. The plain "List Hits"
                        // label above does not match it, because there is no prefix matching.
                        case "List Hits - Monthly Usage":
                            PropertyDescriptorCollection ReportListHitsMonthCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportListHitsMonthlyUsageView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ReportListHitsMonthCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // Stores an empty column list for this title and sets no view type, so the
                        // view map has no entry under "List Item Metadata".
                        case "List Item Metadata":
                            _reportandColumns.Add(report.Value, colList);
                            // Uses continue rather than break to skip the shared Add below. That
                            // Add would otherwise add the same key a second time and throw. The
                            // outer catch would then end the pass for every title not yet visited.
                            continue;
                        // From here the cases go back to the usual pattern. Any case changed to
                        // add its own entry early must also end in continue, as the previous one
                        // does.
                        case "List Item Summary":
                            PropertyDescriptorCollection ReportListItemsSummCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportListItemSummaryView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ReportListItemsSummCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // "List Summary" and "List Item Summary" differ by one word. Each is
                        // matched separately and keeps its own view type.
                        case "List Summary":
                            PropertyDescriptorCollection ReportListSummaryCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportListSummaryView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ReportListSummaryCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "List Views":
                            PropertyDescriptorCollection ReportListViewsCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportListViewsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ReportListViewsCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // "List Visits" is distinct from "Page Visits" and "Audit Page Visits".
                        // Each of the three has its own label and view type.
                        case "List Visits":
                            PropertyDescriptorCollection ReportListVisitsCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportListVisitsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ReportListVisitsCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // The title spells Workflow while the view type spells WorkFlow. The type
                        // reference is checked by the compiler, so only the string label has to
                        // agree with the title map.
                        case "List Workflow Settings":
                            PropertyDescriptorCollection ReportListWorkflowSetCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportListWorkFlowSettingsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ReportListWorkflowSetCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // "List Workflow Settings" and "List Workflow Status" share a prefix but
                        // are matched as whole strings, each with its own view.
                        case "List Workflow Status":
                            PropertyDescriptorCollection ReportListworkFlowCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportListWorkFlowStatusView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ReportListworkFlowCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // The title "Managed Metadata Collection" pairs with enum member
                        // ManagedMetaData and view ReportManagedMetadataCollectionView. Only the
                        // title string links the enum entry to this case.
                        case "Managed Metadata Collection":
                            PropertyDescriptorCollection ReportManagedMetaCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportManagedMetadataCollectionView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ReportManagedMetaCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // "Page Hits" and its monthly variant, two cases below, are separate keys
                        // with different view types.
                        case "Page Hits":
                            PropertyDescriptorCollection ReportPageHitsCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportPageHitsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ReportPageHitsCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // Reads ReportPageHitsMonthlyUsageView, so the monthly report's columns
                        // are independent of the plain "Page Hits" columns.
                        case "Page Hits - Monthly Usage":
                            PropertyDescriptorCollection ReportPageUsageCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportPageHitsMonthlyUsageView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ReportPageUsageCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // "Page Visits" must not be confused with "Audit Page Visits", which is
                        // handled among the audit cases with its own view.
                        case "Page Visits":
                            PropertyDescriptorCollection ReportPageVisitsCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportPageVisitsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ReportPageVisitsCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "Publishing Pages and Layouts":
                            PropertyDescriptorCollection ReportPublishPageCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportPublishingPagesAndLayoutsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ReportPublishPageCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // The title "Recycle Bin Summary" pairs with enum member RecycleBin. The
                        // enum name does not have to match the title.
                        case "Recycle Bin Summary":
                            PropertyDescriptorCollection ReportRecyclebinCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportRecycleBinSummaryView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ReportRecyclebinCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // "Site Activity" and "List Activity" are separate titles read from
                        // different view types.
                        case "Site Activity":
                            PropertyDescriptorCollection ReportSiteActivityCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportSiteActivityView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ReportSiteActivityCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // "Site Collection Summary", "Site Summary" and "Web Application Summary"
                        // each read their own view type, so the three summaries keep independent
                        // column lists.
                        case "Site Collection Summary":
                            PropertyDescriptorCollection ReportSiteCollectSummaryCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportSiteCollectionSummaryView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ReportSiteCollectSummaryCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // The plain "Site Hits Summary" label. The monthly title in the next case
                        // is a longer, different string and does not land here.
                        case "Site Hits Summary":
                            PropertyDescriptorCollection ReportSiteHitsSummaryCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportSiteHitsSummaryView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ReportSiteHitsSummaryCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // Reads the monthly view type under the full hyphenated title.
                        case "Site Hits Summary - Monthly Usage":
                            PropertyDescriptorCollection ReportSiteHitsSummaMonthlyCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportSiteHitsSummaryMonthlyUsageView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ReportSiteHitsSummaMonthlyCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // Some locals from here on use short names such as sitesummCol. They only
                        // have to be unique within the switch block and have no effect on the
                        // result.
                        case "Site Summary":
                            PropertyDescriptorCollection sitesummCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportSiteSummaryView));
                            foreach (System.ComponentModel.PropertyDescriptor col in sitesummCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // "Site Usage Summary" differs from "Site Summary" by one word. Each is
                        // its own key in both maps written here.
                        case "Site Usage Summary":
                            PropertyDescriptorCollection usagesummCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportSiteUsageSummaryView));
                            foreach (System.ComponentModel.PropertyDescriptor col in usagesummCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;

                        // "Site Visitors" and "Site Visitors - Monthly Usage" read different
                        // types. If the base title is renamed in the title map but not here, only
                        // the monthly report still matches, and the base report goes to default.
                        case "Site Visitors":
                            PropertyDescriptorCollection sitevisitorsCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportSiteVisitorsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in sitevisitorsCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "Site Visitors - Monthly Usage":
                            PropertyDescriptorCollection sitevisitorsMonthCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportSiteVisitorsMonthlyUsageView));
                            foreach (System.ComponentModel.PropertyDescriptor col in sitevisitorsMonthCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // The three stale reports read three different view types, so their column
                        // lists can differ even though the titles run in parallel.
                        case "Stale Documents":
                            PropertyDescriptorCollection psdocCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportStaleDocumentsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in psdocCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "Stale Lists":
                            PropertyDescriptorCollection pslistCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportStaleListsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in pslistCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // The local is named GSStale, unlike its neighbours. The name does not
                        // matter, as long as it stays unique in the switch.
                        case "Stale Sites":
                            PropertyDescriptorCollection GSStale = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportStaleSitesView));
                            foreach (System.ComponentModel.PropertyDescriptor col in GSStale)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // The title "Taxonomy Terms Utilization" pairs with enum member
                        // TaxonomyTerms. As everywhere, only the title text ties the two methods
                        // together.
                        case "Taxonomy Terms Utilization":
                            PropertyDescriptorCollection taxCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportTaxonomyTermsUtilizationView));
                            foreach (System.ComponentModel.PropertyDescriptor col in taxCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "Version History":
                            PropertyDescriptorCollection ReportVersionCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportVersionHistoryView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ReportVersionCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // Several titles begin with "Web Application". Each needs its own full
                        // label, as here.
                        case "Web Application Summary":
                            PropertyDescriptorCollection ReportWebCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportWebApplicationSummaryView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ReportWebCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "Web Pages":
                            PropertyDescriptorCollection ReportWebPagesCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportWebPagesView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ReportWebPagesCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // "Web Parts Utilization" and the later "Web Parts" are distinct titles
                        // with different view types.
                        case "Web Parts Utilization":
                            PropertyDescriptorCollection Utilization = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportWebPartsUtilizationView));
                            foreach (System.ComponentModel.PropertyDescriptor col in Utilization)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // Cases from here read the security-style views. The order of the cases
                        // has no effect on the result, since each title matches at most one label
                        // and the visiting order comes from the title map.
                        case "Authentication Providers":
                            PropertyDescriptorCollection SecAuthCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportAuthenticationProvidersView));
                            foreach (System.ComponentModel.PropertyDescriptor col in SecAuthCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // The title "Deleted Users in AD" pairs with enum member DeletedUsers, and
                        // the next case's title pairs with DisabledUsers.
                        case "Deleted Users in AD":
                            PropertyDescriptorCollection DeletedADCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportDeletedUsersInADView));
                            foreach (System.ComponentModel.PropertyDescriptor col in DeletedADCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "Disabled Users in AD":
                            PropertyDescriptorCollection DisabledADCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportDisabledUsersInADView));
                            foreach (System.ComponentModel.PropertyDescriptor col in DisabledADCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // The enum key for this title is EffectivePermissionSite, while the view
                        // read is ReportEffectivePermissionsOfUsersView. The other three
                        // "Effective Permissions of ..." titles exist only as preset view-map
                        // entries and never reach this switch.
                        case "Effective Permissions of Users":
                            PropertyDescriptorCollection EffectivePermissionUserCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportEffectivePermissionsOfUsersView));
                            foreach (System.ComponentModel.PropertyDescriptor col in EffectivePermissionUserCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // This long title is paired with ReportSameAsParentPermissionsView and
                        // enum member InheritanceBroken. To trace the report across the two
                        // methods, search by the title text.
                        case "Inheritance Broken but no changes to Permission":
                            PropertyDescriptorCollection InheritanceCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportSameAsParentPermissionsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in InheritanceCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "Limited Access Permissions":
                            PropertyDescriptorCollection LimitAccessCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportLimitedAccessPermissionsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in LimitAccessCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // The title uses "Folders" while the enum member is ListFolderSecurity.
                        // Only the title string has to match this label.
                        case "List Folders Security":
                            PropertyDescriptorCollection ListFolderSecurityCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportListFoldersSecurityView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ListFolderSecurityCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "List Item Security":
                            PropertyDescriptorCollection ListitemSecurityCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportListItemSecurityView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ListitemSecurityCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // These titles use singular "Permission", while the unique-permission
                        // titles use plural "Permissions". A label written with the other form
                        // would miss its title.
                        case "List Items with Empty Permission":
                            PropertyDescriptorCollection ListItemEmptyCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportListItemsWithEmptyPermissionView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ListItemEmptyCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // The plural form matches the title added for UniquePermissionListItem.
                        case "List Items with Unique Permissions":
                            PropertyDescriptorCollection ListItemUniqueCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportListItemsWithUniquePermissionsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ListItemUniqueCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // "List Permissions" and "Site Permissions" are separate keys with
                        // separate views.
                        case "List Permissions":
                            PropertyDescriptorCollection ListPermissionCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportListPermissionsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ListPermissionCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "Lists with Empty Permission":
                            PropertyDescriptorCollection ListEmptyCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportListsWithEmptyPermissionView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ListEmptyCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // Enum names put the scope last, as in UniquePermissionList, while titles
                        // put it first. Only the titles matter to the switch.
                        case "Lists with Unique Permissions":
                            PropertyDescriptorCollection ListUniqueCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportListsWithUniquePermissionsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ListUniqueCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // "Site Collection Administrators" reads
                        // ReportSiteCollectionAdministratorsView. Its columns come only from that
                        // type's properties.
                        case "Site Collection Administrators":
                            PropertyDescriptorCollection SiteCollAdmCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportSiteCollectionAdministratorsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in SiteCollAdmCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "Site Group Settings":
                            PropertyDescriptorCollection SiteGroupCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportSiteGroupSettingsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in SiteGroupCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // "Site Permission Levels" and "Site Permissions" are distinct keys. The
                        // longer title is never matched by the shorter label.
                        case "Site Permission Levels":
                            PropertyDescriptorCollection SitePermLevelCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportSitePermissionLevelsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in SitePermLevelCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "Site Permissions":
                            PropertyDescriptorCollection SitePermCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportSitePermissionsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in SitePermCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // "Site Security" is separate from "List Item Security" and "List Folders
                        // Security", each with its own view.
                        case "Site Security":
                            PropertyDescriptorCollection SiteSecurityCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportSiteSecurityView));
                            foreach (System.ComponentModel.PropertyDescriptor col in SiteSecurityCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "Sites with Empty Permission":
                            PropertyDescriptorCollection SiteEmptyCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportSitesWithEmptyPermissionView));
                            foreach (System.ComponentModel.PropertyDescriptor col in SiteEmptyCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // The last of the permission-scope titles. Sites, lists and list items
                        // each have unique and empty-permission variants as separate keys.
                        case "Sites with Unique Permissions":
                            PropertyDescriptorCollection SiteUniqueCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportSitesWithUniquePermissionsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in SiteUniqueCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // Audit titles begin here. Each has its own view type and therefore its
                        // own column list.
                        case "Audit Checked-In Items":
                            PropertyDescriptorCollection AuditCheckedInCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportAuditCheckedInItemsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in AuditCheckedInCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "Audit Checked-Out Items":
                            PropertyDescriptorCollection AuditCheckedOutCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportAuditCheckedOutItemsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in AuditCheckedOutCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // The title "Audit Copied Items" pairs with enum member AuditCopiedItems.
                        case "Audit Copied Items":
                            PropertyDescriptorCollection AuditCopiedCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportAuditCopiedItemsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in AuditCopiedCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "Audit Custom Events":
                            PropertyDescriptorCollection AuditCustomEventCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportAuditCustomEventsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in AuditCustomEventCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "Audit Deleted Lists":
                            PropertyDescriptorCollection AuditDeletedListsCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportAuditDeletedListsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in AuditDeletedListsCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "Audit Deleted Sites":
                            PropertyDescriptorCollection AuditDeletedSitesCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportAuditDeletedSitesView));
                            foreach (System.ComponentModel.PropertyDescriptor col in AuditDeletedSitesCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // The title adds "Changes", while the enum member is AuditGroupMember.
                        case "Audit Group Member Changes":
                            PropertyDescriptorCollection AuditGroupMemberCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportAuditGroupMemberChangesView));
                            foreach (System.ComponentModel.PropertyDescriptor col in AuditGroupMemberCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "Audit Item Actions":
                            PropertyDescriptorCollection AuditItemActionCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportAuditItemActionsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in AuditItemActionCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // "Audit Log Trimming" reads ReportAuditLogTrimmingView, like the other
                        // audit cases.
                        case "Audit Log Trimming":
                            PropertyDescriptorCollection AuditLogTrimmingCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportAuditLogTrimmingView));
                            foreach (System.ComponentModel.PropertyDescriptor col in AuditLogTrimmingCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "Audit Page Visits":
                            PropertyDescriptorCollection AuditPageVisitsCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportAuditPageVisitsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in AuditPageVisitsCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // "Audit Permission Changes" and the next title, "Audit Permission Level
                        // Changes", are separate keys. Their enum members are AuditPermission and
                        // AuditPermissionLevel.
                        case "Audit Permission Changes":
                            PropertyDescriptorCollection AuditPermissionCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportAuditPermissionChangesView));
                            foreach (System.ComponentModel.PropertyDescriptor col in AuditPermissionCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "Audit Permission Level Changes":
                            PropertyDescriptorCollection AuditPermissionLevelCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportAuditPermissionLevelChangesView));
                            foreach (System.ComponentModel.PropertyDescriptor col in AuditPermissionLevelCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // This title ends in "Changed" rather than "Changes", and the label must
                        // keep that exact spelling.
                        case "Audit Profile Changed":
                            PropertyDescriptorCollection AuditProfileChangeCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportAuditProfileChangedView));
                            foreach (System.ComponentModel.PropertyDescriptor col in AuditProfileChangeCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "Audit Renamed Items":
                            PropertyDescriptorCollection AuditRenamedItemsCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportAuditRenamedItemsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in AuditRenamedItemsCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "Audit Restored Items":
                            PropertyDescriptorCollection AuditRestoreditemsCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportAuditRestoredItemsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in AuditRestoreditemsCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // "Audit Search" is unrelated to the two "Search Application ..." titles
                        // further down. Each has its own label and view.
                        case "Audit Search":
                            PropertyDescriptorCollection AuditSearchCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportAuditSearchView));
                            foreach (System.ComponentModel.PropertyDescriptor col in AuditSearchCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // The title "Audit Settings Changes" pairs with enum member AuditSettings.
                        case "Audit Settings Changes":
                            PropertyDescriptorCollection AuditSettingsChangeCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportAuditSettingsChangesView));
                            foreach (System.ComponentModel.PropertyDescriptor col in AuditSettingsChangeCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "Audit Visited Items":
                            PropertyDescriptorCollection AuditVisitedItemsCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportAuditVisitedItemsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in AuditVisitedItemsCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // The parentheses are part of the key. This title sits among the audit
                        // cases, but its text has no Audit prefix.
                        case "Checked Out Documents (Library Only)":
                            PropertyDescriptorCollection AuditCheckedDocsCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportCheckedOutDocumentsLibraryOnlyView));
                            foreach (System.ComponentModel.PropertyDescriptor col in AuditCheckedDocsCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // The title is "User Visits", while the view read is
                        // ReportUserActivitiesView. It is added last in the title map even though
                        // it sits in the middle of the switch, which makes no difference to the
                        // result.
                        case "User Visits":
                            PropertyDescriptorCollection AuditUserVisitsCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportUserActivitiesView));
                            foreach (System.ComponentModel.PropertyDescriptor col in AuditUserVisitsCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // Feature reports exist for farm, web application, site collection and
                        // site. Each scope is its own title and view type.
                        case "Farm Features":
                            PropertyDescriptorCollection FarmFeatureCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportFarmFeaturesView));
                            foreach (System.ComponentModel.PropertyDescriptor col in FarmFeatureCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // "Last Deleted Items", "Last Modified Items" and "Newly Added Items" each
                        // read a separate view.
                        case "Last Deleted Items":
                            PropertyDescriptorCollection LastDeletedItemsCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportLastDeletedItemsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in LastDeletedItemsCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "Last Modified Items":
                            PropertyDescriptorCollection LastModifiedItemsCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportLastModifiedItemsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in LastModifiedItemsCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "Newly Added Items":
                            PropertyDescriptorCollection NewlyAddedItemsCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportNewlyAddedItemsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in NewlyAddedItemsCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // "Sandboxed Solutions" reads ReportSandboxedSolutionsView. Its columns
                        // are that type's property display names, lowercased.
                        case "Sandboxed Solutions":
                            PropertyDescriptorCollection SandboxedSolutionsCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportSandboxedSolutionsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in SandboxedSolutionsCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // "Site Collection Features" and "Site Features" differ by two words. Each
                        // is matched as a whole string.
                        case "Site Collection Features":
                            PropertyDescriptorCollection SiteCollectionFeaturesCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportSiteCollectionFeaturesView));
                            foreach (System.ComponentModel.PropertyDescriptor col in SiteCollectionFeaturesCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "Site Features":
                            PropertyDescriptorCollection SiteFeaturesCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportSiteFeaturesView));
                            foreach (System.ComponentModel.PropertyDescriptor col in SiteFeaturesCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "Web Application Features":
                            PropertyDescriptorCollection WebApplicationFeaturesCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportWebApplicationFeaturesView));
                            foreach (System.ComponentModel.PropertyDescriptor col in WebApplicationFeaturesCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // The title "Web Application User Permissions" pairs with enum member
                        // WebApplicationUser.
                        case "Web Application User Permissions":
                            PropertyDescriptorCollection WebApplicationuserPermissionsCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportWebApplicationUserPermissionsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in WebApplicationuserPermissionsCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // The title "Web Part Pages Security" pairs with enum member WebPartPages
                        // and reads ReportWebPartPagesSecurityView.
                        case "Web Part Pages Security":
                            PropertyDescriptorCollection WebPartPagesSecurityCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportWebPartPagesSecurityView));
                            foreach (System.ComponentModel.PropertyDescriptor col in WebPartPagesSecurityCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // "Alternate Access Mappings" and the next, hyphenated title are separate
                        // keys with separate view types.
                        case "Alternate Access Mappings":
                            PropertyDescriptorCollection AlternateAccessMappingsCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportAlternateAccessMappingsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in AlternateAccessMappingsCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // The enum member for this title is
                        // AlternateAccessMappingExternalResource, with singular Mapping. The title
                        // keeps the plural.
                        case "Alternate Access Mappings - External Resource":
                            PropertyDescriptorCollection AlternateAccessMappingsMappingExternalResourceCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportAlternateAccessMappingsExternalResourceView));
                            foreach (System.ComponentModel.PropertyDescriptor col in AlternateAccessMappingsMappingExternalResourceCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // Configuration titles follow. Several end in "Settings", and each has its
                        // own label.
                        case "Data Retrieval Settings":
                            PropertyDescriptorCollection DataRetrievalSettingsCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportDataRetrievalSettingsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in DataRetrievalSettingsCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // "List General Settings" and "Web Application General Settings" are
                        // different keys with different views.
                        case "List General Settings":
                            PropertyDescriptorCollection ListGeneralSettingsCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportListGeneralSettingsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ListGeneralSettingsCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "List Templates":
                            PropertyDescriptorCollection ListTemplatesCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportListTemplatesView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ListTemplatesCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // "Managed Paths" reads ReportManagedPathsView. Its columns are that
                        // type's property display names, lowercased.
                        case "Managed Paths":
                            PropertyDescriptorCollection ManagedPathsCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportManagedPathsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ManagedPathsCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // The preset view-map title "Site Workflows" is a different key from this
                        // one, and this case does not touch it.
                        case "Site Collection Workflow Templates":
                            PropertyDescriptorCollection SiteCollectionWorkflowCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportSiteCollectionWorkflowTemplatesView));
                            foreach (System.ComponentModel.PropertyDescriptor col in SiteCollectionWorkflowCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "Site Columns":
                            PropertyDescriptorCollection SiteColumnsCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportSiteColumnsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in SiteColumnsCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // "Site Content Types" is distinct from "Content Type Utilization", which
                        // is handled near the top of the switch.
                        case "Site Content Types":
                            PropertyDescriptorCollection SiteContentTypesCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportSiteContentTypesView));
                            foreach (System.ComponentModel.PropertyDescriptor col in SiteContentTypesCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "Site Settings":
                            PropertyDescriptorCollection SiteSettingsCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportSiteSettingsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in SiteSettingsCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "Site Templates":
                            PropertyDescriptorCollection SiteTemplatesCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportSiteTemplatesView));
                            foreach (System.ComponentModel.PropertyDescriptor col in SiteTemplatesCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // The hyphen in "E-Mail" is part of the key. The title map entry for
                        // WebAppEmail uses the same spelling.
                        case "Web Application E-Mail Settings":
                            PropertyDescriptorCollection WebAppEmailSettingsCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportWebApplicationEmailSettingsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in WebAppEmailSettingsCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "Web Application General Settings":
                            PropertyDescriptorCollection WebAppGeneralSettingsCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportWebApplicationGeneralSettingsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in WebAppGeneralSettingsCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // The plain "Web Parts" title. "Web Parts Utilization" is handled earlier
                        // with a different view type.
                        case "Web Parts":
                            PropertyDescriptorCollection WebPartsCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportWebPartsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in WebPartsCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // The local name is kept as written. Only the label and the view type
                        // affect the result.
                        case "Regional Settings":
                            PropertyDescriptorCollection ReginalSettingsCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportRegionalSettingsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ReginalSettingsCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "Resource Throttling Settings":
                            PropertyDescriptorCollection ResourceThrottlingSettingsCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportResourceThrottlingSettingsView));
                            foreach (System.ComponentModel.PropertyDescriptor col in ResourceThrottlingSettingsCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // The two SharePoint Designer titles differ only after the hyphen. Each
                        // level reads its own view type.
                        case "SharePoint Designer Settings - Site Collection Level":
                            PropertyDescriptorCollection SharepointDesignerSettingsSiteCollectionLevelCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportSharePointDesignerSettingsSiteCollectionLevelView));
                            foreach (System.ComponentModel.PropertyDescriptor col in SharepointDesignerSettingsSiteCollectionLevelCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // Reads the web-application-level view under the full title.
                        case "SharePoint Designer Settings - Web Application Level":
                            PropertyDescriptorCollection SharepointDesignerSettingsWebApplicationLevelCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportSharePointDesignerSettingsWebApplicationLevelView));
                            foreach (System.ComponentModel.PropertyDescriptor col in SharepointDesignerSettingsWebApplicationLevelCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // "Blocked File Types" is separate from "File Types". Both must appear in
                        // full in the title map and here.
                        case "Blocked File Types":
                            PropertyDescriptorCollection BlockedFileTypesCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportBlockedFileTypesView));
                            foreach (System.ComponentModel.PropertyDescriptor col in BlockedFileTypesCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // "Self Service Site Management" reads
                        // ReportSelfServiceSiteManagementView. Its columns are that type's
                        // property display names, lowercased.
                        case "Self Service Site Management":
                            PropertyDescriptorCollection SelfServiceSiteManagementCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportSelfServiceSiteManagementView));
                            foreach (System.ComponentModel.PropertyDescriptor col in SelfServiceSiteManagementCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "Site Collection Quotas and Locks":
                            PropertyDescriptorCollection SiteCollectionQuotasAndLocksCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportSiteCollectionQuotasAndLocksView));
                            foreach (System.ComponentModel.PropertyDescriptor col in SiteCollectionQuotasAndLocksCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // The title includes "and", while the enum member
                        // WebApplicationUseConfirmationDeletion does not.
                        case "Web Application Use Confirmation and Deletion":
                            PropertyDescriptorCollection WebApplicationUseConfirmationAndDeletionCol = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportWebApplicationUseConfirmationAndDeletionView));
                            foreach (System.ComponentModel.PropertyDescriptor col in WebApplicationUseConfirmationAndDeletionCol)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // The inventory cases read types ending in ViewModel rather than View.
                        // TypeDescriptor accepts any type, so the suffix changes nothing here.
                        case "List Inventory":
                            PropertyDescriptorCollection ListInventoryView = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportListInventoryViewModel));
                            foreach (System.ComponentModel.PropertyDescriptor col in ListInventoryView)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "List Item Inventory":
                            PropertyDescriptorCollection ListItemInventoryView = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportListItemInventoryViewModel));
                            foreach (System.ComponentModel.PropertyDescriptor col in ListItemInventoryView)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // "Site Collection Inventory" and "Site Inventory" are separate keys, each
                        // with its own view model type.
                        case "Site Collection Inventory":
                            PropertyDescriptorCollection SiteCollectionInventoryView = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportSiteCollectionInventoryViewModel));
                            foreach (System.ComponentModel.PropertyDescriptor col in SiteCollectionInventoryView)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "Site Inventory":
                            PropertyDescriptorCollection SiteInventoryView = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportSiteInventoryViewModel));
                            foreach (System.ComponentModel.PropertyDescriptor col in SiteInventoryView)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // The managed-properties and crawled-properties titles share a prefix but
                        // read different view types.
                        case "Search Application Managed Properties":
                            PropertyDescriptorCollection SearchAppManagedPropertiesView = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportSearchApplicationManagedPropertiesView));
                            foreach (System.ComponentModel.PropertyDescriptor col in SearchAppManagedPropertiesView)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        case "Search Application Crawled Properties":
                            PropertyDescriptorCollection SearchAppCrawledPropertiesView = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportSearchApplicationCrawledPropertiesView));
                            foreach (System.ComponentModel.PropertyDescriptor col in SearchAppCrawledPropertiesView)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // PropertyDescriptor here is the same System.ComponentModel type that
                        // other cases write with its namespace. The using directive makes both
                        // spellings equivalent.
                        case "SEO Properties":
                            PropertyDescriptorCollection SEOPropertiesView = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportSEOPropertiesView));
                            foreach (PropertyDescriptor col in SEOPropertiesView)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // "Inaccessible Objects" reads ReportSharePointObjectsUserPermView. In the
                        // title map it is added right after "Effective Permissions of Users".
                        case "Inaccessible Objects":
                            PropertyDescriptorCollection SharePointObjectsUserPermissionView = TypeDescriptor.GetProperties(_reportViews[report.Value] = typeof(ReportSharePointObjectsUserPermView));
                            foreach (PropertyDescriptor col in SharePointObjectsUserPermissionView)
                            {
                                colList.Add(col.DisplayName.ToLowerInvariant());
                            }
                            break;
                        // A title with no case gets neither columns nor a view type. The continue
                        // skips the shared Add, so the column map has no key for that title. A
                        // lookup through the indexer would then throw KeyNotFoundException, while
                        // TryGetValue returns false.
                        default:
                            continue;
                    }
                    // The shared Add for every case that ends in break. Add throws
                    // ArgumentException if the title is already a key, which happens when two enum
                    // keys share one title. The catch then ends the pass, so titles visited after
                    // it are left out.
                    _reportandColumns.Add(report.Value, colList);
                }
            }
            catch (Exception ex)
            {

            }
        }

        /// <summary>
        /// Creates the Report Dictionary.
        /// </summary>
        private void BindReportDictionary()
        {
            // As in the column pass, an exception here ends the filling early. A repeated enum key
            // makes Add throw, so every Add after it is skipped. Those reports are then missing
            // from the title map and get no columns or view type either.
            try
            {
                // Each Add pairs an enum member with the exact title the column pass switches on.
                // Changing a title here without changing its case label sends that report to
                // default, leaving it without columns or a view type.
                _reportDictionary.Add(AllReportsEnum.ContentAlerts, "Content Alerts");
                _reportDictionary.Add(AllReportsEnum.ContentDatabases, "Content Databases");
                _reportDictionary.Add(AllReportsEnum.ContentTypeUtilization, "Content Type Utilization");
                _reportDictionary.Add(AllReportsEnum.FileTypes, "File Types");
                _reportDictionary.Add(AllReportsEnum.InactiveUsers, "Inactive Users");
                // The hyphenated suffix is part of the title and must match the case label
                // character for character.
                _reportDictionary.Add(AllReportsEnum.InvitedUsers, "Invited Users - Feature Status");
                _reportDictionary.Add(AllReportsEnum.ListActivity, "List Activity");
                _reportDictionary.Add(AllReportsEnum.ListColumns, "List Columns");
                _reportDictionary.Add(AllReportsEnum.ListHits, "List Hits");
                _reportDictionary.Add(AllReportsEnum.ListHitsMonthly, "List Hits - Monthly Usage");
                // This title gets an empty column list and no view type in the column pass.
                _reportDictionary.Add(AllReportsEnum.ListItemMetadata, "List Item Metadata");
                _reportDictionary.Add(AllReportsEnum.ListItemSummary, "List Item Summary");
                _reportDictionary.Add(AllReportsEnum.ListSummary, "List Summary");
                _reportDictionary.Add(AllReportsEnum.ListViews, "List Views");
                _reportDictionary.Add(AllReportsEnum.ListVisits, "List Visits");
                _reportDictionary.Add(AllReportsEnum.ListWorkFlowSettings, "List Workflow Settings");
                _reportDictionary.Add(AllReportsEnum.ListWorkFlowStatus, "List Workflow Status");
                // The enum member ManagedMetaData maps to "Managed Metadata Collection", the
                // string the switch compares.
                _reportDictionary.Add(AllReportsEnum.ManagedMetaData, "Managed Metadata Collection");
                _reportDictionary.Add(AllReportsEnum.PageHits, "Page Hits");
                _reportDictionary.Add(AllReportsEnum.PageHitsMonthly, "Page Hits - Monthly Usage");
                _reportDictionary.Add(AllReportsEnum.PageVisits, "Page Visits");
                _reportDictionary.Add(AllReportsEnum.PublishingPages, "Publishing Pages and Layouts");
                _reportDictionary.Add(AllReportsEnum.RecycleBin, "Recycle Bin Summary");
                _reportDictionary.Add(AllReportsEnum.SiteActivity, "Site Activity");
                _reportDictionary.Add(AllReportsEnum.SiteCollectionSummary, "Site Collection Summary");
                // The plain and monthly "Site Hits Summary" titles are added as two entries under
                // two enum members.
                _reportDictionary.Add(AllReportsEnum.SiteHitsSummary, "Site Hits Summary");
                _reportDictionary.Add(AllReportsEnum.SiteHitsSummaryMonthly, "Site Hits Summary - Monthly Usage");
                _reportDictionary.Add(AllReportsEnum.SiteSummary, "Site Summary");
                _reportDictionary.Add(AllReportsEnum.SiteUsageSummary, "Site Usage Summary");
                _reportDictionary.Add(AllReportsEnum.SiteVisitors, "Site Visitors");
                _reportDictionary.Add(AllReportsEnum.SiteVisitorsMonthly, "Site Visitors - Monthly Usage");
                // The three stale titles are added in a row, each under its own enum member.
                _reportDictionary.Add(AllReportsEnum.StaleDocuments, "Stale Documents");
                _reportDictionary.Add(AllReportsEnum.StaleLists, "Stale Lists");
                _reportDictionary.Add(AllReportsEnum.StaleSites, "Stale Sites");
                _reportDictionary.Add(AllReportsEnum.TaxonomyTerms, "Taxonomy Terms Utilization");
                _reportDictionary.Add(AllReportsEnum.VersionHistory, "Version History");
                _reportDictionary.Add(AllReportsEnum.WebApplicationSummary, "Web Application Summary");
                _reportDictionary.Add(AllReportsEnum.WebPages, "Web Pages");
                _reportDictionary.Add(AllReportsEnum.WebPartsUtilization, "Web Parts Utilization");
                _reportDictionary.Add(AllReportsEnum.AuthenticationProviders, "Authentication Providers");
                _reportDictionary.Add(AllReportsEnum.DeletedUsers, "Deleted Users in AD");
                _reportDictionary.Add(AllReportsEnum.DisabledUsers, "Disabled Users in AD");
                // The enum member EffectivePermissionSite maps to a title about users. The column
                // pass goes by this title and reads ReportEffectivePermissionsOfUsersView.
                _reportDictionary.Add(AllReportsEnum.EffectivePermissionSite, "Effective Permissions of Users");
                // Added directly after the users title, and matched near the end of the switch.
                _reportDictionary.Add(AllReportsEnum.InaccessibleObjects, "Inaccessible Objects");
                _reportDictionary.Add(AllReportsEnum.EmptyPermissionList, "Lists with Empty Permission");
                _reportDictionary.Add(AllReportsEnum.EmptyPermissionListItem, "List Items with Empty Permission");
                _reportDictionary.Add(AllReportsEnum.EmptyPermissionSite, "Sites with Empty Permission");
                // The long title must stay identical to its case label, which reads
                // ReportSameAsParentPermissionsView.
                _reportDictionary.Add(AllReportsEnum.InheritanceBroken, "Inheritance Broken but no changes to Permission");
                _reportDictionary.Add(AllReportsEnum.LimitedAccessPermissions, "Limited Access Permissions");
                _reportDictionary.Add(AllReportsEnum.ListFolderSecurity, "List Folders Security");
                _reportDictionary.Add(AllReportsEnum.ListItemSecurity, "List Item Security");
                _reportDictionary.Add(AllReportsEnum.ListPermissions, "List Permissions");
                _reportDictionary.Add(AllReportsEnum.SiteCollectionAdministrators, "Site Collection Administrators");
                _reportDictionary.Add(AllReportsEnum.SiteGroupSettings, "Site Group Settings");
                _reportDictionary.Add(AllReportsEnum.SitePermissionLevels, "Site Permission Levels");
                _reportDictionary.Add(AllReportsEnum.SitePermissions, "Site Permissions");
                _reportDictionary.Add(AllReportsEnum.SiteSecurity, "Site Security");
                // The unique-permission titles use plural "Permissions", and the empty-permission
                // titles above use singular "Permission".
                _reportDictionary.Add(AllReportsEnum.UniquePermissionList, "Lists with Unique Permissions");
                _reportDictionary.Add(AllReportsEnum.UniquePermissionListItem, "List Items with Unique Permissions");
                _reportDictionary.Add(AllReportsEnum.UniquePermissionSite, "Sites with Unique Permissions");
                // Audit entries start here. Their enum members drop words such as "Items" or
                // "Changes" that the titles keep.
                _reportDictionary.Add(AllReportsEnum.AuditCheckedIn, "Audit Checked-In Items");
                _reportDictionary.Add(AllReportsEnum.AuditCheckedOut, "Audit Checked-Out Items");
                _reportDictionary.Add(AllReportsEnum.AuditCopiedItems, "Audit Copied Items");
                _reportDictionary.Add(AllReportsEnum.AuditCustomEvents, "Audit Custom Events");
                _reportDictionary.Add(AllReportsEnum.AuditDeletedLists, "Audit Deleted Lists");
                _reportDictionary.Add(AllReportsEnum.AuditDeletedSites, "Audit Deleted Sites");
                _reportDictionary.Add(AllReportsEnum.AuditGroupMember, "Audit Group Member Changes");
                _reportDictionary.Add(AllReportsEnum.AuditItemActions, "Audit Item Actions");
                _reportDictionary.Add(AllReportsEnum.AuditLogTrimming, "Audit Log Trimming");
                _reportDictionary.Add(AllReportsEnum.AuditPageVisits, "Audit Page Visits");
                _reportDictionary.Add(AllReportsEnum.AuditPermission, "Audit Permission Changes");
                _reportDictionary.Add(AllReportsEnum.AuditPermissionLevel, "Audit Permission Level Changes");
                _reportDictionary.Add(AllReportsEnum.AuditProfile, "Audit Profile Changed");
                _reportDictionary.Add(AllReportsEnum.AuditRenamedItems, "Audit Renamed Items");
                _reportDictionary.Add(AllReportsEnum.AuditRestoredItems, "Audit Restored Items");
                _reportDictionary.Add(AllReportsEnum.AuditSearch, "Audit Search");
                _reportDictionary.Add(AllReportsEnum.AuditSettings, "Audit Settings Changes");
                _reportDictionary.Add(AllReportsEnum.AuditVisitedItems, "Audit Visited Items");
                // The parentheses belong to the title, so the label in the column pass includes
                // them.
                _reportDictionary.Add(AllReportsEnum.CheckedOutDocuments, "Checked Out Documents (Library Only)");
                // Feature and item-history reports follow, each with its own title and view type.
                _reportDictionary.Add(AllReportsEnum.FarmFeatures, "Farm Features");
                _reportDictionary.Add(AllReportsEnum.LastDeletedItems, "Last Deleted Items");
                _reportDictionary.Add(AllReportsEnum.LastModifiedItems, "Last Modified Items");
                _reportDictionary.Add(AllReportsEnum.NewlyAddedItems, "Newly Added Items");
                _reportDictionary.Add(AllReportsEnum.SandboxedSolutions, "Sandboxed Solutions");
                _reportDictionary.Add(AllReportsEnum.SiteCollectionFeatures, "Site Collection Features");
                _reportDictionary.Add(AllReportsEnum.SiteFeatures, "Site Features");
                _reportDictionary.Add(AllReportsEnum.WebApplicationFeatures, "Web Application Features");
                // The enum member WebApplicationUser maps to the full "Web Application User
                // Permissions" title.
                _reportDictionary.Add(AllReportsEnum.WebApplicationUser, "Web Application User Permissions");
                _reportDictionary.Add(AllReportsEnum.WebPartPages, "Web Part Pages Security");
                _reportDictionary.Add(AllReportsEnum.AlternateAccessMappings, "Alternate Access Mappings");
                // The singular Mapping in the enum member does not matter. Only the plural title
                // text is compared in the switch.
                _reportDictionary.Add(AllReportsEnum.AlternateAccessMappingExternalResource, "Alternate Access Mappings - External Resource");
                _reportDictionary.Add(AllReportsEnum.DataRetrievalSettings, "Data Retrieval Settings");
                _reportDictionary.Add(AllReportsEnum.ListGeneralSettings, "List General Settings");
                _reportDictionary.Add(AllReportsEnum.ListTemplates, "List Templates");
                _reportDictionary.Add(AllReportsEnum.ManagedPaths, "Managed Paths");
                _reportDictionary.Add(AllReportsEnum.SiteCollectionWorkflow, "Site Collection Workflow Templates");
                _reportDictionary.Add(AllReportsEnum.SiteColumns, "Site Columns");
                _reportDictionary.Add(AllReportsEnum.SiteContentTypes, "Site Content Types");
                _reportDictionary.Add(AllReportsEnum.SiteSettings, "Site Settings");
                _reportDictionary.Add(AllReportsEnum.SiteTemplates, "Site Templates");
                // WebAppEmail and WebAppGeneral map to titles that spell out "Web Application" in
                // full.
                _reportDictionary.Add(AllReportsEnum.WebAppEmail, "Web Application E-Mail Settings");
                _reportDictionary.Add(AllReportsEnum.WebAppGeneral, "Web Application General Settings");
                _reportDictionary.Add(AllReportsEnum.WebParts, "Web Parts");
                _reportDictionary.Add(AllReportsEnum.RegionalSettings, "Regional Settings");
                _reportDictionary.Add(AllReportsEnum.ResourceThrottlingSettings, "Resource Throttling Settings");
                // The two SharePoint Designer levels are separate entries with titles that differ
                // only after the hyphen.
                _reportDictionary.Add(AllReportsEnum.SharePointDesignerSettingsSiteCollectionLevel, "SharePoint Designer Settings - Site Collection Level");
                _reportDictionary.Add(AllReportsEnum.SharePointDesignerSettingsWebApplicationLevel, "SharePoint Designer Settings - Web Application Level");
                _reportDictionary.Add(AllReportsEnum.BlockedFileTypes, "Blocked File Types");
                _reportDictionary.Add(AllReportsEnum.SelfServiceSiteManagement, "Self Service Site Management");
                _reportDictionary.Add(AllReportsEnum.SiteCollectionQuotasLocks, "Site Collection Quotas and Locks");
                _reportDictionary.Add(AllReportsEnum.WebApplicationUseConfirmationDeletion, "Web Application Use Confirmation and Deletion");
                // The inventory titles map to view types ending in ViewModel in the column pass.
                _reportDictionary.Add(AllReportsEnum.ListInventory, "List Inventory");
                _reportDictionary.Add(AllReportsEnum.ListItemInventory, "List Item Inventory");
                _reportDictionary.Add(AllReportsEnum.SiteCollectionInventory, "Site Collection Inventory");
                _reportDictionary.Add(AllReportsEnum.SiteInventory, "Site Inventory");
                // Both search-application titles are added as separate entries with their own
                // views.
                _reportDictionary.Add(AllReportsEnum.SearchApplicationManagedProperties, "Search Application Managed Properties");
                _reportDictionary.Add(AllReportsEnum.SearchApplicationCrawledProperties, "Search Application Crawled Properties");
                _reportDictionary.Add(AllReportsEnum.SEOProperties, "SEO Properties");
                // Added last, yet its case sits in the middle of the switch. Its columns come from
                // ReportUserActivitiesView.
                _reportDictionary.Add(AllReportsEnum.UserVisits, "User Visits");
            }
            catch (Exception ex)
            {
            }
        }
    }
}
