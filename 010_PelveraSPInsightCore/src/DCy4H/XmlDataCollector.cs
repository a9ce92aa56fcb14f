/*
 * Builds farm, web application and site collection model objects from XML documents. Each public
 * method opens a navigator over the XPathDocument it receives and reads element text through XPath
 * expressions rooted at one element name. A few values are converted to int, long, bool or Guid
 * and the rest are kept as strings. Nested collections are handed to parse helpers such as
 * ParseServers and ParseContentDatabases. Fields are filled strictly in source order inside a try
 * block, and the first exception is logged while the half-filled object is still returned, so a
 * non-null result does not mean every field was read.
 */
using System;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Communication;
using Pelvera.SPInsight.Core.Models.DataModels;
using System.Windows.Forms;
using Pelvera.Windows.Application;
using System.Xml.XPath;

namespace DCy4H
{
    internal partial class XmlDataCollector : IDataCollector
    {
        internal XmlDataCollector()
        {
            // The new BroadcastServiceCallback receives this collector during construction. The
            // collector stores no reference to the callback object, so any link between the two
            // depends on what the callback does with the instance it was given.
            new BroadcastServiceCallback(this);
        }
        #region Basic Methods

        /// <summary>
        /// Reads a Farm description and returns a Farm model. The document should contain a Farm
        /// element whose children are JobId, Id and the other scalar values, plus whatever nodes
        /// the four Parse helpers look for.
        /// </summary>
        public Farm AddFarmtoDataBase(XPathDocument document)
        {
            // Created before the try so that it can be returned even when reading fails. After a
            // failure, every property not yet reached keeps its default value.
            Farm farm = new Farm();
            try
            {
                #region Local vari
                XPathNavigator navigator;
                #endregion
                #region Inisitaling vari
                // CreateNavigator sits inside the try here, so a null document is logged and an
                // empty Farm is returned. AddSiteCollectiontoDataBase lets the same exception
                // escape to its caller.
                navigator = document.CreateNavigator();
                // There is no trailing slash, so each name below is appended with its own leading
                // slash, giving //Farm/JobId. The // prefix matches a Farm element at any depth in
                // the document, not only at the root.
                string nodepath = "//Farm";
                #endregion
                #region Assiging vari
                // Order matters because JobId, Id and the three boolean flags can each throw, and
                // the first failure skips every later assignment. Convert.ToInt32 turns "42" into
                // 42. Empty or non-numeric text throws FormatException, and a null string gives 0.
                farm.JobId = Convert.ToInt32(navigator.GetValue(nodepath + "/JobId"));
                // The Guid constructor accepts the usual forms, such as 32 hex digits with or
                // without hyphens or braces. Null throws ArgumentNullException and empty text
                // throws FormatException, so for a farm with a bad Id only JobId has been set.
                farm.Id = new Guid(navigator.GetValue(nodepath + "/Id"));
                farm.Name = navigator.GetValue(nodepath + "/Name");
                // Convert.ToBoolean on a string accepts True or False in any letter case, with
                // surrounding spaces allowed, so " true " gives true. Text such as "1" or "yes"
                // throws FormatException, and a null string gives false.
                farm.CanRenameOnRestore = Convert.ToBoolean(navigator.GetValue(nodepath + "/CanRenameOnRestore"));
                farm.CanUpgrade = Convert.ToBoolean(navigator.GetValue(nodepath + "/CanUpgrade"));
                farm.DisplayName = navigator.GetValue(nodepath + "/DisplayName");
                // DiskSizeRequired, the password-expiration days, PersistedFileChunkSize, Status
                // and Version are kept as raw text, so no numeric or format check happens for them
                // here.
                farm.DiskSizeRequired = navigator.GetValue(nodepath + "/DiskSizeRequired");
                farm.DaysBeforePasswordExpirationToSendEmail = navigator.GetValue(nodepath + "/DaysBeforePasswordExpirationToSendEmail");
                farm.IsBackwardsCompatible = Convert.ToBoolean(navigator.GetValue(nodepath + "/IsBackwardsCompatible"));
                farm.PersistedFileChunkSize = navigator.GetValue(nodepath + "/PersistedFileChunkSize");
                farm.Status = navigator.GetValue(nodepath + "/Status");
                farm.TypeName = navigator.GetValue(nodepath + "/TypeName");
                farm.Version = navigator.GetValue(nodepath + "/Version");
                // The four collection helpers receive the navigator positioned at the document
                // root, not one positioned on the Farm element, so their own expressions decide
                // which part of the document they read. They run last, so any earlier failure
                // leaves all four collections at their defaults.
                farm.Servers = ParseServers(navigator);
                farm.Services = ParseServices(navigator);
                farm.FeatureDefinitions = ParseFeatureDefinitions(navigator);
                farm.FarmSolutions = ParseFarmSolutions(navigator);
                #endregion
            }
            catch (Exception ex)
            {
                // When an inner exception exists, only its message is written. The outer message,
                // the exception type and the stack trace are not logged. The first argument labels
                // the source as StorageManager in all three readers.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager","AddFarmtoDataBase", (ex.InnerException ?? ex).Message);
            }
            // This line is reached both on success and after a logged failure, and the return
            // value alone does not tell the caller which one happened.
            return farm;
        }

