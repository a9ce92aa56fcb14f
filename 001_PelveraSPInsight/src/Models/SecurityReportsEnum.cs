/*
 * Numbers the security reports from 0 to 21 in the same order as AllReportsEnum 29 to 50. Adding
 * 29 converts a value, so ListPermissions 15 becomes 44. Values are explicit and contiguous.
 */
namespace Pelvera.SPInsight.Models
{
    public enum SecurityReportsEnum
    {
        AuthenticationProviders = 0,
        DisabledUsers = 1,
        DeletedUsers = 2,
        EffectivePermissionListItem = 3,
        EffectivePermissionList = 4,
        EffectivePermissionSite = 5,
        EmptyPermissionListItem = 6,
        EmptyPermissionList = 7,
        EmptyPermissionSite = 8,
        UniquePermissionListItem = 9,
        UniquePermissionList = 10,
        UniquePermissionSite = 11,
        LimitedAccessPermissions = 12,
        ListFolderSecurity = 13,
        ListItemSecurity = 14,
        ListPermissions = 15,
        InheritanceBroken = 16,
        SiteCollectionAdministrators = 17,
        SiteGroupSettings = 18,
        SitePermissionLevels = 19,
        SitePermissions = 20,
        SiteSecurity = 21
    }
}
