/*
 * Turns report data rows into view models and picks out the rows that belong to one job, for each
 * audit, usage and security report type. Each static factory wraps a single data row by passing it
 * to the matching view's constructor. Each instance predicate keeps a row only when its jobId
 * equals the instance field nyeizZ. That field is the only state the methods share: every
 * predicate reads it and none writes it. The signatures fit Func<TModel, bool> and Func<TModel,
 * TView>, so a caller can filter with a predicate and then project with a factory. The predicate
 * takes the data model, not the view, so filtering has to come before projection.
 */
using System.Collections.Generic;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models.ViewModels.UsageReports;
using Pelvera.SPInsight.Core.Models.DataModels.UsageReports;
using Pelvera.SPInsight.Core.Models.ViewModels.SecurityReports;
using Pelvera.SPInsight.Core.Models.DataModels.SecurityReports;
using Pelvera.SPInsight.Core.Models.DataModels.AuditReports;
using Pelvera.SPInsight.Core.Models.ViewModels.AuditReports;
using System.Windows;

namespace Pelvera.SPInsight.Core
{
    public partial class ReportResultDetails
    {
        #region Audit Reports
        /// <summary>
        /// Static, so it can be passed as a method group without an instance. The method and its
        /// return type share a name, yet the new expression still builds the type, because return
        /// types and object creation look up only types, never methods.
        /// </summary>
        private static ReportAuditCheckedInItemsView ReportAuditCheckedInItemsView(ReportAuditCheckedInItems m)
        {
            return new ReportAuditCheckedInItemsView(m);
        }

        /// <summary>
        /// Reads nyeizZ on every call, not when a delegate to it is made. A lazily evaluated filter
        /// built from it therefore uses whatever value the field holds at enumeration time.
        /// Example: rows with jobIds A, B, A, with nyeizZ holding A, keep the first and third. The
        /// row is dereferenced with no null check, so callers must not pass null.
        /// </summary>
        private bool ReportAuditCheckedInItems(ReportAuditCheckedInItems m)
        {
            return m.jobId == this.nyeizZ;
        }

        /// <summary>
        /// Same wrapping as the checked-in factory. Only the model type differs, so a checked-in
        /// row cannot be passed here by mistake.
        /// </summary>
        private static ReportAuditCheckedOutItemsView ReportAuditCheckedOutItemsView(ReportAuditCheckedOutItems m)
        {
            return new ReportAuditCheckedOutItemsView(m);
        }

        /// <summary>
        /// Same jobId test as the checked-in predicate, typed to checked-out rows so it only fits
        /// collections of that model.
        /// </summary>
        private bool ReportAuditCheckedOutItems(ReportAuditCheckedOutItems m)
        {
            return m.jobId == this.nyeizZ;
        }

        /// <summary>
        /// The first of two factories for ReportAuditCopiedItems. This one builds the 2007-suffixed
        /// view, and ReportAuditCopiedItemsView below builds the other. Since both take the same
        /// model type, the choice of factory alone decides which view a row becomes.
        /// </summary>
        private static ReportAuditCopiedItemsView2007 ReportAuditCopiedItemsView2007(ReportAuditCopiedItems m)
        {
            return new ReportAuditCopiedItemsView2007(m);
        }

        /// <summary>
        /// Compares the same jobId with nyeizZ as ReportAuditCopiedItems below, so for any row the
        /// two predicates always agree.
        /// </summary>
        private bool ReportAuditCopiedItems2007(ReportAuditCopiedItems m)
        {
            return m.jobId == this.nyeizZ;
        }

        /// <summary>
        /// Second factory for copied-item rows. A row passed to both factories yields two separate
        /// view objects over the same model.
        /// </summary>
        private static ReportAuditCopiedItemsView ReportAuditCopiedItemsView(ReportAuditCopiedItems m)
        {
            return new ReportAuditCopiedItemsView(m);
        }

