// Stand-in for SharePoint's server object model: the settings and descriptive properties of
// farms, web applications, sites, webs, lists, fields, views and solutions that the collectors
// read. They hold SharePoint's out-of-the-box defaults and keep whatever a caller sets.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Linq;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint.MobileMessage;
using Microsoft.SharePoint.Workflow;

namespace Microsoft.SharePoint.Administration
{
    public partial class SPPersistedObject
    {
        public bool CanRenameOnRestore { get; set; }
        public bool CanSelectForBackup { get; set; } = true;
        public bool CanSelectForRestore { get; set; } = true;
        public virtual ulong DiskSizeRequired { get; set; }
        public bool CanUpgrade { get; set; } = true;
        public bool IsBackwardsCompatible { get; set; } = true;
        public bool NeedsUpgrade { get; set; }
    }

    public partial class SPFarm
    {
        public int DaysBeforePasswordExpirationToSendEmail { get; set; } = 5;
        public long PersistedFileChunkSize { get; set; } = 4194304;
        public SPAlternateUrlCollectionManager AlternateUrlCollections { get { return new SPAlternateUrlCollectionManager(AllWebApplications().Select(a => a.AlternateUrls).Concat(ExternalResources)); } }
        /// <summary>The alternate URLs of resources outside the farm (farm file ExternalResource).</summary>
        internal readonly List<SPAlternateUrlCollection> ExternalResources = new List<SPAlternateUrlCollection>();
    }

    public partial class SPAlternateUrlCollectionManager : Microsoft.SharePoint.SPTypedCollection<SPAlternateUrlCollection>
    {
        internal SPAlternateUrlCollectionManager(IEnumerable<SPAlternateUrlCollection> items) : base(items) { }
        public SPAlternateUrlCollection this[string name] { get { return Find(c => Same(c.DisplayName, name)); } }
        public Uri RebaseUriWithAlternateUri(Uri uri, SPUrlZone zone)
        {
            SPWebApplication app = SPWebApplication.FindByUrl(uri);
            Uri root = app == null ? null : app.GetResponseUri(zone);
            return root == null ? uri : new Uri(root, uri.PathAndQuery);
        }
    }

    public partial class SPAlternateUrlCollection
    {
        readonly string name;
        internal SPAlternateUrlCollection(string name) : this((SPWebApplication)null) { this.name = name; }
        public string DisplayName { get { return app == null ? name ?? "" : app.DisplayName; } }
    }

    public partial class SPServer
    {
        public uint CacheHostApproachingThrottlingThresholdPercentage { get; set; } = 90;
        public int EncodedServerId { get { return Math.Abs(Id.GetHashCode() % 32768); } }
    }

    public partial class SPJobDefinition
    {
        public string Title { get { return DisplayName; } set { DisplayName = value; } }
        public SPJobLockType LockType { get; set; }
        public bool VerboseTracingEnabled { get; set; }
    }

    public enum SPJobLockType { None = 0, ContentDatabase = 1, Job = 2 }

    public partial class SPSolution
    {
        public Collection<CultureInfo> LanguagePacks { get; } = new Collection<CultureInfo>();
        public bool IsWebPartPackage { get; set; }
        public bool JobExists { get; set; }
        public SPRunningJobStatus JobStatus { get; set; }
    }

    public enum SPRunningJobStatus { Initialized = 0, Failed = 1, Succeeded = 2, Aborted = 3, Scheduled = 4 }

    public partial class SPContentDatabase
    {
        public bool ExistsInFarm { get { return true; } }
        public bool IsAttachedToFarm { get { return true; } }
    }

    public partial class SPIisSettings
    {
        public bool ClientObjectModelRequiresUseRemoteAPIsPermission { get; set; } = true;
    }

    public partial class SPOutboundMailServiceInstance : SPServiceInstance
    {
        public SPOutboundMailServiceInstance() { }
        public SPOutboundMailServiceInstance(string server) { Name = server; }
        public new SPServer Server { get { return base.Server ?? new SPServer(Name); } }
    }

    public partial class SPDataRetrievalProvider
    {
        public bool Enabled { get; set; } = true;
        public Collection<string> OleDbProviders { get; } = new Collection<string>();
        public int MaximumResponseSize { get; set; } = 2048;
        public int MaximumRequestDuration { get; set; } = 30;
        public int ResponseTimeout { get; set; } = 30;
        public int RequestTimeout { get; set; } = 30;
        public bool UpdateAllowed { get; set; } = true;
        public bool UpdateRequestsEnabled { get; set; } = true;
    }

    public partial class SPFormDigestSettings
    {
        public bool Enabled { get; set; } = true;
        public bool Expires { get; set; } = true;
        public TimeSpan Timeout { get; set; } = TimeSpan.FromMinutes(30);
    }

