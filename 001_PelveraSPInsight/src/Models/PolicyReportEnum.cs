/*
 * Numbers the policy reports from 0 to 7. Adding 105 gives the AllReportsEnum value, so
 * BlockedFileTypes 4 becomes 109.
 */
namespace Pelvera.SPInsight.Models
{
    public enum PolicyReportEnum
    {
        RegionalSettings = 0,
        ResourceThrottlingSettings = 1,
        SharePointDesignerSettingsSiteCollectionLevel = 2,
        SharePointDesignerSettingsWebApplicationLevel = 3,
        BlockedFileTypes = 4,
        SelfServiceSiteManagement = 5,
        SiteCollectionQuotasLocks = 6,
        WebApplicationUseConfirmationDeletion = 7
    }
}