        /// <summary>
        /// Predicate paired by name with the default copied-items view. Its test matches the
        /// 2007-suffixed variant above.
        /// </summary>
        private bool ReportAuditCopiedItems(ReportAuditCopiedItems m)
        {
            return m.jobId == this.nyeizZ;
        }


        /// <summary>
        /// Custom-event rows follow the same factory and predicate pattern. No filtering happens
        /// inside the factory, so every row handed to it becomes a view.
        /// </summary>
        private static ReportAuditCustomEventsView ReportAuditCustomEventsView(ReportAuditCustomEvents m)
        {
            return new ReportAuditCustomEventsView(m);
        }

        /// <summary>
        /// A row whose jobId differs from nyeizZ is dropped, however many other fields it shares
        /// with a matching row.
        /// </summary>
        private bool ReportAuditCustomEvents(ReportAuditCustomEvents m)
        {
            return m.jobId == this.nyeizZ;
        }

        /// <summary>
        /// The view constructor receives the row as its only input, so any data the view shows must
        /// come from the deleted-list model.
        /// </summary>
        private static ReportAuditDeletedListsView ReportAuditDeletedListsView(ReportAuditDeletedLists m)
        {
            return new ReportAuditDeletedListsView(m);
        }

        private bool ReportAuditDeletedLists(ReportAuditDeletedLists m)
        {
            return m.jobId == this.nyeizZ;
        }
        /// <summary>
        /// Factory for deleted-site rows. It is kept separate from the deleted-list one because the
        /// two model types differ.
        /// </summary>
        private static ReportAuditDeletedSitesView ReportAuditDeletedSitesView(ReportAuditDeletedSites m)
        {
            return new ReportAuditDeletedSitesView(m);
        }

        private bool ReportAuditDeletedSites(ReportAuditDeletedSites m)
        {
            return m.jobId == this.nyeizZ;
        }

        /// <summary>
        /// Wraps group-member-change rows. The static factory does not touch nyeizZ, so it gives
        /// the same view for a row whichever job is current.
        /// </summary>
        private static ReportAuditGroupMemberChangesView ReportAuditGroupMemberChangesView(ReportAuditGroupMemberChanges m)
        {
            return new ReportAuditGroupMemberChangesView(m);
        }

        /// <summary>
        /// The jobId test runs the same for every group-member-change row, so duplicate rows with a
        /// matching jobId are all kept, not collapsed.
        /// </summary>
        private bool ReportAuditGroupMemberChanges(ReportAuditGroupMemberChanges m)
        {
            return m.jobId == this.nyeizZ;
        }

        private static ReportAuditItemActionsView ReportAuditItemActionsView(ReportAuditItemActions m)
        {
            return new ReportAuditItemActionsView(m);
        }

        private bool ReportAuditItemActions(ReportAuditItemActions m)
        {
            return m.jobId == this.nyeizZ;
        }

        /// <summary>
        /// Log-trimming rows use the same one-line constructor wrap as every other factory here.
        /// </summary>
        private static ReportAuditLogTrimmingView ReportAuditLogTrimmingView(ReportAuditLogTrimming m)
        {
            return new ReportAuditLogTrimmingView(m);
        }

        private bool ReportAuditLogTrimming(ReportAuditLogTrimming m)
        {
            return m.jobId == this.nyeizZ;
        }

        /// <summary>
        /// Factory for page-visit rows. Projection cost is one view construction per row.
        /// </summary>
        private static ReportAuditPageVisitsView ReportAuditPageVisitsView(ReportAuditPageVisits m)
        {
            return new ReportAuditPageVisitsView(m);
        }

        private bool ReportAuditPageVisits(ReportAuditPageVisits m)
        {
            return m.jobId == this.nyeizZ;
        }

        /// <summary>
        /// Permission-change rows are wrapped directly. Paired with the predicate below, this
        /// yields views for the current job only when filtering is applied first.
        /// </summary>
        private static ReportAuditPermissionChangesView ReportAuditPermissionChangesView(ReportAuditPermissionChanges m)
        {
            return new ReportAuditPermissionChangesView(m);
        }