    public partial class SPServiceApplicationProxyGroup : SPPersistedObject
    {
        public SPServiceApplicationProxyGroup() { Name = "[default]"; }
        public string FriendlyName { get { return Name == "" ? "[default]" : Name; } }
    }

    public partial class SPWebService
    {
        public Microsoft.SharePoint.SPFeatureCollection Features { get; } = new Microsoft.SharePoint.SPFeatureCollection(null);
    }

    public partial class SPWebApplication
    {
        public SPDataRetrievalProvider DataRetrievalProvider { get; set; } = new SPDataRetrievalProvider();
        public SPFormDigestSettings FormDigestSettings { get; set; } = new SPFormDigestSettings();
        public bool SelfServiceSiteCreationEnabled { get; set; }
        public string DefaultQuotaTemplate { get; set; } = "";
        public int DefaultTimeZone { get; set; } = -1;
        public bool InheritDataRetrievalSettings { get; set; } = true;
        public bool SendLoginCredentialsByEmail { get; set; }
        public TimeSpan UnusedSiteNotificationPeriod { get; set; } = TimeSpan.FromDays(90);
        public bool ChangeLogExpirationEnabled { get; set; } = true;
        public TimeSpan ChangeLogRetentionPeriod { get; set; } = TimeSpan.FromDays(60);
        public int MaximumFileSize { get; set; } = 250;
        public string OutboundMailReplyToAddress { get; set; } = "";
        public string OutboundMailSenderAddress { get; set; } = "";
        public int OutboundMailCodePage { get; set; } = 65001;
        public SPOutboundMailServiceInstance OutboundMailServiceInstance { get; set; }
        public bool AlertsLimited { get; set; } = true;
        public int AlertsMaximum { get; set; } = 500;
        public bool AlertsEnabled { get; set; } = true;
        public bool AllowDesigner { get; set; } = true;
        public bool AllowMasterPageEditing { get; set; } = true;
        public bool AllowRevertFromTemplate { get; set; } = true;
        public bool ShowURLStructure { get; set; } = true;
        public int MaxQueryLookupFields { get; set; } = 12;
        public bool RecycleBinCleanupEnabled { get; set; } = true;
        public bool RecycleBinEnabled { get; set; } = true;
        public int RecycleBinRetentionPeriod { get; set; } = 30;
        public int SecondStageRecycleBinQuota { get; set; } = 50;
        public bool AllowAccessToWebPartCatalog { get; set; } = true;
        public bool AllowPartToPartCommunication { get; set; } = true;
        public bool AllowContributorsToEditScriptableParts { get; set; }
        public bool AutomaticallyDeleteUnusedSiteCollections { get; set; }
        public int UnusedSiteNotificationsBeforeDeletion { get; set; } = 28;
        public bool SendUnusedSiteCollectionNotifications { get; set; }
        public bool MetaWeblogAuthenticationEnabled { get; set; } = true;
        public bool MetaWeblogEnabled { get; set; } = true;
        public bool PresenceEnabled { get; set; } = true;
        public bool RequireContactForSelfServiceSiteCreation { get; set; }
        public bool SyndicationEnabled { get; set; } = true;
        public bool AllowOMCodeOverrideThrottleSettings { get; set; } = true;
        public bool UnthrottledPrivilegedOperationWindowEnabled { get; set; }
        public int DailyStartUnthrottledPrivilegedOperationsHour { get; set; } = 22;
        public int DailyStartUnthrottledPrivilegedOperationsMinute { get; set; }
        public uint DailyUnthrottledPrivilegedOperationsDuration { get; set; } = 1;
        public string DefaultServerComment { get { return Name; } }
        public bool EmailToNoPermissionWorkflowParticipantsEnabled { get; set; } = true;
        public TimeSpan EventLogRetentionPeriod { get; set; } = TimeSpan.FromDays(1);
        public bool ExternalWorkflowParticipantsEnabled { get; set; }
        public uint MaxItemsPerThrottledOperation { get; set; } = 5000;
        public uint MaxItemsPerThrottledOperationOverride { get; set; } = 20000;
        public int MaxUniquePermScopesPerList { get; set; } = 50000;
        public string OfficialFileName { get; set; } = "";
        public Uri OfficialFileUrl { get; set; }
        public SPBasePermissions RightsMask { get; set; } = SPBasePermissions.FullMask;
        public bool UserDefinedWorkflowsEnabled { get; set; } = true;
        public bool DisableCoauthoring { get; set; }
        public string IncomingEmailServerAddress { get; set; } = "";
        public SPMobileMessagingAccount OutboundMmsServiceAccount { get; set; }
        public SPMobileMessagingAccount OutboundSmsServiceAccount { get; set; }
        public bool RenderingFromMetainfoEnabled { get; set; }
        public bool ScopeExternalConnectionsToSiteSubscriptions { get; set; }
        public SPServiceApplicationProxyGroup ServiceApplicationProxyGroup { get; set; } = new SPServiceApplicationProxyGroup();
        public Dictionary<SPUrlZone, Collection<Uri>> SiteDataServers { get; } = new Dictionary<SPUrlZone, Collection<Uri>>();
        public int StorageMetricsProcessingDuration { get; set; } = 60;
        public bool UseClaimsAuthentication { get; set; } = true;
        public bool DocumentLibraryCalloutOfficeWebAppPreviewersDisabled { get; set; }
        public bool EventHandlersEnabled { get; set; } = true;
        public bool ForceseekEnabled { get; set; }
        public int MaxSizeForSelfServiceEvalSiteCreationMB { get; set; } = 1024;
        public string ReadOnlyMaintenanceLink { get; set; } = "";
        public bool SelfServiceCreateIndividualSite { get; set; } = true;
        public string SelfServiceCreationParentSiteUrl { get; set; } = "";
        public string SelfServiceCreationQuotaTemplate { get; set; } = "";
        public string SelfServiceSiteCustomFormUrl { get; set; } = "";
        public bool SendSiteUpgradeEmails { get; set; } = true;
        public bool ShowStartASiteMenuItem { get; set; }
        public string SuiteBarBrandingElementHtml { get; set; } = "<div class=\"ms-core-brandingText\">SharePoint</div>";
        public int UpgradeEvalSitesRetentionDays { get; set; } = 30;
        public string UpgradeMaintenanceLink { get; set; } = "";
        public uint UpgradeReminderDelay { get; set; } = 30;
        public bool UseExternalUrlZoneForAlerts { get; set; }
        public double UserPhotoErrorExpiration { get; set; }
        public double UserPhotoExpiration { get; set; } = 72;
        public bool UserPhotoImportEnabled { get; set; } = true;
        public bool UserPhotoOnlineImportEnabled { get; set; }
    }
}

