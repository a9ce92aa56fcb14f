/*
 * Numbers the usage reports from 0 to 38 in the same order as AllReportsEnum 51 to 89, so adding
 * 51 converts a value: StaleSites 38 becomes 89. Entries 24 to 38, InactiveUsers through
 * StaleSites, also match IISReportEnum 0 to 14, so subtracting 24 gives the IISReportEnum value.
 */
namespace Pelvera.SPInsight.Models
{
    public enum UsageReportsEnum
    {
        ContentAlerts = 0, 
        ContentDatabases = 1,
        ContentTypeUtilization = 2,
        FileTypes = 3,
        InvitedUsers = 4,
        ListActivity = 5,
        ListColumns = 6,
        ListItemMetadata = 7,
        ListItemSummary = 8,
        ListSummary = 9,
        ListViews = 10,
        ListWorkFlowSettings = 11,
        ListWorkFlowStatus = 12,
        ManagedMetaData = 13,
        PublishingPages = 14,
        RecycleBin = 15,
        SiteActivity = 16,
        SiteCollectionSummary = 17,
        SiteSummary = 18,
        TaxonomyTerms = 19,
        VersionHistory = 20,
        WebApplicationSummary = 21,
        WebPages = 22,
        WebPartsUtilization = 23,
        InactiveUsers = 24,
        ListHits = 25,
        ListHitsMonthly = 26,
        ListVisits = 27,
        PageHits = 28,
        PageHitsMonthly = 29,
        PageVisits = 30,
        SiteHitsSummary = 31,
        SiteHitsSummaryMonthly = 32,
        SiteUsageSummary = 33,
        SiteVisitors = 34,
        SiteVisitorsMonthly = 35,
        StaleDocuments = 36,
        StaleLists = 37,
        StaleSites = 38
    }

}
