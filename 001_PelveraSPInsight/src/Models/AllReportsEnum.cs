/*
 * Defines AllReportsEnum, one numbering for every report, and TreeNodeType, the kinds of object a
 * tree node can stand for. AllReportsEnum lays the category enums end to end. Each block repeats
 * one category's names in that category's order, so a category value plus the block's start gives
 * the combined value. Only AuditReportsEnum starts at 0, so only its values carry over by a plain
 * cast.
 */
using System.Collections.Generic;

namespace Pelvera.SPInsight.Models
{
    /// <summary>
    /// Values are explicit and run from 0 to 121 with no gaps or repeats. DateRangeReportEnum,
    /// ListReportEnum, SiteReportEnum and WebReportEnum reuse these names in other orders, so their
    /// values must be mapped by name. For example, DateRangeReportEnum.InactiveUsers is 0, and a
    /// cast to this enum gives AuditCheckedIn rather than InactiveUsers (75).
    /// </summary>
    public enum  AllReportsEnum
    {
        /// <summary>
        /// Audit block, 0 to 28: same names and values as AuditReportsEnum. For example,
        /// SandboxedSolutions is 28 in both.
        /// </summary>
        AuditCheckedIn = 0,
        AuditCheckedOut = 1,
        AuditCopiedItems = 2,
        AuditItemActions = 3,
        AuditRenamedItems = 4,
        AuditRestoredItems = 5,
        AuditVisitedItems =6,
        CheckedOutDocuments = 7,
        LastDeletedItems =8,
        LastModifiedItems = 9,
        NewlyAddedItems = 10,
        AuditPermission = 11,
        AuditPermissionLevel = 12,
        AuditGroupMember = 13,
        AuditProfile = 14,
        AuditSettings = 15,
        WebApplicationUser = 16,
        WebPartPages =17,
        FarmFeatures = 18,
        SiteFeatures =19,
        WebApplicationFeatures =20,
        SiteCollectionFeatures =21,
        AuditCustomEvents = 22,
        AuditDeletedLists = 23,
        AuditDeletedSites = 24,
        AuditLogTrimming = 25,
        AuditPageVisits = 26,
        AuditSearch = 27,
        SandboxedSolutions =28,
        /// <summary>
        /// Security block, 29 to 50: a SecurityReportsEnum value plus 29. For example, SiteSecurity
        /// 21 + 29 = 50.
        /// </summary>
        AuthenticationProviders = 29,
        DisabledUsers = 30,
        DeletedUsers = 31,
        EffectivePermissionListItem= 32,
        EffectivePermissionList =33 ,
        EffectivePermissionSite =34 ,
        EmptyPermissionListItem =35 ,
        EmptyPermissionList = 36,
        EmptyPermissionSite = 37,
        UniquePermissionListItem = 38,
        UniquePermissionList = 39,
        UniquePermissionSite = 40,
        LimitedAccessPermissions = 41,
        ListFolderSecurity =42 ,
        ListItemSecurity=43,
        ListPermissions=44,
        InheritanceBroken = 45,
        SiteCollectionAdministrators = 46,
        SiteGroupSettings = 47,
        SitePermissionLevels = 48,
        SitePermissions = 49,
        SiteSecurity =50,
        /// <summary>
        /// Usage block, 51 to 89: a UsageReportsEnum value plus 51. For example, StaleSites 38 + 51
        /// = 89.
        /// </summary>
        ContentAlerts = 51,
        ContentDatabases = 52,
        ContentTypeUtilization = 53,
        FileTypes = 54,
        InvitedUsers = 55,
        ListActivity = 56,
        ListColumns = 57,
        ListItemMetadata = 58,
        ListItemSummary = 59,
        ListSummary = 60,
        ListViews = 61,
        ListWorkFlowSettings = 62,
        ListWorkFlowStatus = 63,
        ManagedMetaData = 64,
        PublishingPages = 65,
        RecycleBin = 66,
        SiteActivity = 67,
        SiteCollectionSummary = 68,
        SiteSummary = 69,
        TaxonomyTerms = 70,
        VersionHistory = 71,
        WebApplicationSummary = 72,
        WebPages = 73,
        WebPartsUtilization = 74,
        /// <summary>
        /// InactiveUsers through StaleSites (75 to 89) also follow the order of IISReportEnum, so
        /// an IISReportEnum value plus 75 lands here.
        /// </summary>
        InactiveUsers = 75,
        ListHits = 76,
        ListHitsMonthly = 77,
        ListVisits = 78,
        PageHits = 79,
        PageHitsMonthly = 80,
        PageVisits = 81,
        SiteHitsSummary = 82,
        SiteHitsSummaryMonthly = 83,
        SiteUsageSummary = 84,
        SiteVisitors = 85,
        SiteVisitorsMonthly = 86,
        StaleDocuments = 87,
        StaleLists = 88,
        StaleSites = 89,
        /// <summary>
        /// Configuration block, 90 to 104: a ConfigurationReportEnum value plus 90. For example,
        /// WebParts 14 + 90 = 104.
        /// </summary>
        AlternateAccessMappings = 90,
        AlternateAccessMappingExternalResource = 91,
        DataRetrievalSettings = 92,
        ListGeneralSettings = 93,
        ListTemplates = 94,
        ManagedPaths = 95,
        SiteCollectionWorkflow = 96,
        SiteColumns = 97,
        SiteContentTypes = 98,
        SiteSettings = 99,
        SiteTemplates = 100,
        SiteWorkflow = 101,
        WebAppEmail = 102,
        WebAppGeneral = 103,
        WebParts = 104,
        /// <summary>
        /// Policy block, 105 to 112: a PolicyReportEnum value plus 105.
        /// </summary>
        RegionalSettings = 105,
        ResourceThrottlingSettings = 106,
        SharePointDesignerSettingsSiteCollectionLevel = 107,
        SharePointDesignerSettingsWebApplicationLevel = 108,
        BlockedFileTypes = 109,
        SelfServiceSiteManagement = 110,
        SiteCollectionQuotasLocks = 111,
        WebApplicationUseConfirmationDeletion = 112,
        /// <summary>
        /// Inventory block, 113 to 116: an InventoryReportEnum value plus 113.
        /// </summary>
        ListInventory = 113,
        ListItemInventory = 114,
        SiteCollectionInventory = 115,
        SiteInventory = 116,
        /// <summary>
        /// Values 117 to 121 match no member of the category enums.
        /// </summary>
        InaccessibleObjects = 117,
        SEOProperties = 118,
        SearchApplicationCrawledProperties = 119,
        SearchApplicationManagedProperties = 120,
        UserVisits = 121,
    }

