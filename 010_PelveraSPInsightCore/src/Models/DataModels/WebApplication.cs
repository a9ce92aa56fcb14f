/*
 * Holds one web application's configuration as captured for a job: a flat row of values plus three
 * child collections. Almost every setting, including flags, counts, sizes and time periods, is
 * stored as a string. A reader therefore has to parse text such as a count or a true/false value
 * before comparing or computing with it. The row key is the integer uniqueId, Id carries the
 * application's own Guid, and JobId groups rows by run. Content databases, features and site pages
 * hang off the virtual list properties, and WebApplicationFeature points back through its
 * WebApplication property.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    public class WebApplication
    {
        /// <summary>
        /// [Key] makes uniqueId the primary key, so it, and not the Guid Id, identifies a row;
        /// nothing here forces Id to be unique across rows, so one application can appear in
        /// several rows, for example once per JobId.
        /// </summary>
        [Key]
        public int uniqueId { get; set; }
        /// <summary>
        /// Ties the row to the job that captured it; being an int, it is 0 when never set.
        /// </summary>
        public int JobId { get; set; }
        /// <summary>
        /// Guid of the web application itself, kept apart from the row key; an unset value is
        /// Guid.Empty, not null.
        /// </summary>
        public Guid Id { get; set; }
        public string Title { get; set; }
        public string Version { get; set; }
        /// <summary>
        /// Flags like this one are strings rather than bool, so an unset value is null, which is
        /// distinct from text such as "False", and every reader must decide how to treat null,
        /// empty and differently cased text.
        /// </summary>
        public string AllowAnonomous { get; set; }
        public string AllowSharePointDesignertobeusedinthisWebApplication { get; set; }
        public string AllowSiteCollectionAdministratorstoDetachPages { get; set; }
        public string AllowSiteCollectionAdministratorstoCustomizeMasterPagesandLayoutPages { get; set; }
        public string AllowSiteCollectionAdministratorstoseetheURLStructureoftheirWebSite { get; set; }
        public string AllowWebPartsToCommunicate { get; set; }
        public string AllowAccessToWebPartCatalog { get; set; }
        public string AllowContributorsToEditScriptableWebParts { get; set; }
        public string AllowClientObjectModelRequiresUserRemoteAPIsPermission { get; set; }
        public string AllowUseBasicAuthentication { get; set; }
        public string AuthenticationMode { get; set; }
        public string AuthenticationProvider { get; set; }
        public string AlertsEnabled { get; set; }
        public string AlertsLimited { get; set; }
        public string BlogAPIEnabled { get; set; }
        public string BlogAPIAuthenticationEnabled { get; set; }
        public string BlockedFileTypes { get; set; }
        public string ChangeLogExpirationEnabled { get; set; }
        public string DataRetrievalService { get; set; }
        public string DefaultTimeZone { get; set; }
        public string DefaultQuotaTemplate { get; set; }
        public string DefaultServerComment { get; set; }
        public string DisableCoauthoring { get; set; }
        public string DiskSizeRequired { get; set; }
        public string DocumentLibraryCalloutOfficeWebAppPreviewersDisabled { get; set; }
        public string DataSouceTimeout { get; set; }
        /// <summary>
        /// The hour, minute and duration of the daily window are three separate strings, and none
        /// is range-checked here, so a value such as "25" for the hour is stored as given.
        /// </summary>
        public string DailyUnthrottledOperationsHour { get; set; }
        public string DailyUnthrottledOperationsMinute { get; set; }
        public string DailyUnthrottledOperationsDuration { get; set; }
        public string EmailToNoPermissionWorkflowParticipantsEnabled { get; set; }
        public string EventLogRetentionPeriod { get; set; }
        public string EmailFromAddress { get; set; }
        public string EmailReplyToAddress { get; set; }
        public string EnableClientIntegration { get; set; }
        public string ExternalWorkflowParticipantsEnabled { get; set; }
        public string ForceseekEnabled { get; set; }
        public string HostName { get; set; }
        public string IncomingEmailServerAddress { get; set; }
        public string InheritDataRetrievalSettings { get; set; }
        public string IsAdministrationWebApplication { get; set; }
        public string InheritCentralAdministrationApplicationSettings { get; set; }
        public string LimitResponseSize { get; set; }
        /// <summary>
        /// Thresholds, limits and sizes are text as well; comparing them as strings goes character
        /// by character, so "5000" sorts after "20000", and a numeric comparison needs each value
        /// parsed first.
        /// </summary>
        public string ListViewThreshold { get; set; }
        public string ListViewThresholdforAuditorsandAdministrators { get; set; }
        public string ListViewLookupThreshold { get; set; }
        public string MaximumUploadSize { get; set; }
        public string MaximumAlerts { get; set; }
        public string MaximumUniquePermissionsPerList { get; set; }
        public string MaxSizeForSelfServiceEvalSiteCreationMB { get; set; }
        public string MaxQueryLookupFields { get; set; }
        public string NeedsUpgrade { get; set; }
        public string NumberofNotificationBeforeDeletion { get; set; }
        public string ObjectModelOverride { get; set; }
        public string OutboundMailReplyToAddress { get; set; }
        public string OutboundMailSenderAddress { get; set; }
        public string OutboundMmsServiceAccount { get; set; }
        public string OutboundSmsServiceAccount { get; set; }
        public string PresenseEnabled { get; set; }
        public string PortNumber { get; set; }
        public string ReadOnlyMaintenanceLink { get; set; }
        public string RSSFeedsEnabled { get; set; }
        public string RecycleBinEnabled { get; set; }
        public string RecycleBinCleanUpEnabled { get; set; }
        public string RecycleBinRetentionPeriod { get; set; }
        public string RequireSecondaryContact { get; set; }
        public string RenderingFromMetainfoEnable { get; set; }
        public string SecurityValidationEnabled { get; set; }
        public string SecurityValidationExpires { get; set; }
        public string SecurityValidationTimeout { get; set; }
        public string ScopeExternalConnectionsToSiteSubscriptions { get; set; }
        public string SendLoginCredentialsByEmail { get; set; }
        public string SecondStageRecycleBinQuota { get; set; }
        public string ServiceEnabled { get; set; }
        public string SendUnusedSiteCollectionEmailNotification { get; set; }
        public string SendNotificationsAfter { get; set; }
        public string SelfServiceSiteCreatingEnabled { get; set; }
        public string SelfServiceCreationParentSiteUrl { get; set; }
        public string SelfServiceCreationQuotaTemplate { get; set; }
        public string SelfServiceSiteCustomFormUrl { get; set; }
        public string SendSiteUpgradeEmails { get; set; }
        public string SendUnusedSiteCollectionNotifications { get; set; }
        public string ServiceApplicationProxyGroupName { get; set; }
        public string ShowStartASiteMenuItem { get; set; }
        /// <summary>
        /// Counts are stored as text, so totals across rows need parsing; a null or non-numeric
        /// value has no defined number here.
        /// </summary>
        public string SiteDataServersCount { get; set; }
        public string SitesCount { get; set; }
        public string Status { get; set; }
        public string StorageMetricsProcessingDuration { get; set; }
        /// <summary>
        /// Holds an HTML fragment as plain text, unchanged by this class.
        /// </summary>
        public string SuiteBarBrandingElementHtml { get; set; }
        public string TypeName { get; set; }
        public string UnthrottledPrivilegedOperationWindowEnabled { get; set; }
        public string UnusedSiteNotificationPeriod { get; set; }
        public string UpgradeEvalSitesRetentionDays { get; set; }
        public string UpgradeMaintenanceLink { get; set; }
        public string UpgradeReminderDelay { get; set; }
        public string UseClaimsAuthentication { get; set; }
        public string UseExternalUrlZoneForAlerts { get; set; }
        public string UpdateSupportEnabled { get; set; }
        public string UserDefinedWorkflowsEnabled { get; set; }
        public string UserPhotoErrorExpiration { get; set; }
        public string UserPhotoExpiration { get; set; }
        public string UserPhotoImportEnabled { get; set; }
        public string UserPhotoOnlineImportEnabled { get; set; }
        public string UseSecuritySocketLayer { get; set; }
        public string UnconfirmedSiteCollectionDeletionEnabled { get; set; }
        public string WebServiceName { get; set; }
        public string UserPermission { get; set; }
        /// <summary>
        /// The application pool's name, display name, account and version are flattened into
        /// prefixed columns on this row instead of a separate type.
        /// </summary>
        public string ApplicationPool_Name { get; set; }
        public string ApplicationPool_DisplayName { get; set; }
        public string ApplicationPool_UserName { get; set; }
        public string ApplicationPool_Version { get; set; }


        /// <summary>
        /// Child content databases; virtual, so a derived type can override how it is obtained, and
        /// like any auto-property it is null until assigned, so check before iterating.
        /// </summary>
        public virtual List<ContentDatabase> ContentDBs { get; set; }

        /// <summary>
        /// Features of this application; each WebApplicationFeature refers back through its own
        /// WebApplication property, so both sides describe the same link.
        /// </summary>
        public virtual List<WebApplicationFeature> Features { get; set; }

        /// <summary>
        /// Site pages of this application, null until assigned like the other lists.
        /// </summary>
        public virtual List<SitePage> SitePages { get; set; }
    }
}