namespace Microsoft.SharePoint.MobileMessage
{
    public partial class SPMobileMessagingAccount
    {
        public SPMobileMessagingAccount(string serviceName, string serviceUrl, string userId, string password) { ServiceName = serviceName; ServiceUrl = serviceUrl; UserId = userId; }
        public string ServiceName { get; private set; }
        public string ServiceUrl { get; private set; }
        public string UserId { get; private set; }
        public override string ToString() { return ServiceName; }
    }
}

namespace Microsoft.SharePoint.Administration.Claims
{
    public partial class SPClaimProviderManager { public static SPClaimProviderManager Local { get { return new SPClaimProviderManager(); } } }
}

namespace Microsoft.SharePoint.Administration.AccessControl
{
    public partial class SPCentralAdministrationRights { }
}

namespace Microsoft.SharePoint.WebControls
{
    public partial class SPControl { public static SPWeb GetContextWeb(System.Web.HttpContext context) { return null; } }
}

namespace Microsoft.SharePoint
{
    public partial class SPUserResource
    {
        public SPUserResource(string name, string value) { Name = name; Value = value; }
        public string Name { get; private set; }
        public string Value { get; set; }
        public string GetValueForUICulture(CultureInfo culture) { return Value; }
        public override string ToString() { return Value; }
    }

    public partial class SPUserResourceCollection : SPStoreCollection<SPUserResource> { }

    public partial class SPDocTemplate { public string Name { get; set; } public string Description { get; set; } public int Type { get; set; } public string DefaultTemplate { get; set; } }
    public partial class SPDocTemplateCollection : SPStoreCollection<SPDocTemplate> { }
    public partial class SPFieldTypeDefinition { public string TypeName { get; set; } public string TypeDisplayName { get; set; } public string ParentType { get; set; } public string FieldTypeClass { get; set; } }
    public partial class SPFieldTypeDefinitionCollection : SPStoreCollection<SPFieldTypeDefinition> { }
    public partial class SPModule { public string Name { get; set; } public string Url { get; set; } }
    public partial class SPModuleCollection : SPStoreCollection<SPModule> { }
    public partial class SPViewStyleCollection : SPStoreCollection<SPViewStyle> { }

    public partial class SPLocale
    {
        public SPLocale(int lcid) { LCID = lcid; }
        public int LCID { get; private set; }
        public string DisplayName { get { return CultureInfo.GetCultureInfo(LCID).DisplayName; } }
    }
    public partial class SPLocaleCollection : SPStoreCollection<SPLocale> { internal SPLocaleCollection(IEnumerable<SPLocale> items) : base(items) { } }

    public partial class SPRegionalSettings
    {
        public static SPLanguage GlobalServerLanguage { get { return new SPLanguage(1033); } }
        public SPLanguageCollection InstalledLanguages { get { return new SPLanguageCollection(new[] { new SPLanguage(1033) }); } }
        public static SPLanguageCollection GlobalInstalledLanguages { get { return new SPLanguageCollection(new[] { new SPLanguage(1033) }); } }
        public SPLocaleCollection Locales { get { return new SPLocaleCollection(CultureInfo.GetCultures(CultureTypes.SpecificCultures).Select(c => c.LCID).Distinct().OrderBy(i => i).Select(i => new SPLocale(i))); } }
    }

