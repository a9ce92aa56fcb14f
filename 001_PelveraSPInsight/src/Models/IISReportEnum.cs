/*
 * Numbers the IIS reports from 0 to 14 in the same order as UsageReportsEnum 24 to 38 and
 * AllReportsEnum 75 to 89.
 */
namespace Pelvera.SPInsight.Models
{
    public enum IISReportEnum
    {
        InactiveUsers = 0,
        ListHits = 1,
        ListHitsMonthly = 2,
        ListVisits = 3,
        PageHits = 4,
        PageHitsMonthly = 5,
        PageVisits = 6,
        SiteHitsSummary = 7,
        SiteHitsSummaryMonthly = 8,
        SiteUsageSummary = 9,
        SiteVisitors = 10,
        SiteVisitorsMonthly = 11,
        StaleDocuments = 12,
        StaleLists = 13,
        StaleSites = 14
    }
}
