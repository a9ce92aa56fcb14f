/*
 * Holds the private export state of the partial class ExportForSchedule: an XlsxExporter
 * reference, two strings and an integer, with no methods declared alongside them. The long run of
 * using aliases ties each short report name to one specific namespace. C# checks an alias before
 * it looks at types brought in by namespace imports, so an unqualified name such as
 * ReportSitePermissions resolves to the DataModels type even if an imported ViewModels namespace
 * holds a type with the same name. Most aliases keep their target's name. Two do not:
 * ReportWebParts points to ReportConfigWebParts, and ReportSiteInventoryViewModel2007 points into
 * ViewModels.PolicyReports rather than DataModels. The UsageReports types have no aliases and come
 * only through the namespace imports for DataModels.UsageReports and ViewModels.UsageReports.
 */
using System.Drawing.Imaging;
using System.Linq.Expressions;
using Microsoft.SharePoint.Client;
using Pelvera.SPInsight.Core.Exporting;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.DataModels.UsageReports;
using Pelvera.SPInsight.Core.Models.ViewModels.AuditReports;
using Pelvera.SPInsight.Core.Models.ViewModels.PolicyReports;
using Pelvera.SPInsight.Core.Models.ViewModels.SecurityReports;
using Pelvera.SPInsight.Core.Models.ViewModels.UsageReports;
using Pelvera.SPInsight.Core.Models.ViewModels.ConfigurationReports;

using Pelvera.Windows.Application;
using ReportAuthenticationProviders = Pelvera.SPInsight.Core.Models.DataModels.SecurityReports.ReportAuthenticationProviders;
using ReportEffectivePermissionsOfListItems = Pelvera.SPInsight.Core.Models.DataModels.SecurityReports.ReportEffectivePermissionsOfListItems;
using ReportEffectivePermissionsOfLists = Pelvera.SPInsight.Core.Models.DataModels.SecurityReports.ReportEffectivePermissionsOfLists;
using ReportEffectivePermissionsOfSites = Pelvera.SPInsight.Core.Models.DataModels.SecurityReports.ReportEffectivePermissionsOfSites;
using ReportSameAsParentPermissions = Pelvera.SPInsight.Core.Models.DataModels.SecurityReports.ReportSameAsParentPermissions;
using ReportListFoldersSecurity = Pelvera.SPInsight.Core.Models.DataModels.SecurityReports.ReportListFoldersSecurity;
using ReportListItemSecurity = Pelvera.SPInsight.Core.Models.DataModels.SecurityReports.ReportListItemSecurity;
using ReportListItemsWithEmptyPermission = Pelvera.SPInsight.Core.Models.DataModels.SecurityReports.ReportListItemsWithEmptyPermission;
using ReportListItemsWithUniquePermissions = Pelvera.SPInsight.Core.Models.DataModels.SecurityReports.ReportListItemsWithUniquePermissions;
using ReportListPermissions = Pelvera.SPInsight.Core.Models.DataModels.SecurityReports.ReportListPermissions;
using ReportListsWithEmptyPermission = Pelvera.SPInsight.Core.Models.DataModels.SecurityReports.ReportListsWithEmptyPermission;
using ReportListsWithUniquePermissions = Pelvera.SPInsight.Core.Models.DataModels.SecurityReports.ReportListsWithUniquePermissions;
using ReportSiteCollectionAdministrators = Pelvera.SPInsight.Core.Models.DataModels.SecurityReports.ReportSiteCollectionAdministrators;
using ReportSiteGroupSettings = Pelvera.SPInsight.Core.Models.DataModels.SecurityReports.ReportSiteGroupSettings;
using ReportSitePermissionLevels = Pelvera.SPInsight.Core.Models.DataModels.SecurityReports.ReportSitePermissionLevels;
using ReportSitePermissions = Pelvera.SPInsight.Core.Models.DataModels.SecurityReports.ReportSitePermissions;
using ReportSiteSecurity = Pelvera.SPInsight.Core.Models.DataModels.SecurityReports.ReportSiteSecurity;
using ReportSitesWithEmptyPermission = Pelvera.SPInsight.Core.Models.DataModels.SecurityReports.ReportSitesWithEmptyPermission;
using ReportSitesWithUniquePermissions = Pelvera.SPInsight.Core.Models.DataModels.SecurityReports.ReportSitesWithUniquePermissions;