    public partial class SPSite
    {
        // Kept by the site collection, as every SPSite opened on it reads the same settings.
        public int AuditLogTrimmingRetention { get { return S.auditLogTrimmingRetention; } set { S.auditLogTrimmingRetention = value; } }
        public bool TrimAuditLog { get { return S.trimAuditLog; } set { S.trimAuditLog = value; } }
        int auditLogTrimmingRetention;
        bool trimAuditLog;
        public string AuditLogTrimmingCallout { get; set; }
        public bool AllowDesigner { get; set; } = true;
        public bool AllowMasterPageEditing { get; set; } = true;
        public bool AllowRevertFromTemplate { get; set; } = true;
        public bool ShowURLStructure { get; set; } = true;
        public bool AllowRssFeeds { get; set; } = true;
        public double AverageResourceUsage { get; set; }
        public double CurrentResourceUsage { get; set; }
        public DateTime LastContentModifiedDate { get { return RootWeb.DescendantsAndSelf().Max(w => w.LastItemModifiedDate); } }
        public DateTime LastSecurityModifiedDate { get { return S.lastSecurityModifiedDate ?? Created; } set { S.lastSecurityModifiedDate = value; } }
        DateTime? lastSecurityModifiedDate;
        public bool BrowserDocumentsEnabled { get; set; } = true;
        public DateTime CertificationDate { get; set; }
        public int CompatibilityLevel { get; set; } = 15;
        public bool ConfirmUsage() { return true; }
        public short DeadWebNotificationCount { get; set; }
        public DateTime ExpirationDate { get; set; }
        public bool HostHeaderIsSiteName { get; set; }
        public bool IISAllowsAnonymous { get; set; }
        public bool Impersonating { get { return UserToken != null; } }
        public bool IsEvalSite { get; set; }
        public bool IsReadLocked { get { return ReadLocked; } }
        public bool MaintenanceMode { get; set; }
        public string OutgoingEmailAddress { get; set; } = "";
        public string PortalName { get; set; } = "";
        public string PortalUrl { get; set; } = "";
        public bool ResourceQuotaExceeded { get; set; }
        public bool ResourceQuotaExceededNotificationSent { get; set; }
        public bool ResourceQuotaWarningNotificationSent { get; set; }
        public bool SyndicationEnabled { get; set; } = true;
        public bool UserCodeEnabled { get; set; } = true;
        public bool UserDefinedWorkflowsEnabled { get; set; } = true;
        public bool WarningNotificationSent { get; set; }
        public bool Archived { get; set; }
        public Version SchemaVersion { get { return SPFarm.Local.BuildVersion; } }
        public bool ShareByEmailEnabled { get; set; }
        public bool ShareByLinkEnabled { get; set; }
        public Guid SourceSiteId { get; set; }
        public bool Upgrading { get; set; }
        public bool CanUpgrade { get; set; } = true;
        public bool NeedsUpgrade { get; set; }
        public SPWorkflowManager WorkflowManager { get { return new SPWorkflowManager(); } }
        public SPList GetCatalog(SPListTemplateType typeCatalog) { return RootWeb.GetCatalog(typeCatalog); }
        public SPListTemplateCollection GetCustomListTemplates(SPWeb web) { return new SPListTemplateCollection(Enumerable.Empty<SPListTemplate>()); }
        public SPWebTemplateCollection GetWebTemplates(uint lcid) { return new SPWebTemplateCollection(SPWebTemplateCollection.Defaults(lcid).Items.Concat(S.CustomWebTemplates)); }
    }

    public enum WebASPXPageIndexMode { Automatic = 0, Always = 1, Never = 2 }

    public partial class SPWeb
    {
        public enum WebAnonymousState { Disabled = 0, Enabled = 1, On = 2 }