        private bool ReportAuditPermissionChanges(ReportAuditPermissionChanges m)
        {
            return m.jobId == this.nyeizZ;
        }

        private static ReportAuditPermissionLevelChangesView ReportAuditPermissionLevelChangesView(ReportAuditPermissionLevelChanges m)
        {
            return new ReportAuditPermissionLevelChangesView(m);
        }

        private bool ReportAuditPermissionLevelChanges(ReportAuditPermissionLevelChanges m)
        {
            return m.jobId == this.nyeizZ;
        }

        /// <summary>
        /// Profile-change rows become ReportAuditProfileChangedView through its constructor, with
        /// nothing else set here.
        /// </summary>
        private static ReportAuditProfileChangedView ReportAuditProfileChangedView(ReportAuditProfileChanged m)
        {
            return new ReportAuditProfileChangedView(m);
        }

        private bool ReportAuditProfileChanged(ReportAuditProfileChanged m)
        {
            return m.jobId == this.nyeizZ;
        }

        private static ReportAuditRestoredItemsView ReportAuditRestoredItemsView(ReportAuditRestoredItems m)
        {
            return new ReportAuditRestoredItemsView(m);
        }

        private bool ReportAuditRestoredItems(ReportAuditRestoredItems m)
        {
            return m.jobId == this.nyeizZ;
        }

        private static ReportAuditRenamedItemsView ReportAuditRenamedItemsView(ReportAuditRenamedItems m)
        {
            return new ReportAuditRenamedItemsView(m);
        }

        private bool ReportAuditRenamedItems(ReportAuditRenamedItems m)
        {
            return m.jobId == this.nyeizZ;
        }

        /// <summary>
        /// Search rows take the same pattern. An empty input collection gives empty results from
        /// both this factory and its predicate.
        /// </summary>
        private static ReportAuditSearchView ReportAuditSearchView(ReportAuditSearch m)
        {
            return new ReportAuditSearchView(m);
        }

        private bool ReportAuditSearch(ReportAuditSearch m)
        {
            return m.jobId == this.nyeizZ;
        }

        private static ReportAuditSettingsChangesView ReportAuditSettingsChangesView(ReportAuditSettingsChanges m)
        {
            return new ReportAuditSettingsChangesView(m);
        }

        private bool ReportAuditSettingsChanges(ReportAuditSettingsChanges m)
        {
            return m.jobId == this.nyeizZ;
        }

        /// <summary>
        /// Visited-item rows are wrapped one to one, so output count equals input count.
        /// </summary>
        private static ReportAuditVisitedItemsView ReportAuditVisitedItemsView(ReportAuditVisitedItems m)
        {
            return new ReportAuditVisitedItemsView(m);
        }

        private bool ReportAuditVisitedItems(ReportAuditVisitedItems m)
        {
            return m.jobId == this.nyeizZ;
        }

        /// <summary>
        /// Uses the same jobId test for ReportCheckedOutDocumentsLibraryOnly rows. This file has no
        /// view factory for that type, so rows it keeps stay data models unless a caller wraps
        /// them.
        /// </summary>
        private bool ReportCheckedOutDocumentsLibraryOnly(ReportCheckedOutDocumentsLibraryOnly m)
        {
            return m.jobId == this.nyeizZ;
        }

        #endregion


        #region Usage Reports
        /// <summary>
        /// No predicate for ReportSiteUsageSummary appears here, so from this file its rows can
        /// only be projected, not filtered by jobId.
        /// </summary>
        private static ReportSiteUsageSummaryView ReportSiteUsageSummaryView(ReportSiteUsageSummary m)
        {
            return new ReportSiteUsageSummaryView(m);
        }

        /// <summary>
        /// Site-visitor rows pair with the predicate below. Projecting without it includes rows
        /// from every job present in the source.
        /// </summary>
        private static ReportSiteVisitorsView ReportSiteVisitorsView(ReportSiteVisitors m)
        {
            return new ReportSiteVisitorsView(m);
        }

