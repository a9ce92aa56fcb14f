/*
 * Numbers the web-application reports from 0 to 8 in an order of its own. SiteCollectionFeatures
 * is 8 here but 21 in AllReportsEnum.
 */
namespace Pelvera.SPInsight.Models
{
    public enum WebReportEnum
    {
        ContentDatabases = 0,
        ManagedMetaData = 1,
        PageVisits = 2,
        SiteCollectionSummary = 3,
        WebApplicationSummary = 4,
        AuthenticationProviders = 5,
        SiteCollectionAdministrators = 6,
        SandboxedSolutions = 7,
        SiteCollectionFeatures = 8
    }
}
