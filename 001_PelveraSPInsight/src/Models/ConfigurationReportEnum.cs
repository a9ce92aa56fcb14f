/*
 * Numbers the configuration reports from 0 to 14. Adding 90 gives the AllReportsEnum value, so
 * ManagedPaths 5 becomes 95.
 */
namespace Pelvera.SPInsight.Models
{
    public enum ConfigurationReportEnum
    {
        AlternateAccessMappings  = 0,
        AlternateAccessMappingExternalResource = 1,
        DataRetrievalSettings = 2,
        ListGeneralSettings = 3,
        ListTemplates = 4,
        ManagedPaths =5,
        SiteCollectionWorkflow = 6,
        SiteColumns = 7,
        SiteContentTypes = 8,
        SiteSettings = 9,
        SiteTemplates = 10,
        SiteWorkflow = 11,
        WebAppEmail = 12,
        WebAppGeneral = 13,
        WebParts = 14
    }

}