    /// <summary>
    /// Explicit values run from 0 to 44 with no gaps, so kinds appended at the end leave every
    /// stored number unchanged. Names are used as written, including EventReciever.
    /// </summary>
    public enum TreeNodeType
    {
        Farm = 0,
        FeatureDefinition = 1,
        Server = 2,
        Service = 3,
        FarmSolution = 4,
        WebApplication = 5,
        ContentDatabase = 6,
        WebApplicationFeature = 7,
        SiteCollectionWebTemplate = 8,
        SiteCollection = 9,
        Site = 10,
        SubSite = 11,
        SiteFeature = 12,
        SiteColumn = 13,
        Group = 14,
        SiteContentType = 15,
        List = 16,
        SiteCollectionListTemplate = 17,
        ListContentType = 18,
        ListColumn = 19,
        EventReciever = 20,
        ListForm = 21,
        UserCustomAction = 22,
        WorkflowAssociation=23,
        ListView = 24,
        SiteCollectionSolution = 25,
        WebPart = 26,
        SiteColumnsInEachSiteCollection = 27,
        WebPartsInAllSite = 28,
        ListColumnsInAllSite = 29,
        ListTemplates = 30,
        SiteTemplates = 31,
        AllLists = 32,
        AllSites = 33,
        SitePermissions = 34,
        WorkflowsConfigured = 35,
        SitePages = 36,
        SiteContentTypeReport = 37,
        ListPermission = 38,
        ListContentWithMetaData = 39,
        Fields = 40,
        User = 41,
        Member = 42,
        ListWebPart = 43,
        SitePermissionLevel = 44
    }

}