        public SPList SiteUserInfoList { get { return Site.RootWeb.Lists.TryGetList("User Information List") ?? Site.RootWeb.Lists.Add("User Information List", "", "_catalogs/users", SPListTemplateType.UserInformation); } }
        public IList<SPGroup> AssociatedGroups { get; } = new List<SPGroup>();
        public SPGroup AssociatedMemberGroup { get; set; }
        public SPGroup AssociatedOwnerGroup { get; set; }
        public SPGroup AssociatedVisitorGroup { get; set; }
        public SPDocTemplateCollection DocTemplates { get; } = new SPDocTemplateCollection();
        public SPFieldTypeDefinitionCollection FieldTypeDefinitionCollection { get; } = new SPFieldTypeDefinitionCollection();
        public SPModuleCollection Modules { get; } = new SPModuleCollection();
        public string MasterUrl { get; set; } = "/_catalogs/masterpage/seattle.master";
        public string CustomMasterUrl { get; set; } = "/_catalogs/masterpage/seattle.master";
        public bool QuickLaunchEnabled { get; set; } = true;
        public bool SyndicationEnabled { get; set; } = true;
        public bool TreeViewEnabled { get; set; }
        public WebAnonymousState AnonymousState { get; set; }
        public SPUserResource DescriptionResource { get { return new SPUserResource("Description", Description); } }
        public SPUserResource TitleResource { get { return new SPUserResource("Title", Title); } }
        public string RequestAccessEmail { get; set; } = "";
        public bool RequestAccessEnabled { get { return !string.IsNullOrEmpty(RequestAccessEmail); } }
        /// <summary>The site collection's workflow templates, kept by its root web.</summary>
        public SPWorkflowTemplateCollection WorkflowTemplates { get { return IsRootWeb ? workflowTemplates : Site.RootWeb.WorkflowTemplates; } }
        readonly SPWorkflowTemplateCollection workflowTemplates = new SPWorkflowTemplateCollection();
        public SPWorkflowCollection Workflows { get; } = new SPWorkflowCollection();
        public WebASPXPageIndexMode ASPXPageIndexMode { get; set; }
        public bool ASPXPageIndexed { get; set; }
        public bool AllWebTemplatesAllowed { get; set; } = true;
        public bool AllowAutomaticASPXPageIndexing { get; set; } = true;
        public bool AllowRssFeeds { get; set; } = true;
        public string AlternateCssUrl { get; set; } = "";
        public string AlternateHeader { get; set; } = "";
        public SPBasePermissions AnonymousPermMask64 { get; set; }
        public bool CacheAllSchema { get; set; }
        public int CurrencyLocaleID { get; set; } = 1033;
        public bool EffectivePresenceEnabled { get { return PresenceEnabled; } }
        public string ExecuteUrl { get; set; }
        public bool IncludeSupportingFolders { get; set; }
        public bool IsADAccountCreationMode { get; set; }
        public bool IsADEmailEnabled { get; set; }
        public bool NoCrawl { get; set; }
        public bool ParserEnabled { get; set; } = true;
        public bool PortalMember { get; set; }
        public string PortalName { get; set; } = "";
        public string PortalSubscriptionUrl { get; set; } = "";
        public string PortalUrl { get; set; } = "";
        public bool PresenceEnabled { get; set; } = true;
        public bool Provisioned { get { return Exists; } }
        public string SiteLogoDescription { get; set; } = "";
        public string SiteLogoUrl { get; set; } = "";
        public CultureInfo UICulture { get { return new CultureInfo((int)Language); } }
        public bool UserIsSiteAdmin { get { SPUserToken t = Site.UserToken; if (t == null) return true; SPUser u = SiteUsers.GetByLoginNameNoThrow(t.LoginName); return u != null && u.IsSiteAdmin; } }
        public bool UserIsWebAdmin { get { return UserIsSiteAdmin || DoesUserHavePermissions(SPBasePermissions.ManageWeb); } }
        public SPViewStyleCollection ViewStyles { get; } = new SPViewStyleCollection();
        public bool AllowDesignerForCurrentUser { get { return Site.AllowDesigner; } }
        public bool AllowMasterPageEditingForCurrentUser { get { return Site.AllowMasterPageEditing; } }
        public bool AllowRevertFromTemplateForCurrentUser { get { return Site.AllowRevertFromTemplate; } }
        public bool ShowUrlStructureForCurrentUser { get { return Site.ShowURLStructure; } }
        public short ClientTag { get; set; }
        public string SiteClientTag { get; set; } = "0$$16.0.4351.1000";
        public string CustomJavaScriptFileUrl { get; set; } = "";
        public string CustomUploadPage { get; set; } = "";
        public bool ExcludeFromOfflineClient { get; set; }
        public Guid FileDialogPostProcessorId { get; set; }
        public bool IsMultilingual { get; set; }
        public string NonHostHeaderUrl { get { return Url; } }
        public bool OverwriteTranslationsOnChange { get; set; }
        public IEnumerable<CultureInfo> SupportedUICultures { get { return new[] { UICulture }; } }
        public string Theme { get; set; } = "";
        public string ThemedCssFolderUrl { get; set; } = "";
        public SPUserResourceCollection UserResources { get; } = new SPUserResourceCollection();
        public bool AllowAnonymousAccess { get { return AnonymousState != WebAnonymousState.Disabled; } }
        public string AppDatabaseName { get; set; } = "";
        public Guid AppDatabaseServerReferenceId { get; set; }
        public string AppDatabaseTargetApplicationId { get; set; } = "";
        public Guid AppInstanceId { get; set; }
        public System.Web.Configuration.AuthenticationMode AuthenticationMode { get; set; } = System.Web.Configuration.AuthenticationMode.Windows;
        public Dictionary<string, object> ClientFormWebData { get; } = new Dictionary<string, object>();
        public bool DocumentLibraryCalloutOfficeWebAppPreviewersDisabled { get; set; }
        public bool EnableMinimalDownload { get; set; } = true;
        public SPFeatureDefinitionCollection FeatureDefinitions { get { return SPFarm.Local.FeatureDefinitions; } }
        public bool HasExternalSecurityProvider { get; set; }
        public bool HideSiteContentsLink { get; set; }
        public ISet<string> IndexedPropertyKeys { get; } = new HashSet<string>();
        public bool IsAppWeb { get; set; }
        public bool RequireDynamicCanary { get; set; }
        public bool SaveSiteAsTemplateEnabled { get; set; } = true;
        public bool MasterPageReferenceEnabled { get; set; } = true;
    }