using Pelvera.SPInsight.Core.Models.DataModels.AuditReports;
using ReportAuditCheckedInItems = Pelvera.SPInsight.Core.Models.DataModels.AuditReports.ReportAuditCheckedInItems;
using ReportAuditCheckedOutItems = Pelvera.SPInsight.Core.Models.DataModels.AuditReports.ReportAuditCheckedOutItems;
using ReportAuditCopiedItems = Pelvera.SPInsight.Core.Models.DataModels.AuditReports.ReportAuditCopiedItems;
using ReportAuditCustomEvents = Pelvera.SPInsight.Core.Models.DataModels.AuditReports.ReportAuditCustomEvents;
using ReportAuditDeletedLists = Pelvera.SPInsight.Core.Models.DataModels.AuditReports.ReportAuditDeletedLists;
using ReportAuditDeletedSites = Pelvera.SPInsight.Core.Models.DataModels.AuditReports.ReportAuditDeletedSites;
using ReportAuditGroupMemberChanges = Pelvera.SPInsight.Core.Models.DataModels.AuditReports.ReportAuditGroupMemberChanges;
using ReportAuditItemActions = Pelvera.SPInsight.Core.Models.DataModels.AuditReports.ReportAuditItemActions;
using ReportAuditLogTrimming = Pelvera.SPInsight.Core.Models.DataModels.AuditReports.ReportAuditLogTrimming;
using ReportAuditPageVisits = Pelvera.SPInsight.Core.Models.DataModels.AuditReports.ReportAuditPageVisits;
using ReportAuditPermissionChanges = Pelvera.SPInsight.Core.Models.DataModels.AuditReports.ReportAuditPermissionChanges;
using ReportAuditPermissionLevelChanges = Pelvera.SPInsight.Core.Models.DataModels.AuditReports.ReportAuditPermissionLevelChanges;
using ReportAuditProfileChanged = Pelvera.SPInsight.Core.Models.DataModels.AuditReports.ReportAuditProfileChanged;
using ReportAuditRenamedItems = Pelvera.SPInsight.Core.Models.DataModels.AuditReports.ReportAuditRenamedItems;
using ReportAuditRestoredItems = Pelvera.SPInsight.Core.Models.DataModels.AuditReports.ReportAuditRestoredItems;
using ReportAuditSearch = Pelvera.SPInsight.Core.Models.DataModels.AuditReports.ReportAuditSearch;
using ReportAuditSettingsChanges = Pelvera.SPInsight.Core.Models.DataModels.AuditReports.ReportAuditSettingsChanges;
using ReportAuditVisitedItems = Pelvera.SPInsight.Core.Models.DataModels.AuditReports.ReportAuditVisitedItems;
using ReportCheckedOutDocumentsLibraryOnly = Pelvera.SPInsight.Core.Models.DataModels.AuditReports.ReportCheckedOutDocumentsLibraryOnly;
using ReportFarmFeatures = Pelvera.SPInsight.Core.Models.DataModels.AuditReports.ReportFarmFeatures;
using ReportLastDeletedItems = Pelvera.SPInsight.Core.Models.DataModels.AuditReports.ReportLastDeletedItems;
using ReportLastModifiedItems = Pelvera.SPInsight.Core.Models.DataModels.AuditReports.ReportLastModifiedItems;
using ReportNewlyAddedItems = Pelvera.SPInsight.Core.Models.DataModels.AuditReports.ReportNewlyAddedItems;
using ReportSandboxedSolutions = Pelvera.SPInsight.Core.Models.DataModels.AuditReports.ReportSandboxedSolutions;
using ReportSiteCollectionFeatures = Pelvera.SPInsight.Core.Models.DataModels.AuditReports.ReportSiteCollectionFeatures;
using ReportSiteFeatures = Pelvera.SPInsight.Core.Models.DataModels.AuditReports.ReportSiteFeatures;
using ReportWebApplicationFeatures = Pelvera.SPInsight.Core.Models.DataModels.AuditReports.ReportWebApplicationFeatures;
using ReportWebApplicationUserPermissions = Pelvera.SPInsight.Core.Models.DataModels.AuditReports.ReportWebApplicationUserPermissions;
using ReportWebPartPagesSecurity = Pelvera.SPInsight.Core.Models.DataModels.AuditReports.ReportWebPartPagesSecurity;
using ReportAlternateAccessMappings = Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports.ReportAlternateAccessMappings;
using ReportAlternateAccessMappingsExternalResource = Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports.ReportAlternateAccessMappingsExternalResource;
using ReportDataRetrievalSettings = Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports.ReportDataRetrievalSettings;
using ReportListGeneralSettings = Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports.ReportListGeneralSettings;
using ReportListTemplates = Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports.ReportListTemplates;
using ReportManagedPaths = Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports.ReportManagedPaths;
using ReportSiteCollectionWorkflowTemplates = Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports.ReportSiteCollectionWorkflowTemplates;
using ReportSiteColumns = Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports.ReportSiteColumns;
using ReportSiteContentTypes = Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports.ReportSiteContentTypes;
using ReportSiteSettings = Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports.ReportSiteSettings;
using ReportSiteTemplates = Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports.ReportSiteTemplates;
using ReportSiteWorkflows = Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports.ReportSiteWorkflows;
using ReportWebApplicationEmailSettings = Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports.ReportWebApplicationEmailSettings;
using ReportWebApplicationGeneralSettings = Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports.ReportWebApplicationGeneralSettings;
using ReportWebParts = Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports.ReportConfigWebParts;
using ReportBlockedFileTypes = Pelvera.SPInsight.Core.Models.DataModels.PolicyReports.ReportBlockedFileTypes;
using ReportRegionalSettings = Pelvera.SPInsight.Core.Models.DataModels.PolicyReports.ReportRegionalSettings;
using ReportResourceThrottlingSettings = Pelvera.SPInsight.Core.Models.DataModels.PolicyReports.ReportResourceThrottlingSettings;
using ReportSelfServiceSiteManagement = Pelvera.SPInsight.Core.Models.DataModels.PolicyReports.ReportSelfServiceSiteManagement;
using ReportSharePointDesignerSettingsSiteCollectionLevel = Pelvera.SPInsight.Core.Models.DataModels.PolicyReports.ReportSharePointDesignerSettingsSiteCollectionLevel;
using ReportSharePointDesignerSettingsWebApplicationLevel = Pelvera.SPInsight.Core.Models.DataModels.PolicyReports.ReportSharePointDesignerSettingsWebApplicationLevel;
using ReportSiteCollectionQuotasAndLocks = Pelvera.SPInsight.Core.Models.DataModels.PolicyReports.ReportSiteCollectionQuotasAndLocks;
using ReportWebApplicationUseConfirmationAndDeletion = Pelvera.SPInsight.Core.Models.DataModels.PolicyReports.ReportWebApplicationUseConfirmationAndDeletion;
using ReportSiteInventory = Pelvera.SPInsight.Core.Models.DataModels.MigrationPlanning.ReportSiteInventory;
using ReportListInventory = Pelvera.SPInsight.Core.Models.DataModels.MigrationPlanning.ReportListInventory;
using ReportSiteCollectionInventory = Pelvera.SPInsight.Core.Models.DataModels.MigrationPlanning.ReportSiteCollectionInventory;
using ReportListItemInventory = Pelvera.SPInsight.Core.Models.DataModels.MigrationPlanning.ReportListItemInventory;
using ReportUserActivities = Pelvera.SPInsight.Core.Models.DataModels.AuditReports.ReportUserActivities;
using ReportEffectivePermissionsOfUsers = Pelvera.SPInsight.Core.Models.DataModels.AuditReports.ReportEffectivePermissionsOfUsers;
using ReportSharePointObjectsUserPerm = Pelvera.SPInsight.Core.Models.DataModels.AuditReports.ReportSharePointObjectsUserPerm;
using ReportSiteInventoryViewModel2007 = Pelvera.SPInsight.Core.Models.ViewModels.PolicyReports.ReportSiteInventoryViewModel2007;

namespace Pelvera.SPInsight.Core.Models
{
    public partial class ExportForSchedule
    {
        /// <summary>
        /// This is an instance field with no initializer, so it stays null until some member of
        /// ExportForSchedule assigns an XlsxExporter to it. Code that reads it earlier gets null.
        /// Each ExportForSchedule object holds its own reference, so two instances never share an
        /// exporter through this field, but all members working on one instance see the same one.
        /// </summary>
        private XlsxExporter exporter;
        /// <summary>
        /// This string starts as null because it has no initializer. Any member of the class can
        /// set or read it, so its value at a given moment depends on which member last assigned it
        /// on this instance.
        /// </summary>
        private string excelName;
        /// <summary>
        /// This int defaults to 0 because it has no initializer. A freshly created instance
        /// therefore reads as 0 here, and that looks the same as a member explicitly storing zero.
        /// </summary>
        private int formatcol;
        /// <summary>
        /// This string defaults to null, like excelName, and is shared by every member of the same
        /// instance. Code that compares or concatenates it before any assignment works on null, not
        /// on an empty string.
        /// </summary>
        private string format;
    }
}