        private bool ReportSiteVisitors(ReportSiteVisitors m)
        {
            return m.jobId == this.nyeizZ;
        }

        /// <summary>
        /// Stale-document, stale-list and stale-site rows each get their own factory and predicate,
        /// because each model type is distinct.
        /// </summary>
        private static ReportStaleDocumentsView ReportStaleDocumentsView(ReportStaleDocuments m)
        {
            return new ReportStaleDocumentsView(m);
        }

        private bool ReportStaleDocuments(ReportStaleDocuments m)
        {
            return m.jobId == this.nyeizZ;
        }

        private static ReportStaleListsView ReportStaleListsView(ReportStaleLists m)
        {
            return new ReportStaleListsView(m);
        }

        private bool ReportStaleLists(ReportStaleLists m)
        {
            return m.jobId == this.nyeizZ;
        }

        private static ReportStaleSitesView ReportStaleSitesView(ReportStaleSites m)
        {
            return new ReportStaleSitesView(m);
        }

        private bool ReportStaleSites(ReportStaleSites m)
        {
            return m.jobId == this.nyeizZ;
        }
        
        /// <summary>
        /// The first of two factories for ReportVersionHistory: it builds the 2007-suffixed view,
        /// while ReportVersionHistoryView below builds the other from the same model.
        /// </summary>
        private static VersionHistoryView2007 VersionHistoryView2007(ReportVersionHistory m)
        {
            return new VersionHistoryView2007(m);
        }
        
        /// <summary>
        /// Same test as ReportVersionHistory below over the same model type, so the two predicates
        /// are interchangeable.
        /// </summary>
        private bool VersionHistory(ReportVersionHistory m)
        {
            return m.jobId == this.nyeizZ;
        }

        /// <summary>
        /// Second version-history factory. The caller's choice between this and
        /// VersionHistoryView2007 decides the resulting view type.
        /// </summary>
        private static ReportVersionHistoryView ReportVersionHistoryView(ReportVersionHistory m)
        {
            return new ReportVersionHistoryView(m);
        }
        
        private bool ReportVersionHistory(ReportVersionHistory m)
        {
            return m.jobId == this.nyeizZ;
        }

        /// <summary>
        /// Wraps web-application summary rows. Unlike the site usage summary, this type also has a
        /// jobId predicate below.
        /// </summary>
        private static ReportWebApplicationSummaryView ReportWebApplicationSummaryView(ReportWebApplicationSummary m)
        {
            return new  ReportWebApplicationSummaryView(m);
        }

        private bool ReportWebApplicationSummary(ReportWebApplicationSummary m)
        {
            return m.jobId == this.nyeizZ;
        }

        /// <summary>
        /// Web-page rows follow the common pattern: one constructor call, and the row is passed as
        /// given.
        /// </summary>
        private static ReportWebPagesView ReportWebPagesView(ReportWebPages m)
        {
            return new ReportWebPagesView(m);
        }

        private bool ReportWebPages(ReportWebPages m)
        {
            return m.jobId == this.nyeizZ;
        }

        /// <summary>
        /// Web-part utilization rows are wrapped one to one into their view.
        /// </summary>
        private static ReportWebPartsUtilizationView ReportWebPartsUtilizationView(ReportWebPartsUtilization m)
        {
            return new ReportWebPartsUtilizationView(m);
        }

        private bool ReportWebPartsUtilization(ReportWebPartsUtilization m)
        {
            return m.jobId == this.nyeizZ;
        }
        #endregion

        #region Security Reports
        #region Authentication Providers
        /// <summary>
        /// The security-report factories and predicates that follow keep the same shape as the
        /// audit and usage ones, so the same filter-then-project order applies.
        /// </summary>
        private static ReportAuthenticationProvidersView ReportAuthenticationProvidersView(ReportAuthenticationProviders m)
        {
            return new ReportAuthenticationProvidersView(m);
        }

