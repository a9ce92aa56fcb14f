/*
 * Maps a SharePoint inventory, reporting, comparison and provisioning data store onto a database
 * through Entity Framework 6 Code First. Each DbSet property exposes one entity type to queries
 * and inserts. OnModelCreating adds the table-naming rule and the parent-child relationships, most
 * of them with cascading deletes down from farm, web application, site collection, web, workflow
 * and list rows. Both constructors register a migrations initializer, so the schema is brought to
 * the latest migration when the context is first initialized. A static field remembers the last
 * database name given to the string constructor, so later parameterless instances connect to that
 * same database.
 */
using System.Data.Entity;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Models.DataModels.AuditReports;
using Pelvera.SPInsight.Core.Models.DataModels.SecurityReports;
using Pelvera.SPInsight.Core.Models.DataModels.UsageReports;
using Pelvera.SPInsight.Core.Compare;
using Pelvera.SPInsight.Core.Models.DataModels.PolicyReports;
using Pelvera.SPInsight.Core.Models.DataModels.Charts;
using Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports;
using Pelvera.SPInsight.Core.Models.DataModels.MigrationPlanning;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    /// <summary>
    /// Every instance shares its connection choice and its initializer, because both are held at
    /// type level: the static field here and EF's per-type initializer registration. Constructing
    /// one context can therefore change how later ones connect and initialize.
    /// </summary>
    public class SharePointContext : DbContext
    {
        /// <summary>
        /// Holds the name or connection string last passed to the string constructor. It starts
        /// null and nothing here clears it. Being static, it is shared by every instance and thread
        /// in the application domain, so the last value written is the one used.
        /// </summary>
        private static string dbConnection;

        #region Constructor

        /// <summary>
        /// The base call reads the static field before any body runs. Until a
        /// SharePointContext(string) has been constructed, the literal "DefaultConection" is handed
        /// to DbContext as its name-or-connection-string. After new SharePointContext("X"), this
        /// constructor also opens "X".
        /// </summary>
        public SharePointContext() : base(dbConnection ?? "DefaultConection")
        {
            // SetInitializer replaces the initializer registered for this context type on every
            // construction. EF runs the registered initializer when a context is first
            // initialized, not on each construction. This one applies pending migrations from the
            // Migrations Configuration class instead of dropping or recreating the database.
            Database.SetInitializer<SharePointContext>(new MigrateDatabaseToLatestVersion<SharePointContext, Pelvera.SPInsight.Core.Migrations.Configuration>());
        }

        /// <summary>
        /// Connects to the given name or connection string directly, because the base call uses the
        /// argument rather than the static field. It then records the argument so that the
        /// parameterless constructor follows it.
        /// </summary>
        public SharePointContext(string dbName) : base(dbName)
        {
            // This assignment runs after the base constructor has already used dbName, so it only
            // affects instances created later, not this one.
            dbConnection = dbName;
            // Registers the same migrations initializer as the parameterless constructor.
            // Whichever constructor builds the first context, the database it opens is migrated in
            // the same way.
            Database.SetInitializer<SharePointContext>(new MigrateDatabaseToLatestVersion<SharePointContext, Pelvera.SPInsight.Core.Migrations.Configuration>());
        }
        #endregion

        #region Entities
        /// <summary>
        /// EF6 derives each table from the entity class, not from the DbSet property. Property
        /// names below such as staleDoc or SSites therefore only matter to code that queries them.
        /// Renaming an entity class changes the model, and the migrations have to follow it.
        /// </summary>
        public DbSet<Job> Jobs { get; set; }
        public DbSet<Favourites> Favourites { get; set; }
        public DbSet<Farm> Farms { get; set; }
        public DbSet<FeatureDefinition> FeatureDefinitions { get; set; }
        public DbSet<Server> Servers { get; set; }
        public DbSet<Service> Services { get; set; }
        public DbSet<FarmSolution> FarmSolutions { get; set; }
        public DbSet<WebApplication> WebApplications { get; set; }
        public DbSet<WebApplicationFeature> WebApplicationFeatures { get; set; }
        public DbSet<ContentDatabase> ContentDatabases { get; set; }
        public DbSet<SitePage> SitePages { get; set; }
        public DbSet<ListTemplate> ListTemplates { get; set; }
        public DbSet<SiteCollection> SiteCollections { get; set; }
        public DbSet<WebTemplate> WebTemplates { get; set; }
        public DbSet<SiteCollectionSolution> SiteCollectionSolutions { get; set; }
        public DbSet<Web> Webs { get; set; }
        public DbSet<SiteColumn> SiteColumns { get; set; }
        public DbSet<Group> Groups { get; set; }
        public DbSet<SiteContentType> SiteContentTypes { get; set; }
        public DbSet<SiteContentTypeReport> SiteContentTypeReport { get; set; }
        public DbSet<SiteFeature> SiteFeatures { get; set; }
        public DbSet<Workflow> Workflows { get; set; }
        public DbSet<WorkflowTask> WorkflowTasks { get; set; }
        public DbSet<WebPart> WebParts { get; set; }
        public DbSet<SitePermission> SitePermissions { get; set; }
        public DbSet<User> Users { get; set; }
        public DbSet<AllListTemplate> AllListTemplates { get; set; }
        public DbSet<AllSiteTemplate> AllSiteTemplates { get; set; }
        public DbSet<WebPermissionLevel> WebPermissionLevels { get; set; }
        public DbSet<List> Lists { get; set; }
        public DbSet<ListPermission> ListPermissions { get; set; }
        public DbSet<ListWebPart> ListWebParts { get; set; }
        public DbSet<ListColumn> ListColumns { get; set; }
        public DbSet<ListContentType> ListContentTypes { get; set; }
        public DbSet<ListForm> ListForms { get; set; }
        public DbSet<ListView> ListViews { get; set; }
        public DbSet<WorkflowAssociation> WorkflowAssociations { get; set; }
        public DbSet<UserCustomAction> UserCustomActions { get; set; }
        public DbSet<EventReceiver> EventReceivers { get; set; }
        /// <summary>
        /// The property name and the type name differ here; the table follows the type
        /// ListContentMetaData. OnModelCreating ties each of these rows to its List through the
        /// lists navigation, with cascading delete.
        /// </summary>
        public DbSet<ListContentMetaData> ListItemMetaDatas { get; set; }
        public DbSet<ListPermissionLevel> ListPermissionLevels { get; set; }
        public DbSet<UrlFavourites> UrlFavourites { get; set; }
        /// <summary>
        /// The namespace is written out so this set is bound to the Compare namespace's SiteDetails
        /// type, whatever other SiteDetails a using directive might bring into scope.
        /// </summary>
        public DbSet<Pelvera.SPInsight.Core.Compare.SiteDetails> SiteDetails { get; set; }
        /// <summary>
        /// Several sets from here on use short or lower-case property names, such as staleDoc,
        /// SSites, SLists and lSizeSite. Callers must use these exact names, but the tables still
        /// follow the entity class names.
        /// </summary>
        public DbSet<StaleDocuments> staleDoc { get; set; }
        public DbSet<StaleSites> SSites { get; set; }
        public DbSet<StaleLists> SLists { get; set; }
        public DbSet<ReportDetails> ReportDetails { get; set; }
        public DbSet<ListWorkflowStatus> workflowStatus { get; set; }
        public DbSet<LargeSizeSite> lSizeSite { get; set; }
        public DbSet<LargeStorageLists> lStoreageLists { get; set; }
        public DbSet<DocumentVersions> docVersion { get; set; }
        public DbSet<ErrorActivityLog> ErrorActivityLog { get; set; }
        /// <summary>
        /// No relationships are configured for the chart sets in OnModelCreating, so they get no
        /// cascading deletes from farms, webs or lists here. Any link they have comes from
        /// conventions or attributes on their entity classes.
        /// </summary>
        public DbSet<LineChartData> LineChartDatas { get; set; }
        public DbSet<TopUsersAndSites> TopUsersAndSites { get; set; }
        public DbSet<PieChartData> pieChartDatas { get; set; }
        public DbSet<PieChartDataForQuota> pieChartDataForQuota { get; set; }
        public DbSet<SiteCollectionDetailsForTableData> siteCollectionDetailsForTableDatas { get; set; }

        //Policy    
        public DbSet<ReportBlockedFileTypes> ReportBlockedFileTypes { get; set; }
        /// <summary>
        /// The policy, usage, security, audit, migration-planning and configuration report sets
        /// each hold one report type's rows. Apart from ReportContentDatabases, none of them is
        /// configured in OnModelCreating, so their keys and links come only from conventions and
        /// attributes on the classes.
        /// </summary>
        public DbSet<ReportRegionalSettings> ReportRegionalSettings { get; set; }
        public DbSet<ReportResourceThrottlingSettings> ReportResourceThrottlingSettings { get; set; }
        public DbSet<ReportSelfServiceSiteManagement> ReportSelfServiceSiteManagements { get; set; }
        public DbSet<ReportSharePointDesignerSettingsSiteCollectionLevel> ReportSharePointDesignerSettingsSiteCollectionLevels { get; set; }
        public DbSet<ReportSharePointDesignerSettingsWebApplicationLevel> ReportSharePointDesignerSettingsWebApplicationLevels { get; set; }
        public DbSet<ReportSiteCollectionQuotasAndLocks> ReportSiteCollectionQuotasAndLocks { get; set; }
        public DbSet<ReportWebApplicationUseConfirmationAndDeletion> ReportWebApplicationUseConfirmationAndDeletions { get; set; }

        //Usages
        public DbSet<ReportContentAlerts> ReportContentAlerts { get; set; }
        /// <summary>
        /// ReportContentDatabases is the one report set given an explicit relationship. Each row
        /// can point at a Job through the ReportInfo_JobId column mapped in OnModelCreating. That
        /// column is nullable because the relationship is optional.
        /// </summary>
        public DbSet<ReportContentDatabases> ReportContentDatabases { get; set; }
        public DbSet<ReportContentTypeUtilization> ReportContentTypeUtilizations { get; set; }
        public DbSet<ReportSiteContentDetails> ReportSiteContentDetails { get; set; }
        public DbSet<ReportFileTypes> ReportFileTypes { get; set; }
        public DbSet<ReportInactiveUsers> ReportInactiveUsers { get; set; }
        public DbSet<ReportInvitedUsersFeatureStatus> ReportInvitedUsersFeatureStatus { get; set; }
        public DbSet<ReportListActivity> ReportListActivitys { get; set; }
        public DbSet<ReportListColumns> ReportListColumns { get; set; }
        public DbSet<ReportListHits> ReportListHits { get; set; }
        public DbSet<ReportListItemSummary> ReportListItemSummarys { get; set; }
        public DbSet<ReportListSummary> ReportListSummarys { get; set; }
        public DbSet<ReportListViews> ReportListViews { get; set; }
        public DbSet<ReportListVisits> ReportListVisits { get; set; }
        public DbSet<ReportListWorkflowSettings> ReportListWorkflowSettings { get; set; }
        public DbSet<ReportListWorkflowStatus> ReportListWorkflowStatus { get; set; }
        public DbSet<ReportManagedMetadataCollection> ReportManagedMetadataCollections { get; set; }
        public DbSet<ReportPageHits> ReportPageHits { get; set; }
        public DbSet<ReportPageVisits> ReportPageVisits { get; set; }
        public DbSet<ReportPublishingPagesAndLayouts> ReportPublishingPagesAndLayouts { get; set; }
        public DbSet<ReportRecycleBinSummary> ReportRecycleBinSummarys { get; set; }
        public DbSet<ReportSiteActivity> ReportSiteActivitys { get; set; }
        public DbSet<ReportSiteCollectionSummary> ReportSiteCollectionSummarys { get; set; }
        public DbSet<ReportSiteHitsSummary> ReportSiteHitsSummarys { get; set; }
        public DbSet<ReportSiteSummary> ReportSiteSummarys { get; set; }
        public DbSet<ReportSiteUsageSummary> ReportSiteUsageSummarys { get; set; }
        public DbSet<ReportSiteVisitors> ReportSiteVisitors { get; set; }
        public DbSet<ReportStaleDocuments> ReportStaleDocuments { get; set; }
        public DbSet<ReportStaleLists> ReportStaleLists { get; set; }
        public DbSet<ReportStaleSites> ReportStaleSites { get; set; }
        public DbSet<ReportTaxonomyTermsUtilization> ReportTaxonomyTermsUtilizations { get; set; }
        public DbSet<ReportTaxonomyTermsDetails> ReportTaxonomyTermsDetails { get; set; }
        public DbSet<ReportVersionHistory> ReportVersionHistorys { get; set; }
        public DbSet<ReportWebApplicationSummary> ReportWebApplicationSummarys { get; set; }
        public DbSet<ReportWebPages> ReportWebPages { get; set; }
        public DbSet<ReportWebPartsUtilization> ReportWebPartsUtilizations { get; set; }
        public DbSet<ReportWebParts> ReportWebParts { get; set; }

        //Security
        public DbSet<ReportAuthenticationProviders> ReportAuthenticationProviders { get; set; }
        public DbSet<ReportDisabledUsersInAD> ReportDisabledUsersInADs { get; set; }
        public DbSet<ReportDisabledSiteDetails> ReportDisabledSiteDetails { get; set; }
        public DbSet<ReportDeletedUsersInAD> ReportDeletedUsersInADs { get; set; }
        public DbSet<ReportDeletedSiteDetails> ReportDeletedSiteDetails { get; set; }
        public DbSet<ReportEffectivePermissionsOfListItems> ReportEffectivePermissionsOfListItems { get; set; }
        public DbSet<ReportEffectivePermissionsOfLists> ReportEffectivePermissionsOfLists { get; set; }
        public DbSet<ReportEffectivePermissionsOfSites> ReportEffectivePermissionsOfSites { get; set; }
        public DbSet<ReportListItemsWithEmptyPermission> ReportListItemsWithEmptyPermissions { get; set; }
        public DbSet<ReportListItemsWithUniquePermissions> ReportListItemsWithUniquePermissions { get; set; }
        public DbSet<ReportListsWithEmptyPermission> ReportListsWithEmptyPermissions { get; set; }
        public DbSet<ReportSitesWithEmptyPermission> ReportSitesWithEmptyPermissions { get; set; }
        public DbSet<ReportLimitedAccessPermissions> ReportLimitedAccessPermissions { get; set; }
        public DbSet<ReportLimitedSiteDetails> ReportLimitedSiteDetails { get; set; }
        public DbSet<ReportListFoldersSecurity> ReportListFoldersSecuritys { get; set; }
        public DbSet<ReportListItemSecurity> ReportListItemSecuritys { get; set; }
        public DbSet<ReportListPermissions> ReportListPermissions { get; set; }
        public DbSet<ReportListsWithUniquePermissions> ReportListsWithUniquePermissions { get; set; }
        public DbSet<ReportSameAsParentPermissions> ReportSameAsParentPermissions { get; set; }
        public DbSet<ReportSiteCollectionAdministrators> ReportSiteCollectionAdministrators { get; set; }
        public DbSet<ReportSiteGroupSettings> ReportSiteGroupSettings { get; set; }
        public DbSet<ReportSitePermissionLevels> ReportSitePermissionLevels { get; set; }
        public DbSet<ReportSitePermissions> ReportSitePermissions { get; set; }
        public DbSet<ReportSiteSecurity> ReportSiteSecuritys { get; set; }
        public DbSet<ReportSitesWithUniquePermissions> ReportSitesWithUniquePermissions { get; set; }

        //Audit
        public DbSet<ReportAuditCheckedInItems> ReportAuditCheckedInItems { get; set; }
        public DbSet<ReportAuditCheckedOutItems> ReportAuditCheckedOutItems { get; set; }
        public DbSet<ReportAuditCopiedItems> ReportAuditCopiedItems { get; set; }
        public DbSet<ReportAuditCustomEvents> ReportAuditCustomEvents { get; set; }
        public DbSet<ReportAuditDeletedLists> ReportAuditDeletedLists { get; set; }
        public DbSet<ReportAuditDeletedSites> ReportAuditDeletedSites { get; set; }
        public DbSet<ReportAuditGroupMemberChanges> ReportAuditGroupMemberChanges { get; set; }
        public DbSet<ReportAuditItemActions> ReportAuditItemActions { get; set; }
        public DbSet<ReportAuditLogTrimming> ReportAuditLogTrimmings { get; set; }
        public DbSet<ReportAuditPageVisits> ReportAuditPageVisits { get; set; }
        public DbSet<ReportAuditPermissionChanges> ReportAuditPermissionChanges { get; set; }
        public DbSet<ReportAuditPermissionLevelChanges> ReportAuditPermissionLevelChanges { get; set; }
        public DbSet<ReportAuditProfileChanged> ReportAuditProfileChangeds { get; set; }
        public DbSet<ReportAuditRenamedItems> ReportAuditRenamedItems { get; set; }
        public DbSet<ReportAuditRestoredItems> ReportAuditRestoredItems { get; set; }
        public DbSet<ReportAuditSearch> ReportAuditSearchs { get; set; }
        public DbSet<ReportAuditSettingsChanges> ReportAuditSettingsChanges { get; set; }
        public DbSet<ReportAuditVisitedItems> ReportAuditVisitedItems { get; set; }
        public DbSet<ReportCheckedOutDocumentsLibraryOnly> ReportCheckedOutDocumentsLibraryOnlys { get; set; }
        public DbSet<ReportFarmFeatures> ReportFarmFeaturess { get; set; }
        public DbSet<ReportLastDeletedItems> ReportLastDeletedItems { get; set; }
        public DbSet<ReportLastModifiedItems> ReportLastModifiedItems { get; set; }
        public DbSet<ReportNewlyAddedItems> ReportNewlyAddedItems { get; set; }
        public DbSet<ReportSandboxedSolutions> ReportSandboxedSolutions { get; set; }
        public DbSet<ReportSiteCollectionFeatures> ReportSiteCollectionFeatures { get; set; }
        public DbSet<ReportSiteFeatures> ReportSiteFeatures { get; set; }
        public DbSet<ReportWebApplicationFeatures> ReportWebApplicationFeatures { get; set; }
        public DbSet<ReportWebApplicationUserPermissions> ReportWebApplicationUserPermissions { get; set; }
        public DbSet<ReportWebPartPagesSecurity> ReportWebPartPagesSecuritys { get; set; }
        public DbSet<ReportUserActivities> ReportUserActivities { get; set; }
        public DbSet<ReportSharePointObjectsUserPerm> ReportSharePointObjectsUserPerm { get; set; }
        public DbSet<ReportEffectivePermissionsOfUsers> ReportEffectivePermissionsOfUsers { get; set; }

        //Migration Planning
		public DbSet<ReportSiteInventory> ReportSiteInventories { get; set; }
        /// <summary>
        /// The inventory sets cover the site, site collection, list and list item levels. No
        /// relationships between them are configured here, so this model does not delete rows at
        /// one level along with rows at another.
        /// </summary>
        public DbSet<ReportSiteCollectionInventory> ReportSiteCollectionInventories { get; set; }
        public DbSet<ReportListInventory> ReportListInventories { get; set; }
        public DbSet<ReportListItemInventory> ReportListItemInventories { get; set; }

        //Configuration Reports
        public DbSet<ReportAlternateAccessMappings> ReportAlternateAccessMappings { get; set; }
        public DbSet<ReportAlternateAccessMappingsExternalResource> ReportAlternateAccessMappingsExternalResource { get; set; }
        public DbSet<ReportDataRetrievalSettings> ReportDataRetrievalSettings { get; set; }
        public DbSet<ReportListGeneralSettings> ReportListGeneralSettings { get; set; }
        public DbSet<ReportListTemplates> ReportListTemplates { get; set; }
        public DbSet<ReportManagedPaths> ReportManagedPaths { get; set; }
        public DbSet<ReportSiteCollectionWorkflowTemplates> ReportSiteCollectionWorkflowTemplates { get; set; }
        public DbSet<ReportSiteColumns> ReportSiteColumns { get; set; }
        public DbSet<ReportSiteContentTypes> ReportSiteContentTypes { get; set; }
        public DbSet<ReportSiteSettings> ReportSiteSettings { get; set; }
        public DbSet<ReportSiteTemplates> ReportSiteTemplates { get; set; }
        public DbSet<ReportSiteWorkflows> ReportSiteWorkflows { get; set; }
        public DbSet<ReportWebApplicationEmailSettings> ReportWebApplicationEmailSettings { get; set; }
        public DbSet<ReportWebApplicationGeneralSettings> ReportWebApplicationGeneralSettings { get; set; }
        public DbSet<ReportConfigWebParts> ReportConfigWebParts { get; set; }
        public DbSet<ReportSearchApplicationCrawledProperties> ReportSearchApplicationCrawledProperties { get; set; }
        public DbSet<ReportSearchApplicationManagedProperties> ReportSearchApplicationManagedProperties { get; set; }
        public DbSet<ReportSEOProperties> ReportSEOProperties { get; set; }

        //Entities for Agent
        public DbSet<ReportUsageHitsTables> ReportUsageTable { get; set; }
        public DbSet<WebInstanceID> ReportInstanceID { get; set; }
        public DbSet<ReportIISLogEntries> ReportIISLogData { get; set; }        
        
        //Entities for Compare
        public DbSet<CompareSourceSite> SourceSites { get; set; }
        /// <summary>
        /// The compare sets come in source/target pairs, one pair per kind of SharePoint object.
        /// Each side has its own entity type and therefore its own table, so source and target rows
        /// never share storage.
        /// </summary>
        public DbSet<CompareTargetSite> TargetSites { get; set; }
        public DbSet<CompareSourceSiteCollection> SourceSiteCollection { get; set; }
        public DbSet<CompareTargetSiteCollection> TargetSiteCollection { get; set; }
        public DbSet<CompareSourceSiteFeature> SourceSiteFeatures { get; set; }
        public DbSet<CompareTargetSiteFeature> TargetSiteFeatures { get; set; }
        public DbSet<CompareSourceSiteColumn> SourceSiteColumns { get; set; }
        public DbSet<CompareTargetSiteColumn> TargetSiteColumns { get; set; }
        public DbSet<CompareSourceGroup> SourceSiteGroups { get; set; }
        public DbSet<CompareTargetGroup> TargetSiteGroups { get; set; }
        public DbSet<CompareSourceSiteContentType> SourceSiteContentTypes { get; set; }
        public DbSet<CompareTargetSiteContentType> TargetSiteContentTypes { get; set; }
        public DbSet<CompareSourceUser> SourceSiteUsers { get; set; }
        public DbSet<CompareTargetUser> TargetSiteUsers { get; set; }
        public DbSet<CompareSourceSiteTemplate> SourceSiteTemplates { get; set; }
        public DbSet<CompareTargetSiteTemplate> TargetSiteTemplates { get; set; }
        public DbSet<CompareSourceListTemplate> SourceSiteListTemplates { get; set; }
        public DbSet<CompareTargetListTemplate> TargetSiteListTemplates { get; set; }
        public DbSet<CompareSourceSitePermission> SourceSitePermissions { get; set; }
        public DbSet<CompareTargetSitePermission> TargetSitePermissions { get; set; }
        public DbSet<CompareSourceWebPart> SourceSiteWebParts { get; set; }
        public DbSet<CompareTargetWebPart> TargetSiteWebParts { get; set; }
        public DbSet<CompareSourceSitePage> SourceSitePages { get; set; }
        public DbSet<CompareTargetSitePage> TargetSitePages { get; set; }
        public DbSet<CompareSourceSiteWorkflow> SourceSiteWorkflows { get; set; }
        public DbSet<CompareTargetSiteWorkflow> TargetSiteWorkflows { get; set; }
        public DbSet<CompareSourcePermissionLevel> SourceSitePermissionLevels { get; set; }
        public DbSet<CompareTargetPermissionLevel> TargetSitePermissionLevels { get; set; }
        public DbSet<CompareSourceList> SourceLists { get; set; }
        public DbSet<CompareTargetList> TargetLists { get; set; }
        public DbSet<CompareSourceListContentType> SourceListContentTypes { get; set; }
        public DbSet<CompareTargetListContentType> TargetListContentTypes { get; set; }
        public DbSet<CompareSourceListEventReciever> SourceListEventRecievers { get; set; }
        public DbSet<CompareTargetListEventReciever> TargetListEventRecievers { get; set; }
        public DbSet<CompareSourceListColumn> SourceListColumns { get; set; }
        public DbSet<CompareTargetListColumn> TargetListColumns { get; set; }
        public DbSet<CompareSourceListForm> SourceListForms { get; set; }
        public DbSet<CompareTargetListForm> TargetListForms { get; set; }
        public DbSet<CompareSourceUserCustomAction> SourceListUserCustomActions { get; set; }
        public DbSet<CompareTargetUserCustomAction> TargetListUserCustomActions { get; set; }
        public DbSet<CompareSourceListView> SourceListViews { get; set; }
        public DbSet<CompareTargetListView> TargetListViews { get; set; }
        public DbSet<CompareSourceWorkflowAssociation> SourceListWorkflowAssociations { get; set; }
        public DbSet<CompareTargetWorkflowAssociation> TargetListWorkflowAssociations { get; set; }
        public DbSet<CompareSourceListPermission> SourceListPermissions { get; set; }
        public DbSet<CompareTargetListPermission> TargetListPermissions { get; set; }
        /// <summary>
        /// The two types in this pair are spelled differently, CompareSourceListCotentMetadata and
        /// CompareTargetListContentMetadata. Each side must be looked up by its own type name.
        /// </summary>
        public DbSet<CompareSourceListCotentMetadata> SourceListContentMetadatas { get; set; }
        public DbSet<CompareTargetListContentMetadata> TargetListContentMetadatas { get; set; }
        public DbSet<CompareSourceListWebPart> SourceListWebParts { get; set; }
        public DbSet<CompareTargetListWebPart> TargetListWebParts { get; set; }

        //Entities for Provision
        public DbSet<ProvisionFarm> ProvisionFarms { get; set; }
        public DbSet<ProvisionAgent> ProvisionAgents { get; set; }
        public DbSet<ProvisionSiteCollection> ProvisionSiteCollections { get; set; }
        public DbSet<ProvisionWebApplication> ProvisionWebApplications { get; set; }

        public DbSet<NotificationCenter> NotificationCenters { get; set; }
        #endregion

        #region OnModelCreating
        /// <summary>
        /// Creating entity framework related mappings
        /// </summary>
        protected override void OnModelCreating(System.Data.Entity.DbModelBuilder modelBuilder)
        {
            // Removing this convention makes each table take the entity class name unchanged; for
            // example, Farm maps to table Farm rather than Farms. Putting the convention back
            // would change every table name in the model, and the migrations would then have to
            // follow.
            modelBuilder.Conventions.Remove<System.Data.Entity.ModelConfiguration.Conventions.PluralizingTableNameConvention>();
            // Each HasRequired/WithMany pair below makes the parent navigation required, so the
            // foreign key column is non-nullable. WillCascadeOnDelete(true) makes the database
            // delete the children with the parent. Here, removing a Farm row removes its Server,
            // FeatureDefinition, Service and FarmSolution rows.
            modelBuilder.Entity<Server>().HasRequired(s => s.Farm).WithMany(f => f.Servers).WillCascadeOnDelete(true);
            modelBuilder.Entity<FeatureDefinition>().HasRequired(s => s.Farm).WithMany(f => f.FeatureDefinitions).WillCascadeOnDelete(true);
            modelBuilder.Entity<Service>().HasRequired(s => s.Farm).WithMany(f => f.Services).WillCascadeOnDelete(true);
            modelBuilder.Entity<FarmSolution>().HasRequired(s => s.Farm).WithMany(f => f.FarmSolutions).WillCascadeOnDelete(true);
            // Features, content databases and site pages are all deleted with their web
            // application. SitePage reaches its parent through the lower-case webapplication
            // navigation, and the lambda must keep matching that exact name.
            modelBuilder.Entity<WebApplicationFeature>().HasRequired(s => s.WebApplication).WithMany(w => w.Features).WillCascadeOnDelete(true);
            modelBuilder.Entity<ContentDatabase>().HasRequired(s => s.WebApplication).WithMany(w => w.ContentDBs).WillCascadeOnDelete(true);
            modelBuilder.Entity<SitePage>().HasRequired(s => s.webapplication).WithMany(w => w.SitePages).WillCascadeOnDelete(true);
            // SiteCollection owns custom list templates, custom web templates and site solutions.
            // No SiteCollection-to-Web relationship is configured in this method, so any cascade
            // from site collections to webs would have to come from conventions on the classes.
            modelBuilder.Entity<ListTemplate>().HasRequired(s => s.SiteCollection).WithMany(w => w.CustomListTemplates).WillCascadeOnDelete(true);
            modelBuilder.Entity<WebTemplate>().HasRequired(s => s.SiteCollection).WithMany(w => w.CustomWebTemplates).WillCascadeOnDelete(true);
            modelBuilder.Entity<SiteCollectionSolution>().HasRequired(s => s.SiteCollection).WithMany(w => w.SiteSolutions).WillCascadeOnDelete(true);

            // Web is the parent for features, fields, groups, content types, workflows, users, web
            // parts, permissions, site and list templates, and permission levels. Deleting a Web
            // removes all of them.
            modelBuilder.Entity<SiteFeature>().HasRequired(s => s.Web).WithMany(w => w.WebFeatures).WillCascadeOnDelete(true);
            modelBuilder.Entity<SiteColumn>().HasRequired(s => s.Web).WithMany(w => w.WebFields).WillCascadeOnDelete(true);
            modelBuilder.Entity<Group>().HasRequired(s => s.Web).WithMany(w => w.WebGroups).WillCascadeOnDelete(true);
            modelBuilder.Entity<SiteContentType>().HasRequired(s => s.Web).WithMany(w => w.WebContentTypes).WillCascadeOnDelete(true);
            // WorkflowTask cascades from Workflow, and Workflow cascades from Web on the next
            // line. A Web delete therefore reaches tasks in two steps: Web to Workflow to
            // WorkflowTask.
            modelBuilder.Entity<WorkflowTask>().HasRequired(s => s.Workflow).WithMany(w => w.tasks).WillCascadeOnDelete(true);
            modelBuilder.Entity<Workflow>().HasRequired(s => s.web).WithMany(w => w.Workflows).WillCascadeOnDelete(true);
            modelBuilder.Entity<User>().HasRequired(s => s.Web).WithMany(w => w.WebUsers).WillCascadeOnDelete(true);
            modelBuilder.Entity<WebPart>().HasRequired(s => s.web).WithMany(w => w.SiteWebParts).WillCascadeOnDelete(true);
            // SitePermission and WebPermissionLevel reach Web through a navigation named webs,
            // while Workflow and WebPart use web. The lambdas use these names exactly as the
            // entity classes declare them.
            modelBuilder.Entity<SitePermission>().HasRequired(s => s.webs).WithMany(w => w.SitePermissions).WillCascadeOnDelete(true);
            modelBuilder.Entity<AllSiteTemplate>().HasRequired(s => s.Web).WithMany(w => w.SiteTemplates).WillCascadeOnDelete(true);
            modelBuilder.Entity<AllListTemplate>().HasRequired(s => s.Web).WithMany(w => w.ListTemplate).WillCascadeOnDelete(true);
            modelBuilder.Entity<WebPermissionLevel>().HasRequired(s => s.webs).WithMany(w => w.WebPermissionLevels).WillCascadeOnDelete(true);
           

            // List is the parent for forms, views, workflow associations, custom actions, event
            // receivers, fields, content types, permissions, web parts, permission levels and item
            // metadata. Each child row is deleted with its List. No List-to-Web relationship is
            // configured in this method.
            modelBuilder.Entity<ListForm>().HasRequired(s => s.List).WithMany(w => w.ListForms).WillCascadeOnDelete(true);
            modelBuilder.Entity<ListView>().HasRequired(s => s.List).WithMany(w => w.ListViews).WillCascadeOnDelete(true);
            modelBuilder.Entity<WorkflowAssociation>().HasRequired(s => s.List).WithMany(w => w.ListWorkflowAssociations).WillCascadeOnDelete(true);
            modelBuilder.Entity<UserCustomAction>().HasRequired(s => s.List).WithMany(w => w.ListUserCustomActions).WillCascadeOnDelete(true);
            modelBuilder.Entity<EventReceiver>().HasRequired(s => s.List).WithMany(w => w.ListEventReceivers).WillCascadeOnDelete(true);
            modelBuilder.Entity<ListColumn>().HasRequired(s => s.List).WithMany(w => w.ListFields).WillCascadeOnDelete(true);
            modelBuilder.Entity<ListContentType>().HasRequired(s => s.List).WithMany(w => w.ListContentTypes).WillCascadeOnDelete(true);
            // The permission, permission-level and metadata children reach their list through a
            // navigation named lists, ListWebPart through list, and the others through List.
            modelBuilder.Entity<ListPermission>().HasRequired(s => s.lists).WithMany(w => w.ListPermissions).WillCascadeOnDelete(true);
            modelBuilder.Entity<ListWebPart>().HasRequired(s => s.list).WithMany(w => w.ListWebParts).WillCascadeOnDelete(true);
            modelBuilder.Entity<ListPermissionLevel>().HasRequired(s => s.lists).WithMany(w => w.ListPermissionLevels).WillCascadeOnDelete(true);
            modelBuilder.Entity<ListContentMetaData>().HasRequired(s => s.lists).WithMany(w => w.ListItemMetaDatas).WillCascadeOnDelete(true);
            // A content database report row may name its job as ReportInfo (column ReportInfo_JobId).
            modelBuilder.Entity<Job>().HasMany(j => j.ReportContentDatabases).WithOptional().Map(m => m.MapKey("ReportInfo_JobId"));
            
            // Called after the custom rules so the base DbContext handling still runs. EF caches
            // the model built here, so this method runs once per context type in an application
            // domain, not once per instance.
            base.OnModelCreating(modelBuilder);
        }
        #endregion

        #region Database Seed

        /// <summary>
        /// Commits whatever the passed context is already tracking and adds no rows of its own. It
        /// saves Context, not this instance, though the initializers below pass the same object for
        /// both.
        /// </summary>
        public void Seed(SharePointContext Context)
        { Context.SaveChanges(); }
        #endregion

        #region Database initializer

        /// <summary>
        /// Drops and recreates the database whenever EF finds that the model no longer matches it,
        /// then seeds it. Both constructors call SetInitializer with the migrations initializer, so
        /// a registration of this class is replaced as soon as another SharePointContext is
        /// constructed.
        /// </summary>
        public class DropCreateIfChangeInitializer : DropCreateDatabaseIfModelChanges<SharePointContext>
        {
            /// <summary>
            /// Runs after the database has been recreated, on the context EF passes in.
            /// context.Seed saves that context's pending changes, and then the base Seed is called.
            /// </summary>
            protected override void Seed(SharePointContext context)
            {
                context.Seed(context);
                base.Seed(context);
            }
        }
        /// <summary>
        /// Creates the database only when it does not exist and leaves an existing one untouched,
        /// even when the model differs. The constructors' SetInitializer call replaces a
        /// registration of this class in the same way.
        /// </summary>
        public class CreateInitializer : CreateDatabaseIfNotExists<SharePointContext>
        {
            protected override void Seed(SharePointContext context)
            {
                // Same order as the drop-create initializer: save through context.Seed, then call
                // the base Seed.
                context.Seed(context);
                base.Seed(context);
            }
        }
        #endregion
    }
}