    public enum DraftVisibilityType { Reader = 0, Author = 1, Approver = 2 }
    public enum SPListCategoryType { Libraries = 0, Communications = 1, Tracking = 2, CustomLists = 3, Custom = 4, NoCategory = 5 }
    public enum SPViewToolbarType { Standard = 0, FreeForm = 1, None = 2, ShowToolbar = 3 }
    public enum SPViewContentTypeModerationType { None = 0, Moderator = 1, Contributor = 2 }

    public partial class SPList
    {
        public SPAlertTemplate AlertTemplate { get; set; } = new SPAlertTemplate();
        public SPAlertTemplate SmsAlertTemplate { get; set; } = new SPAlertTemplate();
        public bool AllowEveryoneViewItems { get; set; }
        public bool CanReceiveEmail { get { return BaseType == SPBaseType.DocumentLibrary || BaseTemplate == SPListTemplateType.Announcements || BaseTemplate == SPListTemplateType.Events || BaseTemplate == SPListTemplateType.DiscussionBoard; } }
        public string EmailAlias { get; set; } = "";
        public bool EnableSyndication { get; set; } = true;
        public bool AllowContentTypes { get; set; } = true;
        public bool AllowMultiResponses { get; set; }
        public bool AllowRssFeeds { get; set; } = true;
        public string Direction { get; set; } = "none";
        public DraftVisibilityType DraftVersionVisibility { get; set; }
        public bool EnableAssignToEmail { get; set; }
        public bool EnableDeployWithDependentList { get; set; } = true;
        public bool EnableSchemaCaching { get; set; }
        public bool EnforceDataValidation { get; set; }
        public bool ExcludeFromTemplate { get; set; }
        public string ImageUrl { get { return BaseType == SPBaseType.DocumentLibrary ? "/_layouts/15/images/itdl.png?rev=23" : "/_layouts/15/images/itgen.png?rev=23"; } }
        public bool IrmEnabled { get; set; }
        public bool IrmExpire { get; set; }
        public bool IrmReject { get; set; }
        public bool IsSiteAssetsLibrary { get; set; }
        public bool IsThrottled { get { return ItemCount > ParentWeb.Site.WebApplication.MaxItemsPerThrottledOperation; } }
        public string MobileDefaultViewUrl { get { return DefaultViewUrl; } }
        public bool MultipleDataList { get; set; }
        public bool Ordered { get; set; }
        public int ReadSecurity { get; set; } = 1;
        public int WriteSecurity { get; set; } = 1;
        public bool RequestAccessEnabled { get; set; } = true;
        public bool RestrictedTemplateList { get; set; }
        public bool ServerTemplateCanCreateFolders { get { return BaseType == SPBaseType.DocumentLibrary; } }
        public bool ShowUser { get; set; } = true;
        public int Version { get; set; } = 1;
        public bool DefaultItemOpenUseListSetting { get; set; }
        public bool DisableGridEditing { get; set; }
        public bool EnablePeopleSelector { get; set; }
        public bool EnableResourceSelector { get; set; }
        public bool EnableThrottling { get; set; } = true;
        public bool HasExternalDataSource { get; set; }
        public string MobileDefaultDisplayFormUrl { get { return DefaultDisplayFormUrl; } }
        public string MobileDefaultEditFormUrl { get { return DefaultEditFormUrl; } }
        public string MobileDefaultNewFormUrl { get { return DefaultNewFormUrl; } }
        public SPView MobileDefaultView { get { return DefaultView; } }
        public bool NavigateForFormsPages { get; set; }
        public bool RootWebOnly { get; set; }
        public SPUserResource TitleResource { get { return new SPUserResource("Title", Title); } }
        public SPUserResource DescriptionResource { get { return new SPUserResource("Description", Description); } }
        public bool UseFormsForDisplay { get; set; }
        public string ValidationFormula { get; set; } = "";
        public string ValidationMessage { get; set; } = "";
        public string EntityTypeName { get { return RootFolder.Name.Replace(" ", "_x0020_") + (BaseType == SPBaseType.DocumentLibrary ? "" : "List"); } }
        public bool FetchPropertyBagForListView { get; set; }
        public bool ForceDefaultContentType { get; set; }
        public string ListItemEntityTypeFullName { get { return "SP.Data." + EntityTypeName + "Item"; } }
        public bool NeedUpdateSiteClientTag { get; set; }
        public bool ReadOnlyUI { get; set; }
        public bool RestrictUserUpdates { get; set; }
        public string SchemaXml { get { return "<List ID=\"{" + ID + "}\" Title=\"" + System.Security.SecurityElement.Escape(Title) + "\" ServerTemplate=\"" + (int)BaseTemplate + "\" BaseType=\"" + (int)BaseType + "\" Url=\"" + RootFolder.ServerRelativeUrl + "\">" + Fields.SchemaXml + "</List>"; } }
        public SPUserCustomActionCollection UserCustomActions { get; } = new SPUserCustomActionCollection();
    }