        private bool ReportAuthenticationProviders(ReportAuthenticationProviders m)
        {
            return m.jobId == this.nyeizZ;
        }
        #endregion

        #region Effective Permissions
        /// <summary>
        /// Effective-permission rows for list items, lists and sites each have their own view type.
        /// A row of one kind cannot be passed to another kind's factory.
        /// </summary>
        private static ReportEffectivePermissionsOfListItemsView ReportEffectivePermissionsOfListItemsView(ReportEffectivePermissionsOfListItems m)
        {
            return new ReportEffectivePermissionsOfListItemsView(m);
        }

        private bool ReportEffectivePermissionsOfListItems(ReportEffectivePermissionsOfListItems m)
        {
            return m.jobId == this.nyeizZ;
        }

        private static ReportEffectivePermissionsOfListsView ReportEffectivePermissionsOfListsView(ReportEffectivePermissionsOfLists m)
        {
            return new ReportEffectivePermissionsOfListsView(m);
        }

        private bool ReportEffectivePermissionsOfLists(ReportEffectivePermissionsOfLists m)
        {
            return m.jobId == this.nyeizZ;
        }

        private static ReportEffectivePermissionsOfSitesView ReportEffectivePermissionsOfSitesView(ReportEffectivePermissionsOfSites m)
        {
            return new ReportEffectivePermissionsOfSitesView(m);
        }

        private bool ReportEffectivePermissionsOfSites(ReportEffectivePermissionsOfSites m)
        {
            return m.jobId == this.nyeizZ;
        }

        /// <summary>
        /// Wraps same-as-parent permission rows. The predicate below keeps only rows whose jobId
        /// equals nyeizZ.
        /// </summary>
        private static ReportSameAsParentPermissionsView ReportSameAsParentPermissionsView(ReportSameAsParentPermissions m)
        {
            return new ReportSameAsParentPermissionsView(m);
        }

        private bool ReportSameAsParentPermissions(ReportSameAsParentPermissions m)
        {
            return m.jobId == this.nyeizZ;
        }
        #endregion

        #region List Permissions
        /// <summary>
        /// List-folder security rows become their view through the constructor alone.
        /// </summary>
        private static ReportListFoldersSecurityView ReportListFoldersSecurityView(ReportListFoldersSecurity m)
        {
            return new ReportListFoldersSecurityView(m);
        }

        private bool ReportListFoldersSecurity(ReportListFoldersSecurity m)
        {
            return m.jobId == this.nyeizZ;
        }

        private static ReportListItemSecurityView ReportListItemSecurityView(ReportListItemSecurity m)
        {
            return new ReportListItemSecurityView(m);
        }

        private bool ReportListItemSecurity(ReportListItemSecurity m)
        {
            return m.jobId == this.nyeizZ;
        }

        /// <summary>
        /// List items with empty permissions: the factory does no check on the permissions
        /// themselves. It wraps whatever row it is given.
        /// </summary>
        private static ReportListItemsWithEmptyPermissionView ReportListItemsWithEmptyPermissionView(ReportListItemsWithEmptyPermission m)
        {
            return new ReportListItemsWithEmptyPermissionView(m);
        }

        private bool ReportListItemsWithEmptyPermission(ReportListItemsWithEmptyPermission m)
        {
            return m.jobId == this.nyeizZ;
        }

        /// <summary>
        /// Unique-permission list-item rows take the same single-call wrap.
        /// </summary>
        private static ReportListItemsWithUniquePermissionsView ReportListItemsWithUniquePermissionsView(ReportListItemsWithUniquePermissions m)
        {
            return new ReportListItemsWithUniquePermissionsView(m);
        }

        private bool ReportListItemsWithUniquePermissions(ReportListItemsWithUniquePermissions m)
        {
            return m.jobId == this.nyeizZ;
        }

        private static ReportListPermissionsView ReportListPermissionsView(ReportListPermissions m)
        {
            return new ReportListPermissionsView(m);
        }

