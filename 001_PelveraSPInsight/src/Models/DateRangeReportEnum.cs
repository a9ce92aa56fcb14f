/*
 * Numbers the reports that take a date range. Usage and activity reports come first, from 0 to 16,
 * followed by audit reports from 17 to 38. This order differs from AllReportsEnum, so values must
 * be mapped by name.
 */
namespace Pelvera.SPInsight.Models
{
    public enum DateRangeReportEnum
    {
        InactiveUsers = 0,
        ListActivity = 1,
        ListHits = 2,
        ListHitsMonthly = 3,
        ListVisits = 4,
        PageHits = 5,
        PageHitsMonthly = 6,
        PageVisits = 7,
        SiteActivity = 8,
        SiteHitsSummary = 9,
        SiteHitsSummaryMonthly = 10,
        SiteUsageSummary = 11,
        SiteVisitors = 12,
        SiteVisitorsMonthly = 13,
        StaleDocuments = 14,
        StaleLists = 15,
        StaleSites = 16,
        /// <summary>
        /// The audit entries start here at 17, while AuditCheckedIn is 0 in AllReportsEnum. A plain
        /// cast of 17 to AllReportsEnum gives WebPartPages.
        /// </summary>
        AuditCheckedIn = 17,
        AuditCheckedOut = 18,
        AuditCopiedItems = 19,
        AuditCustomEvents = 20,
        AuditItemActions = 21,
        AuditProfile = 22,
        AuditRenamedItems = 23,
        AuditRestoredItems = 24,
        AuditVisitedItems = 25,
        CheckedOutDocuments = 26,
        LastDeletedItems = 27,
        LastModifiedItems = 28,
        NewlyAddedItems = 29,
        AuditPermission = 30,
        AuditPermissionLevel = 31,
        AuditGroupMember = 32,
        AuditDeletedLists = 33,
        AuditDeletedSites = 34,
        AuditLogTrimming = 35,
        AuditPageVisits = 36,
        AuditSearch = 37,
        AuditSettings = 38
        
    }
}
