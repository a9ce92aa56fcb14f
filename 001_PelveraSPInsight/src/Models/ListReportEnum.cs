/*
 * Numbers the reports offered for a list. Values 0 to 10 equal those in AllReportsEnum, so
 * NewlyAddedItems is 10 in both, and a cast keeps the meaning for that range only.
 */
namespace Pelvera.SPInsight.Models
{
    public enum ListReportEnum
    {
        AuditCheckedIn = 0,
        AuditCheckedOut = 1,
        AuditCopiedItems = 2,
        AuditItemActions = 3,
        AuditRenamedItems = 4,
        AuditRestoredItems = 5,
        AuditVisitedItems = 6,
        CheckedOutDocuments = 7,
        LastDeletedItems = 8,
        LastModifiedItems = 9,
        NewlyAddedItems = 10,
        /// <summary>
        /// From here on the numbering is local. AuditCustomEvents is 11 here but 22 in
        /// AllReportsEnum, where 11 is AuditPermission.
        /// </summary>
        AuditCustomEvents = 11,
        AuditProfile = 12,
        FileTypes = 13,
        ListActivity = 14,
        ListColumns = 15,
        ListHits = 16,
        ListHitsMonthly = 17,
        ListVisits = 18,
        StaleDocuments = 19,
        ListItemMetadata = 20,
        ListItemSummary = 21,
        ListSummary = 22,
        ListViews = 23,
        ListWorkFlowSettings = 24,
        ListWorkFlowStatus = 25,
        VersionHistory = 26,
        EffectivePermissionListItem = 27,
        EffectivePermissionList = 28,
        EmptyPermissionListItem = 29,
        UniquePermissionListItem = 30,
        LimitedAccessPermissions = 31,
        ListFolderSecurity = 32,
        ListItemSecurity = 33,
        ListPermissions = 34,
        InheritanceBroken = 35
    }
}