        private bool ReportListPermissions(ReportListPermissions m)
        {
            return m.jobId == this.nyeizZ;
        }

        private static ReportListsWithEmptyPermissionView ReportListsWithEmptyPermissionView(ReportListsWithEmptyPermission m)
        {
            return new ReportListsWithEmptyPermissionView(m);
        }

        private bool ReportListsWithEmptyPermission(ReportListsWithEmptyPermission m)
        {
            return m.jobId == this.nyeizZ;
        }

        private static ReportListsWithUniquePermissionsView ReportListsWithUniquePermissionsView(ReportListsWithUniquePermissions m)
        {
            return new ReportListsWithUniquePermissionsView(m);
        }

        private bool ReportListsWithUniquePermissions(ReportListsWithUniquePermissions m)
        {
            return m.jobId == this.nyeizZ;
        }
        #endregion

        #region Site Permissions
        /// <summary>
        /// Site-collection administrator rows are wrapped here. Filtering by job is left to the
        /// predicate below.
        /// </summary>
        private static ReportSiteCollectionAdministratorsView ReportSiteCollectionAdministratorsView(ReportSiteCollectionAdministrators m)
        {
            return new ReportSiteCollectionAdministratorsView(m);
        }

        private bool ReportSiteCollectionAdministrators(ReportSiteCollectionAdministrators m)
        {
            return m.jobId == this.nyeizZ;
        }

        private static ReportSiteGroupSettingsView ReportSiteGroupSettingsView(ReportSiteGroupSettings m)
        {
            return new ReportSiteGroupSettingsView(m);
        }

        private bool ReportSiteGroupSettings(ReportSiteGroupSettings m)
        {
            return m.jobId == this.nyeizZ;
        }

        /// <summary>
        /// Permission-level rows for sites follow the pattern, with their own model and view types.
        /// </summary>
        private static ReportSitePermissionLevelsView ReportSitePermissionLevelsView(ReportSitePermissionLevels m)
        {
            return new ReportSitePermissionLevelsView(m);
        }

        private bool ReportSitePermissionLevels(ReportSitePermissionLevels m)
        {
            return m.jobId == this.nyeizZ;
        }
        
        private static ReportSitePermissionsView ReportSitePermissionsView(ReportSitePermissions m)
        {
            return new ReportSitePermissionsView(m);
        }

        private bool ReportSitePermissions(ReportSitePermissions m)
        {
            return m.jobId == this.nyeizZ;
        }

        /// <summary>
        /// Site-security rows are wrapped one to one.
        /// </summary>
        private static ReportSiteSecurityView ReportSiteSecurityView(ReportSiteSecurity m)
        {
            return new ReportSiteSecurityView(m);
        }

        private bool ReportSiteSecurity(ReportSiteSecurity m)
        {
            return m.jobId == this.nyeizZ;
        }
        #endregion

        #region Site Collection Permissions

        /// <summary>
        /// Sites with empty permissions: like the list variant, the factory wraps rows as given and
        /// does not inspect permission content.
        /// </summary>
        private static ReportSitesWithEmptyPermissionView ReportSitesWithEmptyPermissionView(ReportSitesWithEmptyPermission m)
        {
            return new ReportSitesWithEmptyPermissionView(m);
        }

        private bool ReportSitesWithEmptyPermission(ReportSitesWithEmptyPermission m)
        {
            return m.jobId == this.nyeizZ;
        }

        private static ReportSitesWithUniquePermissionsView ReportSitesWithUniquePermissionsView(ReportSitesWithUniquePermissions m)
        {
            return new ReportSitesWithUniquePermissionsView(m);
        }

        /// <summary>
        /// The last predicate here. As with the others, the result depends only on jobId and the
        /// current value of nyeizZ.
        /// </summary>
        private bool ReportSitesWithUniquePermissions(ReportSitesWithUniquePermissions m)
        {
            return m.jobId == this.nyeizZ;
        }

        #endregion

        #endregion
    }
}