        /// <summary>
        /// Reads a WebApplication description. Apart from JobId and Id, every value is stored as
        /// text, so unusual values pass through unchanged instead of failing here. Beyond those two
        /// conversions, only the lookups and the helper calls can stop the method early.
        /// </summary>
        public WebApplication AddWebApplicationtoDataBase(XPathDocument document)
        {
            // Created before the try, as in the farm reader, so a partly read object still comes
            // back when reading fails.
            WebApplication webApplication = new WebApplication();
            try
            {
                #region Local vari
                XPathNavigator navigator;
                #endregion
                #region Initialing vari
                navigator = document.CreateNavigator();
                // This prefix ends with a slash, so plain names such as Title form
                // //WebApplication/Title, which matches only a direct child. JobId and Id are
                // added with their own leading slash, producing //WebApplication//JobId. That
                // expression matches a JobId at any depth below a WebApplication element,
                // including inside nested children.
                string nodepath = "//WebApplication/";
                #endregion
                #region Assaining vari
                // This is the first statement that can throw. If the JobId text is empty or
                // non-numeric, no other property is set, and the default object is returned after
                // logging.
                webApplication.JobId = Convert.ToInt32(navigator.GetValue(nodepath + "/JobId"));
                webApplication.AllowAnonomous = navigator.GetValue(nodepath + "AllowAnonomous");
                webApplication.AllowClientObjectModelRequiresUserRemoteAPIsPermission = navigator.GetValue(nodepath + "AllowClientObjectModelRequiresUserRemoteAPIsPermission");
                webApplication.AllowUseBasicAuthentication = navigator.GetValue(nodepath + "AllowUseBasicAuthentication");
                webApplication.AuthenticationMode = navigator.GetValue(nodepath + "AuthenticationMode");
                webApplication.AuthenticationProvider = navigator.GetValue(nodepath + "AuthenticationProvider");
                // The Guid parse comes after JobId and the five text values above. A bad Id
                // therefore keeps those six values and leaves everything from Title onward at its
                // defaults.
                webApplication.Id = new Guid(navigator.GetValue(nodepath + "/Id"));
                webApplication.Title = navigator.GetValue(nodepath + "Title");
                webApplication.Version = navigator.GetValue(nodepath + "Version");
                webApplication.ChangeLogExpirationEnabled = navigator.GetValue(nodepath + "ChangeLogExpirationEnabled");
                webApplication.DefaultTimeZone = navigator.GetValue(nodepath + "DefaultTimeZone");
                webApplication.DefaultQuotaTemplate = navigator.GetValue(nodepath + "DefaultQuotaTemplate");
                webApplication.DataRetrievalService = navigator.GetValue(nodepath + "DataRetrievalService");
                webApplication.DefaultServerComment = navigator.GetValue(nodepath + "DefaultServerComment");
                webApplication.DisableCoauthoring = navigator.GetValue(nodepath + "DisableCoauthoring");
                webApplication.DiskSizeRequired = navigator.GetValue(nodepath + "DiskSizeRequired");
                webApplication.DocumentLibraryCalloutOfficeWebAppPreviewersDisabled = navigator.GetValue(nodepath + "DocumentLibraryCalloutOfficeWebAppPreviewersDisabled");
                webApplication.EmailToNoPermissionWorkflowParticipantsEnabled = navigator.GetValue(nodepath + "EmailToNoPermissionWorkflowParticipantsEnabled");
                webApplication.EventLogRetentionPeriod = navigator.GetValue(nodepath + "EventLogRetentionPeriod");
                webApplication.EnableClientIntegration = navigator.GetValue(nodepath + "EnableClientIntegration");
                webApplication.ExternalWorkflowParticipantsEnabled = navigator.GetValue(nodepath + "ExternalWorkflowParticipantsEnabled");
                webApplication.ForceseekEnabled = navigator.GetValue(nodepath + "ForceseekEnabled");
                webApplication.HostName = navigator.GetValue(nodepath + "HostName");
                webApplication.IncomingEmailServerAddress = navigator.GetValue(nodepath + "IncomingEmailServerAddress");
                webApplication.InheritDataRetrievalSettings = navigator.GetValue(nodepath + "InheritDataRetrievalSettings");
                webApplication.IsAdministrationWebApplication = navigator.GetValue(nodepath + "IsAdministrationWebApplication");
                webApplication.MaximumUploadSize = navigator.GetValue(nodepath + "MaximumUploadSize");
                webApplication.AlertsEnabled = navigator.GetValue(nodepath + "AlertsEnabled");
                webApplication.AlertsLimited = navigator.GetValue(nodepath + "AlertsLimited");
                webApplication.MaximumAlerts = navigator.GetValue(nodepath + "MaximumAlerts");
                webApplication.RSSFeedsEnabled = navigator.GetValue(nodepath + "RSSFeedsEnabled");
                webApplication.BlogAPIEnabled = navigator.GetValue(nodepath + "BlogAPIEnabled");
                webApplication.BlogAPIAuthenticationEnabled = navigator.GetValue(nodepath + "BlogAPIAuthenticationEnabled");
                webApplication.SecurityValidationEnabled = navigator.GetValue(nodepath + "SecurityValidationEnabled");
                webApplication.SecurityValidationExpires = navigator.GetValue(nodepath + "SecurityValidationExpires");
                webApplication.SecurityValidationTimeout = navigator.GetValue(nodepath + "SecurityValidationTimeout");
                webApplication.SendLoginCredentialsByEmail = navigator.GetValue(nodepath + "SendLoginCredentialsByEmail");
                // The property name and the element name differ in letter case here. XPath name
                // matching is case-sensitive, so the XML element must be spelled
                // RecycleBinCleanupEnabled.
                webApplication.RecycleBinCleanUpEnabled = navigator.GetValue(nodepath + "RecycleBinCleanupEnabled");
                webApplication.RecycleBinEnabled = navigator.GetValue(nodepath + "RecycleBinEnabled");
                webApplication.RecycleBinRetentionPeriod = navigator.GetValue(nodepath + "RecycleBinRetentionPeriod");
                webApplication.SecondStageRecycleBinQuota = navigator.GetValue(nodepath + "SecondStageRecycleBinQuota");
                webApplication.EmailFromAddress = navigator.GetValue(nodepath + "EmailFromAddress");
                webApplication.EmailReplyToAddress = navigator.GetValue(nodepath + "EmailReplyToAddress");
                webApplication.InheritCentralAdministrationApplicationSettings = navigator.GetValue(nodepath + "InheritCentralAdministrationApplicationSettings");
                webApplication.DataSouceTimeout = navigator.GetValue(nodepath + "DataSouceTimeout");
                webApplication.ServiceEnabled = navigator.GetValue(nodepath + "ServiceEnabled");
                webApplication.UpdateSupportEnabled = navigator.GetValue(nodepath + "UpdateSupportEnabled");
                webApplication.SendNotificationsAfter = navigator.GetValue(nodepath + "SendNotificationsAfter");
                webApplication.UnconfirmedSiteCollectionDeletionEnabled = navigator.GetValue(nodepath + "UnconfirmedSiteCollectionDeletionEnabled");
                webApplication.NumberofNotificationBeforeDeletion = navigator.GetValue(nodepath + "NumberofNotificationBeforeDeletion");
                webApplication.AllowSharePointDesignertobeusedinthisWebApplication = navigator.GetValue(nodepath + "AllowSharePointDesignertobeusedinthisWebApplication");
                webApplication.AllowSiteCollectionAdministratorstoDetachPages = navigator.GetValue(nodepath + "AllowSiteCollectionAdministratorstoDetachPages");
                webApplication.AllowSiteCollectionAdministratorstoCustomizeMasterPagesandLayoutPages = navigator.GetValue(nodepath + "AllowSiteCollectionAdministratorstoCustomizeMasterPagesandLayoutPages");
                webApplication.AllowSiteCollectionAdministratorstoseetheURLStructureoftheirWebSite = navigator.GetValue(nodepath + "AllowSiteCollectionAdministratorstoseetheURLStructureoftheirWebSite");
                webApplication.SelfServiceSiteCreatingEnabled = navigator.GetValue(nodepath + "SelfServiceSiteCreatingEnabled");
                webApplication.RequireSecondaryContact = navigator.GetValue(nodepath + "RequireSecondaryContact");
                webApplication.UserPermission = navigator.GetValue(nodepath + "UserPermission");
                webApplication.AllowWebPartsToCommunicate = navigator.GetValue(nodepath + "AllowWebPartsToCommunicate");
                webApplication.AllowAccessToWebPartCatalog = navigator.GetValue(nodepath + "AllowAccessToWebPartCatalog");
                webApplication.AllowContributorsToEditScriptableWebParts = navigator.GetValue(nodepath + "AllowContributorsToEditScriptableWebParts");
                webApplication.BlockedFileTypes = navigator.GetValue(nodepath + "BlockedFileTypes");
                webApplication.LimitResponseSize = navigator.GetValue(nodepath + "LimitResponseSize");
                webApplication.ListViewThreshold = navigator.GetValue(nodepath + "ListViewThreshold");
                webApplication.ObjectModelOverride = navigator.GetValue(nodepath + "ObjectModelOverride");
                webApplication.ListViewThresholdforAuditorsandAdministrators = navigator.GetValue(nodepath + "ListViewThresholdforAuditorsandAdministrators");
                webApplication.ListViewLookupThreshold = navigator.GetValue(nodepath + "ListViewLookupThreshold");
                webApplication.DailyUnthrottledOperationsHour = navigator.GetValue(nodepath + "DailyUnthrottledOperationsHour");
                webApplication.DailyUnthrottledOperationsMinute = navigator.GetValue(nodepath + "DailyUnthrottledOperationsMinute");
                webApplication.DailyUnthrottledOperationsDuration = navigator.GetValue(nodepath + "DailyUnthrottledOperationsDuration");
                webApplication.MaximumUniquePermissionsPerList = navigator.GetValue(nodepath + "MaximumUniquePermissionsPerList");
                webApplication.MaxSizeForSelfServiceEvalSiteCreationMB = navigator.GetValue(nodepath + "MaxSizeForSelfServiceEvalSiteCreationMB");
                webApplication.MaxQueryLookupFields = navigator.GetValue(nodepath + "MaxQueryLookupFields");
                webApplication.NeedsUpgrade = navigator.GetValue(nodepath + "NeedsUpgrade");
                webApplication.OutboundMailReplyToAddress = navigator.GetValue(nodepath + "OutboundMailReplyToAddress");
                webApplication.OutboundMailSenderAddress = navigator.GetValue(nodepath + "OutboundMailSenderAddress");
                webApplication.OutboundMmsServiceAccount = navigator.GetValue(nodepath + "OutboundMmsServiceAccount");
                webApplication.OutboundSmsServiceAccount = navigator.GetValue(nodepath + "OutboundSmsServiceAccount");
                // Several property names differ from the element names they read, such as
                // PresenceEnabled, RenderingFromMetainfoEnabled and
                // SendUnusedSiteCollectionNotifications. Renaming a property does not change which
                // element is read.
                webApplication.PresenseEnabled = navigator.GetValue(nodepath + "PresenceEnabled");
                webApplication.PortNumber = navigator.GetValue(nodepath + "PortNumber");
                webApplication.RenderingFromMetainfoEnable = navigator.GetValue(nodepath + "RenderingFromMetainfoEnabled");
                webApplication.ReadOnlyMaintenanceLink = navigator.GetValue(nodepath + "ReadOnlyMaintenanceLink");
                webApplication.ScopeExternalConnectionsToSiteSubscriptions = navigator.GetValue(nodepath + "ScopeExternalConnectionsToSiteSubscriptions");
                webApplication.SendUnusedSiteCollectionEmailNotification = navigator.GetValue(nodepath + "SendUnusedSiteCollectionNotifications");
                webApplication.SelfServiceCreationParentSiteUrl = navigator.GetValue(nodepath + "SelfServiceCreationParentSiteUrl");
                webApplication.SelfServiceCreationQuotaTemplate = navigator.GetValue(nodepath + "SelfServiceCreationQuotaTemplate");
                // SelfServiceSiteCreatingEnabled was already assigned earlier from an element of
                // that name. On a run that gets this far, the value read here from
                // SelfServiceSiteCreationEnabled replaces the earlier one and is the value kept.
                webApplication.SelfServiceSiteCreatingEnabled = navigator.GetValue(nodepath + "SelfServiceSiteCreationEnabled");
                webApplication.SelfServiceSiteCustomFormUrl = navigator.GetValue(nodepath + "SelfServiceSiteCustomFormUrl");
                webApplication.SendSiteUpgradeEmails = navigator.GetValue(nodepath + "SendSiteUpgradeEmails");
                webApplication.ServiceApplicationProxyGroupName = navigator.GetValue(nodepath + "ServiceApplicationProxyGroupName");
                webApplication.ShowStartASiteMenuItem = navigator.GetValue(nodepath + "ShowStartASiteMenuItem");
                webApplication.SiteDataServersCount = navigator.GetValue(nodepath + "SiteDataServersCount");
                webApplication.SitesCount = navigator.GetValue(nodepath + "SitesCount");
                webApplication.Status = navigator.GetValue(nodepath + "Status");
                webApplication.StorageMetricsProcessingDuration = navigator.GetValue(nodepath + "StorageMetricsProcessingDuration");
                webApplication.SuiteBarBrandingElementHtml = navigator.GetValue(nodepath + "SuiteBarBrandingElementHtml");
                webApplication.TypeName = navigator.GetValue(nodepath + "TypeName");
                webApplication.UnthrottledPrivilegedOperationWindowEnabled = navigator.GetValue(nodepath + "UnthrottledPrivilegedOperationWindowEnabled");
                webApplication.UnusedSiteNotificationPeriod = navigator.GetValue(nodepath + "UnusedSiteNotificationPeriod");
                webApplication.UpgradeEvalSitesRetentionDays = navigator.GetValue(nodepath + "UpgradeEvalSitesRetentionDays");
                webApplication.UpgradeMaintenanceLink = navigator.GetValue(nodepath + "UpgradeMaintenanceLink");
                webApplication.UpgradeReminderDelay = navigator.GetValue(nodepath + "UpgradeReminderDelay");
                webApplication.UseExternalUrlZoneForAlerts = navigator.GetValue(nodepath + "UseExternalUrlZoneForAlerts");
                webApplication.UserDefinedWorkflowsEnabled = navigator.GetValue(nodepath + "UserDefinedWorkflowsEnabled");
                webApplication.UserPhotoErrorExpiration = navigator.GetValue(nodepath + "UserPhotoErrorExpiration");
                webApplication.UserPhotoExpiration = navigator.GetValue(nodepath + "UserPhotoExpiration");
                webApplication.UserPhotoImportEnabled = navigator.GetValue(nodepath + "UserPhotoImportEnabled");
                webApplication.UserPhotoOnlineImportEnabled = navigator.GetValue(nodepath + "UserPhotoOnlineImportEnabled");
                webApplication.WebServiceName = navigator.GetValue(nodepath + "WebServiceName");
                // ContentDBs is read in the middle of the scalar values. If ParseContentDatabases
                // throws, the application pool values and the Features and SitePages collections
                // below stay at their defaults.
                webApplication.ContentDBs = ParseContentDatabases(navigator);
                // These values come from a nested element, read with expressions such as
                // //WebApplication/ApplicationPool/Name, and are flattened into separately named
                // properties on the model.
                webApplication.ApplicationPool_Name = navigator.GetValue(nodepath + "ApplicationPool/Name");
                webApplication.ApplicationPool_DisplayName = navigator.GetValue(nodepath + "ApplicationPool/DisplayName");
                webApplication.ApplicationPool_UserName = navigator.GetValue(nodepath + "ApplicationPool/UserName");
                webApplication.ApplicationPool_Version = navigator.GetValue(nodepath + "ApplicationPool/Version");
                // Features and SitePages are the last two reads, and both helpers get the
                // navigator positioned at the document root.
                webApplication.Features = GetWebFeatures(navigator);
                webApplication.SitePages = ParseSitePages(navigator);
                #endregion
            }
            catch (Exception ex)
            {
                // The logging is the same as in the farm reader, with this method's name as the
                // second argument so that log entries from the two readers can be told apart.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager","AddWebApplicationtoDataBase", (ex.InnerException ?? ex).Message);
            }
            return webApplication;
        }

