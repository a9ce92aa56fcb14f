namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Linq;
    using Pelvera.SPInsight.Core.Models.DataModels;
    using Pelvera.Windows.Application.Logging;

    /// <summary>
    /// Web application view model
    /// </summary>
    public class WebApplicationViewModel
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="WebApplicationViewModel" /> class.
        /// </summary>
        /// <param name="webApp">The web application.</param>
        public WebApplicationViewModel(WebApplication webApp)
        {
            // Every property is copied as text. Any exception from the source stops the copying at
            // that line. Properties assigned before the failure keep their values, and the rest
            // stay null.
            try
            {
                // If webApp is null, this first access throws, and the object is left with every
                // property null.
                this.Title = webApp.Title;
                this.AlertsEnabled = webApp.AlertsEnabled;
                this.AlertsLimited = webApp.AlertsLimited;
                this.AllowAccessToWebPartCatalog = webApp.AllowAccessToWebPartCatalog;
                this.AllowAnonomous = webApp.AllowAnonomous;
                this.AllowClientObjectModelRequiresUserRemoteAPIsPermission = webApp.AllowClientObjectModelRequiresUserRemoteAPIsPermission;
                this.AllowContributorsToEditScriptableWebParts = webApp.AllowContributorsToEditScriptableWebParts;
                this.AllowSharePointDesignertobeusedinthisWebApplication = webApp.AllowSharePointDesignertobeusedinthisWebApplication;
                this.AllowSiteCollectionAdministratorstoCustomizeMasterPagesandLayoutPages = webApp.AllowSiteCollectionAdministratorstoCustomizeMasterPagesandLayoutPages;
                this.AllowSiteCollectionAdministratorstoDetachPages = webApp.AllowSiteCollectionAdministratorstoDetachPages;
                this.AllowSiteCollectionAdministratorstoseetheURLStructureoftheirWebSite = webApp.AllowSiteCollectionAdministratorstoseetheURLStructureoftheirWebSite;
                this.AllowUseBasicAuthentication = webApp.AllowUseBasicAuthentication;
                this.AllowWebPartsToCommunicate = webApp.AllowWebPartsToCommunicate;
                // The application pool values are copied here in the same run as the other
                // settings. A failure earlier in the sequence leaves them null, even if the pool
                // data itself was available.
                this.ApplicationPool_DisplayName = webApp.ApplicationPool_DisplayName;
                this.ApplicationPool_Name = webApp.ApplicationPool_Name;
                this.ApplicationPool_UserName = webApp.ApplicationPool_UserName;
                this.ApplicationPool_Version = webApp.ApplicationPool_Version;
                this.AuthenticationMode = webApp.AuthenticationMode;
                this.AuthenticationProvider = webApp.AuthenticationProvider;
                this.BlockedFileTypes = webApp.BlockedFileTypes;
                this.BlogAPIAuthenticationEnabled = webApp.BlogAPIAuthenticationEnabled;
                this.BlogAPIEnabled = webApp.BlogAPIEnabled;
                this.ChangeLogExpirationEnabled = webApp.ChangeLogExpirationEnabled;
                // Hour, minute and duration are separate text values. No combined time is built
                // from them here, so a consumer that needs one must parse and join them itself.
                this.DailyUnthrottledOperationsDuration = webApp.DailyUnthrottledOperationsDuration;
                this.DailyUnthrottledOperationsHour = webApp.DailyUnthrottledOperationsHour;
                this.DailyUnthrottledOperationsMinute = webApp.DailyUnthrottledOperationsMinute;
                this.DataRetrievalService = webApp.DataRetrievalService;
                this.DataSouceTimeout = webApp.DataSouceTimeout;
                this.DefaultQuotaTemplate = webApp.DefaultQuotaTemplate;
                this.DefaultServerComment = webApp.DefaultServerComment;
                this.DefaultTimeZone = webApp.DefaultTimeZone;
                this.DisableCoauthoring = webApp.DisableCoauthoring;
                this.DiskSizeRequired = webApp.DiskSizeRequired;
                this.DocumentLibraryCalloutOfficeWebAppPreviewersDisabled = webApp.DocumentLibraryCalloutOfficeWebAppPreviewersDisabled;
                this.EmailFromAddress = webApp.EmailFromAddress;
                this.EmailReplyToAddress = webApp.EmailReplyToAddress;
                this.EmailToNoPermissionWorkflowParticipantsEnabled = webApp.EmailToNoPermissionWorkflowParticipantsEnabled;
                this.EnableClientIntegration = webApp.EnableClientIntegration;
                this.EventLogRetentionPeriod = webApp.EventLogRetentionPeriod;
                this.ExternalWorkflowParticipantsEnabled = webApp.ExternalWorkflowParticipantsEnabled;
                this.ForceseekEnabled = webApp.ForceseekEnabled;
                this.HostName = webApp.HostName;
                this.IncomingEmailServerAddress = webApp.IncomingEmailServerAddress;
                this.InheritCentralAdministrationApplicationSettings = webApp.InheritCentralAdministrationApplicationSettings;
                this.InheritDataRetrievalSettings = webApp.InheritDataRetrievalSettings;
                this.IsAdministrationWebApplication = webApp.IsAdministrationWebApplication;
                this.LimitResponseSize = webApp.LimitResponseSize;
                this.ListViewLookupThreshold = webApp.ListViewLookupThreshold;
                this.ListViewThreshold = webApp.ListViewThreshold;
                this.ListViewThresholdforAuditorsandAdministrators = webApp.ListViewThresholdforAuditorsandAdministrators;
                this.MaximumAlerts = webApp.MaximumAlerts;
                this.MaximumUniquePermissionsPerList = webApp.MaximumUniquePermissionsPerList;
                this.MaximumUploadSize = webApp.MaximumUploadSize;
                this.MaxQueryLookupFields = webApp.MaxQueryLookupFields;
                this.MaxSizeForSelfServiceEvalSiteCreationMB = webApp.MaxSizeForSelfServiceEvalSiteCreationMB;
                this.NeedsUpgrade = webApp.NeedsUpgrade;
                this.NumberofNotificationBeforeDeletion = webApp.NumberofNotificationBeforeDeletion;
                this.ObjectModelOverride = webApp.ObjectModelOverride;
                this.OutboundMailReplyToAddress = webApp.OutboundMailReplyToAddress;
                this.OutboundMailSenderAddress = webApp.OutboundMailSenderAddress;
                this.OutboundMmsServiceAccount = webApp.OutboundMmsServiceAccount;
                this.OutboundSmsServiceAccount = webApp.OutboundSmsServiceAccount;
                this.PortNumber = webApp.PortNumber;
                this.PresenseEnabled = webApp.PresenseEnabled;
                this.ReadOnlyMaintenanceLink = webApp.ReadOnlyMaintenanceLink;
                this.RecycleBinCleanUpEnabled = webApp.RecycleBinCleanUpEnabled;
                this.RecycleBinEnabled = webApp.RecycleBinEnabled;
                this.RecycleBinRetentionPeriod = webApp.RecycleBinRetentionPeriod;
                this.RenderingFromMetainfoEnable = webApp.RenderingFromMetainfoEnable;
                this.RequireSecondaryContact = webApp.RequireSecondaryContact;
                this.RSSFeedsEnabled = webApp.RSSFeedsEnabled;
                this.ScopeExternalConnectionsToSiteSubscriptions = webApp.ScopeExternalConnectionsToSiteSubscriptions;
                this.SecondStageRecycleBinQuota = webApp.SecondStageRecycleBinQuota;
                this.SecurityValidationEnabled = webApp.SecurityValidationEnabled;
                this.SecurityValidationExpires = webApp.SecurityValidationExpires;
                this.SecurityValidationTimeout = webApp.SecurityValidationTimeout;
                this.SelfServiceCreationParentSiteUrl = webApp.SelfServiceCreationParentSiteUrl;
                this.SelfServiceCreationQuotaTemplate = webApp.SelfServiceCreationQuotaTemplate;
                this.SelfServiceSiteCreatingEnabled = webApp.SelfServiceSiteCreatingEnabled;
                this.SelfServiceSiteCustomFormUrl = webApp.SelfServiceSiteCustomFormUrl;
                this.SendLoginCredentialsByEmail = webApp.SendLoginCredentialsByEmail;
                this.SendNotificationsAfter = webApp.SendNotificationsAfter;
                this.SendSiteUpgradeEmails = webApp.SendSiteUpgradeEmails;
                this.SendUnusedSiteCollectionEmailNotification = webApp.SendUnusedSiteCollectionEmailNotification;
                this.SendUnusedSiteCollectionNotifications = webApp.SendUnusedSiteCollectionNotifications;
                this.ServiceApplicationProxyGroupName = webApp.ServiceApplicationProxyGroupName;
                this.ServiceEnabled = webApp.ServiceEnabled;
                this.ShowStartASiteMenuItem = webApp.ShowStartASiteMenuItem;
                this.SiteDataServersCount = webApp.SiteDataServersCount;
                this.SitesCount = webApp.SitesCount;
                this.Status = webApp.Status;
                this.StorageMetricsProcessingDuration = webApp.StorageMetricsProcessingDuration;
                this.SuiteBarBrandingElementHtml = webApp.SuiteBarBrandingElementHtml;
                this.TypeName = webApp.TypeName;
                this.UnconfirmedSiteCollectionDeletionEnabled = webApp.UnconfirmedSiteCollectionDeletionEnabled;
                this.UnthrottledPrivilegedOperationWindowEnabled = webApp.UnthrottledPrivilegedOperationWindowEnabled;
                this.UnusedSiteNotificationPeriod = webApp.UnusedSiteNotificationPeriod;
                this.UpdateSupportEnabled = webApp.UpdateSupportEnabled;
                this.UpgradeEvalSitesRetentionDays = webApp.UpgradeEvalSitesRetentionDays;
                this.UpgradeMaintenanceLink = webApp.UpgradeMaintenanceLink;
                this.UpgradeReminderDelay = webApp.UpgradeReminderDelay;
                this.UseClaimsAuthentication = webApp.UseClaimsAuthentication;
                this.UseExternalUrlZoneForAlerts = webApp.UseExternalUrlZoneForAlerts;
                this.UserDefinedWorkflowsEnabled = webApp.UserDefinedWorkflowsEnabled;
                this.UserPermission = webApp.UserPermission;
                this.UserPhotoErrorExpiration = webApp.UserPhotoErrorExpiration;
                this.UserPhotoExpiration = webApp.UserPhotoExpiration;
                this.UserPhotoImportEnabled = webApp.UserPhotoImportEnabled;
                this.UserPhotoOnlineImportEnabled = webApp.UserPhotoOnlineImportEnabled;
                this.UseSecuritySocketLayer = webApp.UseSecuritySocketLayer;
                this.Version = webApp.Version;
                this.WebServiceName = webApp.WebServiceName;
            }
            catch (Exception ex)
            {
                // The error is logged and not rethrown, so construction always returns an object.
                // Callers cannot tell a partly filled instance from a complete one, except by
                // checking for null properties.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationViewModel", "WebApplicationViewModel", ex);
            }
        }

        /// <summary>
        /// Gets or sets the title.
        /// </summary>
        /// <value>The title.</value>
        public string Title { get; set; }

        /// <summary>
        /// Gets or sets the version.
        /// </summary>
        /// <value>The version.</value>
        public string Version { get; set; }

        /// <summary>
        /// Gets or sets the allow anonomous.
        /// </summary>
        /// <value>The allow anonomous.</value>
        [DisplayName("Allow Anonomous")]
        public string AllowAnonomous { get; set; }

        /// <summary>
        /// Gets or sets the allow share point designer in this web application.
        /// </summary>
        /// <value>The allow share point designer in this web application.</value>
        [DisplayName("Allow SharePoint designer in this Web application")]
        public string AllowSharePointDesignertobeusedinthisWebApplication { get; set; }

        /// <summary>
        /// Gets or sets the allow site collection administratorsto detach pages.
        /// </summary>
        /// <value>The allow site collection administratorsto detach pages.</value>
        [DisplayName("Allow site collection administrators to detach pages")]
        public string AllowSiteCollectionAdministratorstoDetachPages { get; set; }

        /// <summary>
        /// Gets or sets the allow site collection administratorsto customize master pages and layout pages.
        /// </summary>
        /// <value>The allow site collection administratorsto customize master pages and layout pages.</value>
        [DisplayName("Allow site collection administrators to customize master pages and layout pages")]
        public string AllowSiteCollectionAdministratorstoCustomizeMasterPagesandLayoutPages { get; set; }

        /// <summary>
        /// Gets or sets the allow site collection administratorsto seetheurlstructureoftheir web site.
        /// </summary>
        /// <value>The allow site collection administratorsto seetheurlstructureoftheir web site.</value>
        [DisplayName("Allow site collection administrators to see the URL structure of Web site")]
        public string AllowSiteCollectionAdministratorstoseetheURLStructureoftheirWebSite { get; set; }

        /// <summary>
        /// Gets or sets the allow web parts to communicate.
        /// </summary>
        /// <value>The allow web parts to communicate.</value>
        [DisplayName("Allow Web Parts to communicate")]
        public string AllowWebPartsToCommunicate { get; set; }

        /// <summary>
        /// Gets or sets the allow access to web part catalog.
        /// </summary>
        /// <value>The allow access to web part catalog.</value>
        [DisplayName("Allow access to Web Part catalog")]
        public string AllowAccessToWebPartCatalog { get; set; }

        /// <summary>
        /// Gets or sets the allow contributors to edit scriptable web parts.
        /// </summary>
        /// <value>The allow contributors to edit scriptable web parts.</value>
        [DisplayName("Allow contributors to edit scrip table Web Parts")]
        public string AllowContributorsToEditScriptableWebParts { get; set; }

        /// <summary>
        /// Gets or sets the allow client object model requires user remote APIs permission.
        /// </summary>
        /// <value>The allow client object model requires user remote APIs permission.</value>
        [DisplayName("Allow client object model requires user remote APIs permission")]
        public string AllowClientObjectModelRequiresUserRemoteAPIsPermission { get; set; }

        /// <summary>
        /// Gets or sets the allow use basic authentication.
        /// </summary>
        /// <value>The allow use basic authentication.</value>
        [DisplayName("Allow use basic authentication")]
        public string AllowUseBasicAuthentication { get; set; }

        /// <summary>
        /// Gets or sets the authentication mode.
        /// </summary>
        /// <value>The authentication mode.</value>
        [DisplayName("Authentication mode")]
        public string AuthenticationMode { get; set; }

        /// <summary>
        /// Gets or sets the authentication provider.
        /// </summary>
        /// <value>The authentication provider.</value>
        [DisplayName("Authentication provider")]
        public string AuthenticationProvider { get; set; }

        /// <summary>
        /// Gets or sets the alerts enabled.
        /// </summary>
        /// <value>The alerts enabled.</value>
        [DisplayName("Alerts enabled")]
        public string AlertsEnabled { get; set; }

        /// <summary>
        /// Gets or sets the alerts limited.
        /// </summary>
        /// <value>The alerts limited.</value>
        [DisplayName("Alerts limited")]
        public string AlertsLimited { get; set; }

        /// <summary>
        /// Gets or sets the blog API enabled.
        /// </summary>
        /// <value>The blog API enabled.</value>
        [DisplayName("Blog API Enabled")]
        public string BlogAPIEnabled { get; set; }

        /// <summary>
        /// Gets or sets the blog API authentication enabled.
        /// </summary>
        /// <value>The blog API authentication enabled.</value>
        [DisplayName("Blog API authentication enabled")]
        public string BlogAPIAuthenticationEnabled { get; set; }

        /// <summary>
        /// Gets or sets the blocked file types.
        /// </summary>
        /// <value>The blocked file types.</value>
        [DisplayName("Blocked file types")]
        public string BlockedFileTypes { get; set; }

        /// <summary>
        /// Gets or sets the change log expiration enabled.
        /// </summary>
        /// <value>The change log expiration enabled.</value>
        [DisplayName("Change log expiration enabled")]
        public string ChangeLogExpirationEnabled { get; set; }

        /// <summary>
        /// Gets or sets the data retrieval service.
        /// </summary>
        /// <value>The data retrieval service.</value>
        [DisplayName("Data retrieval service")]
        public string DataRetrievalService { get; set; }

        /// <summary>
        /// Gets or sets the default time zone.
        /// </summary>
        /// <value>The default time zone.</value>
        [DisplayName("Default time zone")]
        public string DefaultTimeZone { get; set; }

        /// <summary>
        /// Gets or sets the default quota template.
        /// </summary>
        /// <value>The default quota template.</value>
        [DisplayName("Default quota template")]
        public string DefaultQuotaTemplate { get; set; }

        /// <summary>
        /// Gets or sets the default server comment.
        /// </summary>
        /// <value>The default server comment.</value>
        [DisplayName("Default server comment")]
        public string DefaultServerComment { get; set; }

        /// <summary>
        /// Gets or sets the disable co authoring.
        /// </summary>
        /// <value>The disable co authoring.</value>
        [DisplayName("Disable co authoring")]
        public string DisableCoauthoring { get; set; }

        /// <summary>
        /// Gets or sets the size of the disk.
        /// </summary>
        /// <value>The size of the disk.</value>
        [DisplayName("Disk size required")]
        public string DiskSizeRequired { get; set; }

        /// <summary>
        /// Gets or sets the document library callout office web app previewers disabled.
        /// </summary>
        /// <value>The document library callout office web app previewers disabled.</value>
        [DisplayName("Document library callout office Web app pre viewers disabled")]
        public string DocumentLibraryCalloutOfficeWebAppPreviewersDisabled { get; set; }

        /// <summary>
        /// Gets or sets the data souce timeout.
        /// </summary>
        /// <value>The data souce timeout.</value>
        [DisplayName("Data souce timeout")]
        public string DataSouceTimeout { get; set; }

        /// <summary>
        /// Gets or sets the daily unthrottled operations hour.
        /// </summary>
        /// <value>The daily unthrottled operations hour.</value>
        [DisplayName("Daily unthrottled operations hour")]
        public string DailyUnthrottledOperationsHour { get; set; }

        /// <summary>
        /// Gets or sets the daily unthrottled operations minute.
        /// </summary>
        /// <value>The daily unthrottled operations minute.</value>
        [DisplayName("Daily unthrottled operations minute")]
        public string DailyUnthrottledOperationsMinute { get; set; }

        /// <summary>
        /// Gets or sets the daily unthrottled operations duration.
        /// </summary>
        /// <value>The daily unthrottled operations duration.</value>
        [DisplayName("Daily unthrottled operations duration")]
        public string DailyUnthrottledOperationsDuration { get; set; }

        /// <summary>
        /// Gets or sets the email to no permission workflow participants enabled.
        /// </summary>
        /// <value>The email to no permission workflow participants enabled.</value>
        [DisplayName("Email to no permission Workflow participants enabled")]
        public string EmailToNoPermissionWorkflowParticipantsEnabled { get; set; }

        /// <summary>
        /// Gets or sets the event log retention period.
        /// </summary>
        /// <value>The event log retention period.</value>
        [DisplayName("Event log retention period")]
        public string EventLogRetentionPeriod { get; set; }

        /// <summary>
        /// Gets or sets the email from address.
        /// </summary>
        /// <value>The email from address.</value>
        [DisplayName("Email from address")]
        public string EmailFromAddress { get; set; }

        /// <summary>
        /// Gets or sets the email reply to address.
        /// </summary>
        /// <value>The email reply to address.</value>
        [DisplayName("Email reply to address")]
        public string EmailReplyToAddress { get; set; }

        /// <summary>
        /// Gets or sets the enable client integration.
        /// </summary>
        /// <value>The enable client integration.</value>
        [DisplayName("Enable client integration")]
        public string EnableClientIntegration { get; set; }

        /// <summary>
        /// Gets or sets the external workflow participants enabled.
        /// </summary>
        /// <value>The external workflow participants enabled.</value>
        [DisplayName("External Workflow participants enabled")]
        public string ExternalWorkflowParticipantsEnabled { get; set; }

        /// <summary>
        /// Gets or sets the forceseek enabled.
        /// </summary>
        /// <value>The forceseek enabled.</value>
        [DisplayName("Force seek enabled")]
        public string ForceseekEnabled { get; set; }

        /// <summary>
        /// Gets or sets the name of the host.
        /// </summary>
        /// <value>The name of the host.</value>
        [DisplayName("Host Name")]
        public string HostName { get; set; }

        /// <summary>
        /// Gets or sets the incoming email server address.
        /// </summary>
        /// <value>The incoming email server address.</value>
        [DisplayName("Incoming email server address")]
        public string IncomingEmailServerAddress { get; set; }

        /// <summary>
        /// Gets or sets the inherit data retrieval settings.
        /// </summary>
        /// <value>The inherit data retrieval settings.</value>
        [DisplayName("Inherit data retrieval settings")]
        public string InheritDataRetrievalSettings { get; set; }

        /// <summary>
        /// Gets or sets the is administration web application.
        /// </summary>
        /// <value>The is administration web application.</value>
        [DisplayName("Is Administration Web application")]
        public string IsAdministrationWebApplication { get; set; }

        /// <summary>
        /// Gets or sets the inherit central administration application settings.
        /// </summary>
        /// <value>The inherit central administration application settings.</value>
        [DisplayName("Inherit central administration application settings")]
        public string InheritCentralAdministrationApplicationSettings { get; set; }

        /// <summary>
        /// Gets or sets the limit response size.
        /// </summary>
        /// <value>The limit response size.</value>
        [DisplayName("Limit response size")]
        public string LimitResponseSize { get; set; }

        /// <summary>
        /// Gets or sets the list view threshold.
        /// </summary>
        /// <value>The list view threshold.</value>
        [DisplayName("List view threshold")]
        public string ListViewThreshold { get; set; }

        /// <summary>
        /// Gets or sets the list viewthresholdforauditorsandadministrators.
        /// </summary>
        /// <value>The list viewthresholdforauditorsandadministrators.</value>
        [DisplayName("List view threshold for auditors and administrators")]
        public string ListViewThresholdforAuditorsandAdministrators { get; set; }

        /// <summary>
        /// Gets or sets the list view lookup threshold.
        /// </summary>
        /// <value>The list view lookup threshold.</value>
        [DisplayName("List view lookup threshold")]
        public string ListViewLookupThreshold { get; set; }

        /// <summary>
        /// Gets or sets the maximum upload size.
        /// </summary>
        /// <value>The maximum upload size.</value>
        [DisplayName("Maximum upload size")]
        public string MaximumUploadSize { get; set; }

        /// <summary>
        /// Gets or sets the maximum alerts.
        /// </summary>
        /// <value>The maximum alerts.</value>
        [DisplayName("Maximum alerts")]
        public string MaximumAlerts { get; set; }

        /// <summary>
        /// Gets or sets the maximum unique permissions per list.
        /// </summary>
        /// <value>The maximum unique permissions per list.</value>
        [DisplayName("Maximum unique permissions per list")]
        public string MaximumUniquePermissionsPerList { get; set; }

        /// <summary>
        /// Gets or sets the maximum size for self service eval site creation MB.
        /// </summary>
        /// <value>The maximum size for self service eval site creation MB.</value>
        [DisplayName("Max size for self service eval site creation MB")]
        public string MaxSizeForSelfServiceEvalSiteCreationMB { get; set; }

        /// <summary>
        /// Gets or sets the maximum query lookup fields.
        /// </summary>
        /// <value>The maximum query lookup fields.</value>
        [DisplayName("Max query LookupFields")]
        public string MaxQueryLookupFields { get; set; }

        /// <summary>
        /// Gets or sets the needs upgrade.
        /// </summary>
        /// <value>The needs upgrade.</value>
        [DisplayName("Needs Upgrade")]
        public string NeedsUpgrade { get; set; }

        /// <summary>
        /// Gets or sets the numberof notification before deletion.
        /// </summary>
        /// <value>The numberof notification before deletion.</value>
        [DisplayName("Number of notification before deletion")]
        public string NumberofNotificationBeforeDeletion { get; set; }

        /// <summary>
        /// Gets or sets the object model override.
        /// </summary>
        /// <value>The object model override.</value>
        [DisplayName("Object model override")]
        public string ObjectModelOverride { get; set; }

        /// <summary>
        /// Gets or sets the outbound mail reply to address.
        /// </summary>
        /// <value>The outbound mail reply to address.</value>
        [DisplayName("Outbound mail reply to address")]
        public string OutboundMailReplyToAddress { get; set; }

        /// <summary>
        /// Gets or sets the outbound mail sender address.
        /// </summary>
        /// <value>The outbound mail sender address.</value>
        [DisplayName("Outbound mail sender address")]
        public string OutboundMailSenderAddress { get; set; }

        /// <summary>
        /// Gets or sets the outbound MMS service account.
        /// </summary>
        /// <value>The outbound MMS service account.</value>
        [DisplayName("Outbound Mms service account")]
        public string OutboundMmsServiceAccount { get; set; }

        /// <summary>
        /// Gets or sets the outbound SMS service account.
        /// </summary>
        /// <value>The outbound SMS service account.</value>
        [DisplayName("Outbound Sms service account")]
        public string OutboundSmsServiceAccount { get; set; }

        /// <summary>
        /// Gets or sets the presense enabled.
        /// </summary>
        /// <value>The presense enabled.</value>
        [DisplayName("Presense enabled")]
        public string PresenseEnabled { get; set; }

        /// <summary>
        /// Gets or sets the port number.
        /// </summary>
        /// <value>The port number.</value>
        [DisplayName("Port Number")]
        public string PortNumber { get; set; }

        /// <summary>
        /// Gets or sets the read only maintenance link.
        /// </summary>
        /// <value>The read only maintenance link.</value>
        [DisplayName("ReadOnly maintenance link")]
        public string ReadOnlyMaintenanceLink { get; set; }

        /// <summary>
        /// Gets or sets the RSS feeds enabled.
        /// </summary>
        /// <value>The RSS feeds enabled.</value>
        [DisplayName("RSS feeds enabled")]
        public string RSSFeedsEnabled { get; set; }

        /// <summary>
        /// Gets or sets the recycle bin enabled.
        /// </summary>
        /// <value>The recycle bin enabled.</value>
        [DisplayName("RecycleBin enabled")]
        public string RecycleBinEnabled { get; set; }

        /// <summary>
        /// Gets or sets the recycle bin clean up enabled.
        /// </summary>
        /// <value>The recycle bin clean up enabled.</value>
        [DisplayName("RecycleBin cleanUp enabled")]
        public string RecycleBinCleanUpEnabled { get; set; }

        /// <summary>
        /// Gets or sets the recycle bin retention period.
        /// </summary>
        /// <value>The recycle bin retention period.</value>
        [DisplayName("RecycleBin retention period")]
        public string RecycleBinRetentionPeriod { get; set; }

        /// <summary>
        /// Gets or sets the require secondary contact.
        /// </summary>
        /// <value>The require secondary contact.</value>
        [DisplayName("Require secondary contact")]
        public string RequireSecondaryContact { get; set; }

        /// <summary>
        /// Gets or sets the rendering from metainfo enable.
        /// </summary>
        /// <value>The rendering from metainfo enable.</value>
        [DisplayName("Rendering from meta info enable")]
        public string RenderingFromMetainfoEnable { get; set; }

        /// <summary>
        /// Gets or sets the security validation enabled.
        /// </summary>
        /// <value>The security validation enabled.</value>
        [DisplayName("Security validation enabled")]
        public string SecurityValidationEnabled { get; set; }

        /// <summary>
        /// Gets or sets the security validation expires.
        /// </summary>
        /// <value>The security validation expires.</value>
        [DisplayName("Security validation expires")]
        public string SecurityValidationExpires { get; set; }

        /// <summary>
        /// Gets or sets the security validation timeout.
        /// </summary>
        /// <value>The security validation timeout.</value>
        [DisplayName("Security validation timeout")]
        public string SecurityValidationTimeout { get; set; }

        /// <summary>
        /// Gets or sets the scope external connections to site subscriptions.
        /// </summary>
        /// <value>The scope external connections to site subscriptions.</value>
        [DisplayName("Scope external connections to site subscriptions")]
        public string ScopeExternalConnectionsToSiteSubscriptions { get; set; }

        /// <summary>
        /// Gets or sets the send login credentials by email.
        /// </summary>
        /// <value>The send login credentials by email.</value>
        [DisplayName("Send login credentials by email")]
        public string SendLoginCredentialsByEmail { get; set; }

        /// <summary>
        /// Gets or sets the second stage recycle bin quota.
        /// </summary>
        /// <value>The second stage recycle bin quota.</value>
        [DisplayName("Second stage recyclebin quota")]
        public string SecondStageRecycleBinQuota { get; set; }

        /// <summary>
        /// Gets or sets the service enabled.
        /// </summary>
        /// <value>The service enabled.</value>
        [DisplayName("Service enabled")]
        public string ServiceEnabled { get; set; }

        /// <summary>
        /// Gets or sets the send unused site collection email notification.
        /// </summary>
        /// <value>The send unused site collection email notification.</value>
        [DisplayName("Send unused site collection email notification")]
        public string SendUnusedSiteCollectionEmailNotification { get; set; }

        /// <summary>
        /// Gets or sets the send notifications after.
        /// </summary>
        /// <value>The send notifications after.</value>
        [DisplayName("Send notifications after")]
        public string SendNotificationsAfter { get; set; }

        /// <summary>
        /// Gets or sets the self service site creating enabled.
        /// </summary>
        /// <value>The self service site creating enabled.</value>
        [DisplayName("Self service site creating enabled")]
        public string SelfServiceSiteCreatingEnabled { get; set; }

        /// <summary>
        /// Gets or sets the self service creation parent site URL.
        /// </summary>
        /// <value>The self service creation parent site URL.</value>
        [DisplayName("Self service creation parent site URL")]
        public string SelfServiceCreationParentSiteUrl { get; set; }

        /// <summary>
        /// Gets or sets the self service creation quota template.
        /// </summary>
        /// <value>The self service creation quota template.</value>
        [DisplayName("Self service creation quota template")]
        public string SelfServiceCreationQuotaTemplate { get; set; }

        /// <summary>
        /// Gets or sets the self service site custom form URL.
        /// </summary>
        /// <value>The self service site custom form URL.</value>
        [DisplayName("Self service site custom form URL")]
        public string SelfServiceSiteCustomFormUrl { get; set; }

        /// <summary>
        /// Gets or sets the send site upgrade emails.
        /// </summary>
        /// <value>The send site upgrade emails.</value>
        [DisplayName("Send site upgrade emails")]
        public string SendSiteUpgradeEmails { get; set; }

        /// <summary>
        /// Gets or sets the send unused site collection notifications.
        /// </summary>
        /// <value>The send unused site collection notifications.</value>
        [DisplayName("Send unused site collection notifications")]
        public string SendUnusedSiteCollectionNotifications { get; set; }

        /// <summary>
        /// Gets or sets the name of the service application proxy group.
        /// </summary>
        /// <value>The name of the service application proxy group.</value>
        [DisplayName("Service application proxy group name")]
        public string ServiceApplicationProxyGroupName { get; set; }

        /// <summary>
        /// Gets or sets the show start A site menu item.
        /// </summary>
        /// <value>The show start A site menu item.</value>
        [DisplayName("Show start a site menu item")]
        public string ShowStartASiteMenuItem { get; set; }

        /// <summary>
        /// Gets or sets the site data servers count.
        /// </summary>
        /// <value>The site data servers count.</value>
        [DisplayName("Site data servers count")]
        public string SiteDataServersCount { get; set; }

        /// <summary>
        /// Gets or sets the sites count.
        /// </summary>
        /// <value>The sites count.</value>
        [DisplayName("Sites count")]
        public string SitesCount { get; set; }

        /// <summary>
        /// Gets or sets the status.
        /// </summary>
        /// <value>The status.</value>
        public string Status { get; set; }

        /// <summary>
        /// Gets or sets the storage metrics processing duration.
        /// </summary>
        /// <value>The storage metrics processing duration.</value>
        [DisplayName("Storage metrics processing duration")]
        public string StorageMetricsProcessingDuration { get; set; }

        /// <summary>
        /// Gets or sets the suite bar branding element HTML.
        /// </summary>
        /// <value>The suite bar branding element HTML.</value>
        [DisplayName("Suitebar branding elementHtml")]
        public string SuiteBarBrandingElementHtml { get; set; }

        /// <summary>
        /// Gets or sets the name of the type.
        /// </summary>
        /// <value>The name of the type.</value>
        [DisplayName("Type name")]
        public string TypeName { get; set; }

        /// <summary>
        /// Gets or sets the unthrottled privileged operation window enabled.
        /// </summary>
        /// <value>The unthrottled privileged operation window enabled.</value>
        [DisplayName("Unthrottled privileged operation window enabled")]
        public string UnthrottledPrivilegedOperationWindowEnabled { get; set; }

        /// <summary>
        /// Gets or sets the unused site notification period.
        /// </summary>
        /// <value>The unused site notification period.</value>
        [DisplayName("Unused site notification period")]
        public string UnusedSiteNotificationPeriod { get; set; }

        /// <summary>
        /// Gets or sets the upgrade eval sites retention days.
        /// </summary>
        /// <value>The upgrade eval sites retention days.</value>
        [DisplayName("Upgrade eval sites retention days")]
        public string UpgradeEvalSitesRetentionDays { get; set; }

        /// <summary>
        /// Gets or sets the upgrade maintenance link.
        /// </summary>
        /// <value>The upgrade maintenance link.</value>
        [DisplayName("Upgrade maintenance link")]
        public string UpgradeMaintenanceLink { get; set; }

        /// <summary>
        /// Gets or sets the upgrade reminder delay.
        /// </summary>
        /// <value>The upgrade reminder delay.</value>
        [DisplayName("Upgrade reminder delay")]
        public string UpgradeReminderDelay { get; set; }

        /// <summary>
        /// Gets or sets the use claims authentication.
        /// </summary>
        /// <value>The use claims authentication.</value>
        [DisplayName("Use claims authentication")]
        public string UseClaimsAuthentication { get; set; }

        /// <summary>
        /// Gets or sets the use external URL zone for alerts.
        /// </summary>
        /// <value>The use external URL zone for alerts.</value>
        [DisplayName("Use external url zone for alerts")]
        public string UseExternalUrlZoneForAlerts { get; set; }

        /// <summary>
        /// Gets or sets the update support enabled.
        /// </summary>
        /// <value>The update support enabled.</value>
        [DisplayName("Update support enabled")]
        public string UpdateSupportEnabled { get; set; }

        /// <summary>
        /// Gets or sets the user defined workflows enabled.
        /// </summary>
        /// <value>The user defined workflows enabled.</value>
        [DisplayName("User defined Workflows enabled")]
        public string UserDefinedWorkflowsEnabled { get; set; }

        /// <summary>
        /// Gets or sets the user photo error expiration.
        /// </summary>
        /// <value>The user photo error expiration.</value>
        [DisplayName("User photo error expiration")]
        public string UserPhotoErrorExpiration { get; set; }

        /// <summary>
        /// Gets or sets the user photo expiration.
        /// </summary>
        /// <value>The user photo expiration.</value>
        [DisplayName("User photo expiration")]
        public string UserPhotoExpiration { get; set; }

        /// <summary>
        /// Gets or sets the user photo import enabled.
        /// </summary>
        /// <value>The user photo import enabled.</value>
        [DisplayName("User photo import enabled")]
        public string UserPhotoImportEnabled { get; set; }

        /// <summary>
        /// Gets or sets the user photo online import enabled.
        /// </summary>
        /// <value>The user photo online import enabled.</value>
        [DisplayName("User photo online import enabled")]
        public string UserPhotoOnlineImportEnabled { get; set; }

        /// <summary>
        /// Gets or sets the use security socket layer.
        /// </summary>
        /// <value>The use security socket layer.</value>
        [DisplayName("Use SecuritySocketLayer")]
        public string UseSecuritySocketLayer { get; set; }

        /// <summary>
        /// Gets or sets the unconfirmed site collection deletion enabled.
        /// </summary>
        /// <value>The unconfirmed site collection deletion enabled.</value>
        [DisplayName("Unconfirmed site collection deletion enabled")]
        public string UnconfirmedSiteCollectionDeletionEnabled { get; set; }

        /// <summary>
        /// Gets or sets the name of the web service.
        /// </summary>
        /// <value>The name of the web service.</value>
        [DisplayName("Web service name")]
        public string WebServiceName { get; set; }

        /// <summary>
        /// Gets or sets the user permission.
        /// </summary>
        /// <value>The user permission.</value>
        [DisplayName("User permission")]
        public string UserPermission { get; set; }

        /// <summary>
        /// Gets or sets the name of the application pool.
        /// </summary>
        /// <value>The name of the application pool.</value>
        [DisplayName("Application pool name")]
        public string ApplicationPool_Name { get; set; }

        /// <summary>
        /// Gets or sets the display name of the application pool.
        /// </summary>
        /// <value>The display name of the application pool.</value>
        [DisplayName("Application pool display name")]
        public string ApplicationPool_DisplayName { get; set; }

        /// <summary>
        /// Gets or sets the name of the application pool user.
        /// </summary>
        /// <value>The name of the application pool user.</value>
        [DisplayName("Application pool user name")]
        public string ApplicationPool_UserName { get; set; }

        /// <summary>
        /// Gets or sets the application pool version.
        /// </summary>
        /// <value>The application pool version.</value>
        [DisplayName("Application pool version")]
        public string ApplicationPool_Version { get; set; }
    }
}
