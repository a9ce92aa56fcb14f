/*
 * Numbers the reports offered for a site, mixing usage, security, audit and feature entries in an
 * order of its own. Values must be mapped to AllReportsEnum by name, because a cast does not keep
 * their meaning.
 */
namespace Pelvera.SPInsight.Models
{
    public enum SiteReportEnum
    {
        ContentAlerts = 0,
        ContentTypeUtilization = 1,
        InvitedUsers = 2,
        InactiveUsers = 3,
        PageHits = 4,
        PageHitsMonthly = 5,
        PublishingPages = 6,
        RecycleBin = 7,
        SiteActivity = 8,
        TaxonomyTerms = 9,
        SiteSummary = 10,
        WebPages = 11,
        WebPartsUtilization = 12,
        DisabledUsers = 13,
        DeletedUsers = 14,
        EffectivePermissionSite = 15,
        EmptyPermissionSite = 16,
        EmptyPermissionList = 17,
        UniquePermissionSite = 18,
        UniquePermissionList = 19,
        SiteGroupSettings = 20,
        SitePermissionLevels = 21,
        SitePermissions = 22,
        SiteSecurity = 23,
        AuditDeletedLists = 24,
        AuditDeletedSites = 25,
        AuditLogTrimming = 26,
        AuditPageVisits = 27,
        AuditSearch = 28,
        AuditGroupMember = 29,
        AuditSettings = 30,
        /// <summary>
        /// SiteFeatures is 31 here but 19 in AllReportsEnum, and a cast of 31 there yields
        /// DeletedUsers.
        /// </summary>
        SiteFeatures = 31,
        AuditPermission = 32,
        AuditPermissionLevel = 33,
        SiteHitsSummary = 34,
        SiteHitsSummaryMonthly = 35,
        SiteUsageSummary = 36,
        SiteVisitors = 37,
        SiteVisitorsMonthly = 38,
        StaleLists = 39,
        StaleSites = 40
    }
}