    public partial class SPAlertTemplate { public string Name { get; set; } = "SPAlertTemplateType.GenericList"; public string DisplayName { get { return Name; } } public string Xml { get; set; } = ""; public override string ToString() { return Name; } }

    public partial class SPListItem
    {
        public bool HasPublishedVersion { get { return file == null || file.Level == SPFileLevel.Published || file.VersionStore.Count > 0; } }
    }

    public partial class SPListTemplate
    {
        public SPListCategoryType CategoryType { get { return BaseType == SPBaseType.DocumentLibrary ? SPListCategoryType.Libraries : SPListCategoryType.CustomLists; } }
        public string EditPage { get; set; } = "";
        public string NewPage { get; set; } = "";
    }

    public partial class SPWebTemplate
    {
        public bool AllowGlobalFeatureAssociations { get; set; } = true;
        public Guid VisibilityFeatureDependencyId { get; set; }
        public bool SupportsMultilingualUI { get; set; } = true;
        public string UserLicensingId { get; set; } = "";
        public bool IsFarmWideTemplate { get; set; }
    }

    public partial class SPUser
    {
        public string LookupValue { get { return Name; } }
        public SPUser User { get { return this; } }
    }

    public partial class SPGroup
    {
        public bool CanCurrentUserManageGroup { get { return true; } }
        public string DistributionGroupAlias { get; set; } = "";
        public string DistributionGroupErrorMessage { get; set; } = "";
        public bool ExplicitlyContainsCurrentUser { get { return false; } }
    }

    public partial class SPField
    {
        public SPFieldTypeDefinition FieldTypeDefinition { get { return new SPFieldTypeDefinition { TypeName = TypeAsString, TypeDisplayName = TypeAsString, ParentType = "", FieldTypeClass = "" }; } }
        public Type FieldValueType
        {
            get
            {
                switch (Type)
                {
                    case SPFieldType.Integer: case SPFieldType.Counter: return typeof(int);
                    case SPFieldType.Number: case SPFieldType.Currency: return typeof(double);
                    case SPFieldType.DateTime: return typeof(DateTime);
                    case SPFieldType.Boolean: case SPFieldType.AllDayEvent: return typeof(bool);
                    case SPFieldType.Guid: return typeof(Guid);
                    default: return typeof(string);
                }
            }
        }
        public string SourceId { get { return ParentList != null ? "{" + ParentList.ID + "}" : "http://schemas.microsoft.com/sharepoint/v3"; } }
        public int Version { get; set; } = 1;
        public bool PushChangesToLists { get; set; }
        public bool AllowDeletion { get { return CanBeDeleted; } }
        public bool CanBeDisplayedInEditForm { get { return !ReadOnlyField && !Hidden; } }
        public bool CanToggleHidden { get; set; }
        public bool DefaultListField { get; set; }
        public string Direction { get; set; } = "none";
        public string DisplaySize { get; set; } = "";
        public bool FilterableNoRecurrence { get; set; } = true;
        public bool Indexable { get { return Type != SPFieldType.Note && Type != SPFieldType.MultiChoice && Type != SPFieldType.Calculated; } }
        public bool ListItemMenu { get; set; }
        public bool NoCrawl { get; set; }
        public string JSLink { get; set; } = "clienttemplates.js";
    }

    public partial class SPContentType
    {
        public int Version { get; set; }
        public string DisplayFormTemplateName { get; set; } = "ListForm";
        public string EditFormTemplateName { get; set; } = "ListForm";
        public string NewFormTemplateName { get; set; } = "ListForm";
        public string NewDocumentControl { get; set; } = "";
        public bool RequireClientRenderingOnNew { get; set; } = true;
        public SPFolder ResourceFolder { get { return ParentWeb == null ? null : ParentWeb.GetFolder("_cts/" + Name); } }
        public SPUserResource DescriptionResource { get { return new SPUserResource("Description", Description); } }
        public SPUserResource NameResource { get { return new SPUserResource("Name", Name); } }
        public Guid FeatureId { get; set; }
        public string MobileDisplayFormUrl { get; set; } = "";
        public string MobileEditFormUrl { get; set; } = "";
        public string MobileNewFormUrl { get; set; } = "";
        public string JSLink { get; set; } = "";
    }