        /// <summary>
        /// Reads a SiteCollection description. Far more values are converted to bool, int or long
        /// here than in the web application reader, so text that passes there can still cut a site
        /// collection short.
        /// </summary>
        public SiteCollection AddSiteCollectiontoDataBase(XPathDocument document)
        {
            SiteCollection siteCollection = new SiteCollection();
            // The navigator is created before the try. A null document therefore produces an
            // exception that is not logged here and propagates to the caller, unlike in the other
            // two readers.
            XPathNavigator navigator = document.CreateNavigator();
            try
            {
                #region Inisiatilization
                // This uses the same trailing-slash prefix as the web application reader. JobId
                // becomes //SiteCollection//JobId and can match at any depth. Id has no leading
                // slash, so it becomes //SiteCollection/Id and matches only a direct child.
                string nodepath = "//SiteCollection/";
                #endregion
                #region Assigning vari
                siteCollection.JobId = Convert.ToInt32(navigator.GetValue(nodepath + "/JobId"));
                // Unlike the web application reader, this one converts AllowAnonomous to bool. An
                // AllowAnonomous element with empty text stops the read right after JobId.
                siteCollection.AllowAnonomous = Convert.ToBoolean(navigator.GetValue(nodepath + "AllowAnonomous"));
                siteCollection.AllowDesigner = navigator.GetValue(nodepath + "AllowDesigner");
                siteCollection.AllowMasterPageEditing = navigator.GetValue(nodepath + "AllowMasterPageEditing");
                siteCollection.AllowRevertFromTemplate = navigator.GetValue(nodepath + "AllowRevertFromTemplate");
                // The property is AllowRSSFeed, but the element read is AllowRssFeeds, and the XML
                // must use the element's spelling.
                siteCollection.AllowRSSFeed = navigator.GetValue(nodepath + "AllowRssFeeds");
                siteCollection.AllowUnsafeUpdates = navigator.GetValue(nodepath + "AllowUnsafeUpdates");
                siteCollection.AllWebs = navigator.GetValue(nodepath + "AllWebs");
                siteCollection.Archived = navigator.GetValue(nodepath + "Archived");
                siteCollection.AuditLogTrimmingCallout = navigator.GetValue(nodepath + "AuditLogTrimmingCallout");
                siteCollection.AuditLogTrimmingRetention = navigator.GetValue(nodepath + "AuditLogTrimmingRetention");
                // AverageResourceUsage goes through Int32, so 2147483647 is accepted but
                // 2147483648 throws OverflowException. CurrentResourceUsage, just below it, is
                // kept as text and has no such limit.
                siteCollection.AverageResourceUsage = Convert.ToInt32(navigator.GetValue(nodepath + "AverageResourceUsage"));
                siteCollection.BrowserDocumentsEnabled = navigator.GetValue(nodepath + "BrowserDocumentsEnabled");
                siteCollection.CanUpgrade = Convert.ToBoolean(navigator.GetValue(nodepath + "CanUpgrade"));
                siteCollection.ContentDataBase = navigator.GetValue(nodepath + "ContentDataBase");
                siteCollection.CertificationDate = navigator.GetValue(nodepath + "CertificationDate");
                siteCollection.CompatibilityLevel = navigator.GetValue(nodepath + "CompatibilityLevel");
                siteCollection.ConfirmUsage = navigator.GetValue(nodepath + "ConfirmUsage");
                siteCollection.CurrentResourceUsage = navigator.GetValue(nodepath + "CurrentResourceUsage");
                siteCollection.DeadWebNotificationCount = navigator.GetValue(nodepath + "DeadWebNotificationCount");
                siteCollection.EvalSite = navigator.GetValue(nodepath + "EvalSite");
                siteCollection.ExpirationDate = navigator.GetValue(nodepath + "ExpirationDate");
                siteCollection.HostHeader = navigator.GetValue(nodepath + "HostHeader");
                siteCollection.HostName = navigator.GetValue(nodepath + "HostName");
                // Id is parsed after the 24 values above. A bad Id keeps those values and loses
                // everything after it, including the Quota values and the three collections.
                siteCollection.Id = new Guid(navigator.GetValue(nodepath + "Id"));
                siteCollection.Impersonating = navigator.GetValue(nodepath + "Impersonating");
                siteCollection.LastContentModifiedDate = navigator.GetValue(nodepath + "LastContentModifiedDate");
                siteCollection.LastSecurityModified = navigator.GetValue(nodepath + "LastSecurityModified");
                siteCollection.LockIssues = navigator.GetValue(nodepath + "LockIssues");
                siteCollection.MaintainanceMode = navigator.GetValue(nodepath + "MaintainanceMode");
                siteCollection.NeedsUpgrade = navigator.GetValue(nodepath + "NeedsUpgrade");
                siteCollection.OutGoingEmailAddress = navigator.GetValue(nodepath + "OutGoingEmailAddress");
                siteCollection.Owner = navigator.GetValue(nodepath + "Owner");
                siteCollection.Port = navigator.GetValue(nodepath + "Port");
                siteCollection.PortalName = navigator.GetValue(nodepath + "PortalName");
                siteCollection.ReadLocked = navigator.GetValue(nodepath + "ReadLocked");
                // ReadOnly, ResourceQuotaExceeded, SyndicationEnabled, UserCodeEnabled and
                // UserDefinedWorkFlowEnabled are parsed as booleans. ReadLocked, WriteLocked and
                // LockIssues stay as text, so only the parsed flags can end the read early.
                siteCollection.ReadOnly = Convert.ToBoolean(navigator.GetValue(nodepath + "ReadOnly"));
                // The element name keeps the agent's spelling; a change has to be made on both sides.
                siteCollection.ResouecQuotaExceededNotificationSent = navigator.GetValue(nodepath + "ResouecQuotaExceededNotificationSent");
                siteCollection.ResourceQuotaExceeded = Convert.ToBoolean(navigator.GetValue(nodepath + "ResourceQuotaExceeded"));
                siteCollection.ResourceQuotaWarningNotificationSent = navigator.GetValue(nodepath + "ResourceQuotaWarningNotificationSent");
                siteCollection.SchemaVersion = navigator.GetValue(nodepath + "SchemaVersion");
                siteCollection.ServerRelativeURL = navigator.GetValue(nodepath + "ServerRelativeURL");
                siteCollection.ShareByEmailEnabled = navigator.GetValue(nodepath + "ShareByEmailEnabled");
                siteCollection.SharebyLinkEnabled = navigator.GetValue(nodepath + "SharebyLinkEnabled");
                siteCollection.SourceSiteId = navigator.GetValue(nodepath + "SourceSiteId");
                siteCollection.SyndicationEnabled = Convert.ToBoolean(navigator.GetValue(nodepath + "SyndicationEnabled"));
                siteCollection.TrimAuditLog = navigator.GetValue(nodepath + "TrimAuditLog");
                siteCollection.Upgrading = navigator.GetValue(nodepath + "Upgrading");
                // The element name is the lower-case url. An element named Url would not match,
                // because XPath names are case-sensitive.
                siteCollection.url = navigator.GetValue(nodepath + "url");
                siteCollection.UserCodeEnabled = Convert.ToBoolean(navigator.GetValue(nodepath + "UserCodeEnabled"));
                siteCollection.UserDefinedWorkFlowEnabled = Convert.ToBoolean(navigator.GetValue(nodepath + "UserDefinedWorkFlowEnabled"));
                siteCollection.WarningNotificationSent = navigator.GetValue(nodepath + "WarningNotificationSent");
                siteCollection.WebapplicationName = navigator.GetValue(nodepath + "WebapplicationName");
                siteCollection.WriteLocked = navigator.GetValue(nodepath + "WriteLocked");
                siteCollection.Zone = navigator.GetValue(nodepath + "Zone");
                // The Quota values are nested under a Quota child element. Each conversion
                // throws on non-numeric text, and because the template and solution collections
                // come after these values, such a failure also drops those collections.
                siteCollection.quotaId = Convert.ToInt32(navigator.GetValue(nodepath + "Quota/quotaId"));
                // InvitedUserMaximumLevel is the only Quota value kept as text, so it is never
                // converted.
                siteCollection.InvitedUserMaximumLevel = navigator.GetValue(nodepath + "Quota/InvitedUserMaximumLevel");
                // The storage levels go through Int64, so a value like 3000000000 fits and is
                // kept. The same value would throw OverflowException for quotaId or the two
                // user-code levels, which go through Int32.
                siteCollection.StorageMaximumLevel = Convert.ToInt64(navigator.GetValue(nodepath + "Quota/StorageMaximumLevel"));
                siteCollection.StorageLevelWarning = Convert.ToInt64(navigator.GetValue(nodepath + "Quota/StorageLevelWarning"));
                siteCollection.UserCodeMaximumLevel = Convert.ToInt32(navigator.GetValue(nodepath + "Quota/UserCodeMaximumLevel"));
                siteCollection.UserCodeWarningLevel = Convert.ToInt32(navigator.GetValue(nodepath + "Quota/UserCodeWarningLevel"));
                // Like the other collection helpers, the template and solution helpers get the
                // navigator positioned at the document root rather than one positioned on the
                // SiteCollection element.
                siteCollection.CustomListTemplates = ParseListTemplates(navigator);
                siteCollection.CustomWebTemplates = ParseWebTemplates(navigator);
                siteCollection.SiteSolutions = ParseSiteCollectionSolutions(navigator);
                #endregion
            }
            catch (Exception ex)
            {
                // This entry is logged under this method's name. The navigator already exists at
                // this point, so only failures in reading values and in the three helper calls
                // reach this handler.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager","AddSiteCollectiontoDataBase", (ex.InnerException ?? ex).Message);
            }
            // The object is returned after a logged failure too. Every field after the failing
            // statement keeps its default value, whatever the XML held for it.
            return siteCollection;
        }

        #endregion
    }
}