    public partial class SPFile
    {
        public string CharSetName { get; set; } = "";
        public SPDocumentLibrary DocumentLibrary { get { return item == null ? null : item.ParentList as SPDocumentLibrary; } }
        public bool InDocumentLibrary { get { return DocumentLibrary != null; } }
        public string Generator { get; set; } = "";
        public string IconUrl { get { string ext = System.IO.Path.GetExtension(Name).TrimStart('.').ToLowerInvariant(); return "ic" + (ext.Length == 0 ? "gen" : ext) + ".gif"; } }
        public SPAuditMaskType EffectiveAuditMask { get { return item == null ? SPAuditMaskType.None : item.Audit.AuditFlags | item.ParentList.Audit.AuditFlags | web.Audit.AuditFlags | web.Site.Audit.AuditFlags; } }
        public SPBasePermissions EffectiveRawPermissions { get { return item == null ? SPBasePermissions.EmptyMask : item.EffectiveBasePermissions; } }
        public DateTime LockExpires { get; set; }
        public DateTime LockedDate { get; set; }
        public bool RequiresCheckout { get { return item != null && item.ParentList.ForceCheckout; } }
    }

    public partial class SPForm
    {
        public string MobileUrl { get { return Url; } }
    }

    public partial class SPView
    {
        public string Formats { get; set; }
        public string Joins { get; set; }
        public SPContentTypeId ContentTypeId { get; set; }
        public bool DefaultViewForContentType { get; set; }
        public bool EditorModified { get; set; }
        public string ImageUrl { get; set; } = "/_layouts/15/images/generic.png";
        public string InlineEdit { get; set; } = "";
        public SPFileLevel Level { get; set; } = SPFileLevel.Published;
        public string ModerationType { get; set; } = "";
        public string OpenApplicationExtension { get; set; } = "";
        public bool OrderedView { get; set; }
        public bool RecurrenceRowset { get; set; }
        public bool RequiresClientIntegration { get; set; }
        public string RowLimitExceeded { get; set; } = "";
        public string ToolbarTemplateName { get; set; } = "";
        public string ToolbarType { get; set; } = "Standard";
        public string Method { get; set; } = "";
        public uint MobileItemLimit { get; set; } = 3;
        public string MobileSimpleViewField { get; set; } = "";
        public Uri MobileUrl { get { return new Uri(ServerRelativeUrl, UriKind.Relative); } }
        public string XslLink { get; set; } = "main.xsl";
    }

    public partial class SPEventReceiverDefinition
    {
        public string ContextItemUrl { get; set; }
    }

    public partial class SPAlert
    {
        public SPAlertDeliveryChannels DeliveryChannels { get; set; } = SPAlertDeliveryChannels.Email;
    }

    [Flags]
    public enum SPAlertDeliveryChannels { Email = 1, Sms = 2 }
}

namespace Microsoft.SharePoint.Workflow
{
    public partial class SPWorkflow
    {
        public SPList HistoryList { get { return ParentWeb == null ? null : ParentWeb.Lists.Find(l => l.ID == HistoryListId); } }
        public SPList TaskList { get { return ParentWeb == null ? null : ParentWeb.Lists.Find(l => l.ID == TaskListId); } }
    }

    public partial class SPWorkflowAssociation
    {
        public int AutoCleanupDays { get; set; } = 60;
        public bool CompressInstanceData { get; set; }
        public bool GloballyEnabled { get; set; } = true;
        public string InternalName { get { return Name; } }
    }
}

namespace Microsoft.Office.Server.Search.Administration
{
    public partial class ManagedProperty
    {
        internal readonly List<string> Aliases = new List<string>();
        public bool EqualityMatchOnly { get; set; }
        public bool NameNormalized { get { return NameNormalization; } }
        public IEnumerable<string> GetAliases() { return Aliases.ToList(); }
        public void SetAliases(IEnumerable<string> aliases) { Aliases.Clear(); Aliases.AddRange(aliases); }
    }
}

namespace Microsoft.SharePoint.WebPartPages
{
    public partial class SPLimitedWebPartManager
    {
        /// <summary>The part's storage key: the Guid in its "g_..." ID, else one fixed for the part.</summary>
        public Guid GetStorageKey(System.Web.UI.WebControls.WebParts.WebPart webPart)
        {
            Guid key;
            string id = webPart.ID ?? "";
            if (id.StartsWith("g_") && Guid.TryParse(id.Substring(2).Replace('_', '-'), out key)) return key;
            key = Guid.NewGuid();
            webPart.ID = "g_" + key.ToString().Replace('-', '_');
            return key;
        }
    }
}
