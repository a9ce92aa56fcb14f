/*
 * Compares two web application view models setting by setting and reports, as readable labels,
 * which settings differ between them. The single extension method, GetDifference, reads each
 * property from the origin and the destination in a fixed sequence. Whenever the two values are
 * unequal, it appends that property's label to a new list, then returns the list to the caller.
 * Nothing is cached or shared, so each call stands alone and calls may run in any order. A
 * callback delegate that takes one view model is declared beside the method.
 */
using System.Collections.Generic;
using Pelvera.SPInsight.Core.Models.DataModels;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    /// <summary>
    /// Holds only static members, so GetDifference can be called in instance style, as
    /// origin.GetDifference(destination), on any WebApplicationViewModel wherever this namespace is
    /// imported.
    /// </summary>
    public static class WebApplicationViewModelExtension
    {
        /// <summary>
        /// Returns the labels of all compared settings whose values differ, in the order the checks
        /// appear. An empty list means every compared setting matched. Each check runs once, so no
        /// label repeats, and there are 111 checks in all, so the list never exceeds 111 entries.
        /// For strings and built-in value types the != test is symmetric, so swapping the two
        /// arguments gives the same labels. Settings with no check below never affect the result.
        /// </summary>
        public static List<string> GetDifference(this WebApplicationViewModel webApplicationOrigin, WebApplicationViewModel webApplicationDestination)
        {
            // A new list is built on every call, so callers may sort or edit the returned list
            // freely. When nothing differs, the method returns this empty list rather than null.
            List<string> differentProperties = new List<string>();
            // The first property read happens here. If either argument is null, a
            // NullReferenceException is thrown at this point and nothing is returned. Worked case:
            // origin Title "Intranet", destination Title "Portal", all else equal, gives exactly
            // ["Title"].
            if (webApplicationOrigin.Title != webApplicationDestination.Title)
            {
                differentProperties.Add("Title");
            }
            // For a plain bool this is a direct true/false test. If the property is a nullable
            // bool, null against false also counts as a difference, while null against null does
            // not.
            if (webApplicationOrigin.AlertsEnabled != webApplicationDestination.AlertsEnabled)
            {
                differentProperties.Add("Alerts enabled");
            }
            if (webApplicationOrigin.AlertsLimited != webApplicationDestination.AlertsLimited)
            {
                differentProperties.Add("Alerts limited");
            }
            if (webApplicationOrigin.AllowAccessToWebPartCatalog != webApplicationDestination.AllowAccessToWebPartCatalog)
            {
                // Labels are display text rather than property names. Code that searches the
                // result must match this exact string, not "AllowAccessToWebPartCatalog".
                differentProperties.Add("Allow access to Web Part catalog");
            }
            if (webApplicationOrigin.AllowAnonomous != webApplicationDestination.AllowAnonomous)
            {
                differentProperties.Add("Allow Anonomous");
            }
            if (webApplicationOrigin.AllowClientObjectModelRequiresUserRemoteAPIsPermission != webApplicationDestination.AllowClientObjectModelRequiresUserRemoteAPIsPermission)
            {
                differentProperties.Add("Allow client object model requires user remote APIs permission");
            }
            if (webApplicationOrigin.AllowContributorsToEditScriptableWebParts != webApplicationDestination.AllowContributorsToEditScriptableWebParts)
            {
                differentProperties.Add("Allow contributors to edit scrip table Web Parts");
            }
            // The label here differs in wording from the property name it reports. Any consumer
            // that maps labels back to properties needs this pairing kept in step if either side
            // is renamed.
            if (webApplicationOrigin.AllowSharePointDesignertobeusedinthisWebApplication != webApplicationDestination.AllowSharePointDesignertobeusedinthisWebApplication)
            {
                differentProperties.Add("Allow SharePoint designer in this Web application");
            }
            if (webApplicationOrigin.AllowSiteCollectionAdministratorstoCustomizeMasterPagesandLayoutPages != webApplicationDestination.AllowSiteCollectionAdministratorstoCustomizeMasterPagesandLayoutPages)
            {
                differentProperties.Add("Allow site collection administrators to customize master pages and layout pages");
            }
            if (webApplicationOrigin.AllowSiteCollectionAdministratorstoDetachPages != webApplicationDestination.AllowSiteCollectionAdministratorstoDetachPages)
            {
                differentProperties.Add("Allow site collection administrators to detach pages");
            }
            if (webApplicationOrigin.AllowSiteCollectionAdministratorstoseetheURLStructureoftheirWebSite != webApplicationDestination.AllowSiteCollectionAdministratorstoseetheURLStructureoftheirWebSite)
            {
                differentProperties.Add("Allow site collection administrators to see the URL structure of Web site");
            }
            if (webApplicationOrigin.AllowUseBasicAuthentication != webApplicationDestination.AllowUseBasicAuthentication)
            {
                differentProperties.Add("Allow use basic authentication");
            }
            if (webApplicationOrigin.AllowWebPartsToCommunicate != webApplicationDestination.AllowWebPartsToCommunicate)
            {
                differentProperties.Add("Allow Web Parts to communicate");
            }
            // The four application pool checks are independent. Two web applications on entirely
            // different pools can therefore add up to four consecutive labels, from display name
            // through version.
            if (webApplicationOrigin.ApplicationPool_DisplayName != webApplicationDestination.ApplicationPool_DisplayName)
            {
                differentProperties.Add("Application pool display name");
            }
            if (webApplicationOrigin.ApplicationPool_Name != webApplicationDestination.ApplicationPool_Name)
            {
                differentProperties.Add("Application pool name");
            }
            if (webApplicationOrigin.ApplicationPool_UserName != webApplicationDestination.ApplicationPool_UserName)
            {
                differentProperties.Add("Application pool user name");
            }
            if (webApplicationOrigin.ApplicationPool_Version != webApplicationDestination.ApplicationPool_Version)
            {
                differentProperties.Add("Application pool version");
            }
            if (webApplicationOrigin.AuthenticationMode != webApplicationDestination.AuthenticationMode)
            {
                differentProperties.Add("Authentication mode");
            }
            if (webApplicationOrigin.AuthenticationProvider != webApplicationDestination.AuthenticationProvider)
            {
                differentProperties.Add("Authentication provider");
            }
            // The != operator uses whatever equality the property's type defines. For a string
            // this compares characters. For a reference type with no overloaded operator it
            // compares identity, so two separately loaded but equal values would still be reported
            // here.
            if (webApplicationOrigin.BlockedFileTypes != webApplicationDestination.BlockedFileTypes)
            {
                differentProperties.Add("Blocked file types");
            }
            if (webApplicationOrigin.BlogAPIAuthenticationEnabled != webApplicationDestination.BlogAPIAuthenticationEnabled)
            {
                differentProperties.Add("Blog API authentication enabled");
            }
            if (webApplicationOrigin.BlogAPIEnabled != webApplicationDestination.BlogAPIEnabled)
            {
                differentProperties.Add("Blog API Enabled");
            }
            if (webApplicationOrigin.ChangeLogExpirationEnabled != webApplicationDestination.ChangeLogExpirationEnabled)
            {
                differentProperties.Add("Change log expiration enabled");
            }
            // Duration and start minute are checked separately. A window with the same length but
            // a different start adds only "Daily unthrottled operations minute", and changing both
            // adds two labels in this order.
            if (webApplicationOrigin.DailyUnthrottledOperationsDuration != webApplicationDestination.DailyUnthrottledOperationsDuration)
            {
                differentProperties.Add("Daily unthrottled operations duration");
            }
            if (webApplicationOrigin.DailyUnthrottledOperationsMinute != webApplicationDestination.DailyUnthrottledOperationsMinute)
            {
                differentProperties.Add("Daily unthrottled operations minute");
            }
            if (webApplicationOrigin.DataRetrievalService != webApplicationDestination.DataRetrievalService)
            {
                differentProperties.Add("Data retrieval service");
            }
            // Any difference in value is reported, however small. There is no tolerance, so a
            // timeout of 60 against 61 adds the label just as 60 against 600 would.
            if (webApplicationOrigin.DataSouceTimeout != webApplicationDestination.DataSouceTimeout)
            {
                differentProperties.Add("Data souce timeout");
            }
            if (webApplicationOrigin.DefaultQuotaTemplate != webApplicationDestination.DefaultQuotaTemplate)
            {
                differentProperties.Add("Default quota template");
            }
            if (webApplicationOrigin.DefaultServerComment != webApplicationDestination.DefaultServerComment)
            {
                differentProperties.Add("Default server comment");
            }
            if (webApplicationOrigin.DefaultTimeZone != webApplicationDestination.DefaultTimeZone)
            {
                differentProperties.Add("Default time zone");
            }
            if (webApplicationOrigin.DisableCoauthoring != webApplicationDestination.DisableCoauthoring)
            {
                differentProperties.Add("Disable co authoring");
            }
            if (webApplicationOrigin.DiskSizeRequired != webApplicationDestination.DiskSizeRequired)
            {
                differentProperties.Add("Disk size required");
            }
            if (webApplicationOrigin.DocumentLibraryCalloutOfficeWebAppPreviewersDisabled != webApplicationDestination.DocumentLibraryCalloutOfficeWebAppPreviewersDisabled)
            {
                differentProperties.Add("Document library callout office Web app pre viewers disabled");
            }
            // If these addresses are strings, the comparison is ordinal and case-sensitive. Two
            // addresses that differ only in letter case are therefore listed as different.
            if (webApplicationOrigin.EmailFromAddress != webApplicationDestination.EmailFromAddress)
            {
                differentProperties.Add("Email from address");
            }
            if (webApplicationOrigin.EmailReplyToAddress != webApplicationDestination.EmailReplyToAddress)
            {
                differentProperties.Add("Email reply to address");
            }
            if (webApplicationOrigin.EmailToNoPermissionWorkflowParticipantsEnabled != webApplicationDestination.EmailToNoPermissionWorkflowParticipantsEnabled)
            {
                differentProperties.Add("Email to no permission Workflow participants enabled");
            }
            if (webApplicationOrigin.EnableClientIntegration != webApplicationDestination.EnableClientIntegration)
            {
                differentProperties.Add("Enable client integration");
            }
            if (webApplicationOrigin.EventLogRetentionPeriod != webApplicationDestination.EventLogRetentionPeriod)
            {
                differentProperties.Add("Event log retention period");
            }
            if (webApplicationOrigin.ExternalWorkflowParticipantsEnabled != webApplicationDestination.ExternalWorkflowParticipantsEnabled)
            {
                differentProperties.Add("External Workflow participants enabled");
            }
            if (webApplicationOrigin.ForceseekEnabled != webApplicationDestination.ForceseekEnabled)
            {
                differentProperties.Add("Force seek enabled");
            }
            // HostName and, further down, PortNumber are compared on their own. A web application
            // moved to another port on the same host adds only "Port Number".
            if (webApplicationOrigin.HostName != webApplicationDestination.HostName)
            {
                differentProperties.Add("Host Name");
            }
            if (webApplicationOrigin.IncomingEmailServerAddress != webApplicationDestination.IncomingEmailServerAddress)
            {
                differentProperties.Add("Incoming email server address");
            }
            if (webApplicationOrigin.InheritCentralAdministrationApplicationSettings != webApplicationDestination.InheritCentralAdministrationApplicationSettings)
            {
                // The inherit flags are compared as values in their own right. A differing inherit
                // flag is reported even when the settings it would govern happen to match.
                differentProperties.Add("Inherit central administration application settings");
            }
            if (webApplicationOrigin.InheritDataRetrievalSettings != webApplicationDestination.InheritDataRetrievalSettings)
            {
                differentProperties.Add("Inherit data retrieval settings");
            }
            if (webApplicationOrigin.IsAdministrationWebApplication != webApplicationDestination.IsAdministrationWebApplication)
            {
                differentProperties.Add("Is Administration Web application");
            }
            if (webApplicationOrigin.LimitResponseSize != webApplicationDestination.LimitResponseSize)
            {
                differentProperties.Add("Limit response size");
            }
            if (webApplicationOrigin.ListViewLookupThreshold != webApplicationDestination.ListViewLookupThreshold)
            {
                differentProperties.Add("List view lookup threshold");
            }
            if (webApplicationOrigin.ListViewThreshold != webApplicationDestination.ListViewThreshold)
            {
                differentProperties.Add("List view threshold");
            }
            if (webApplicationOrigin.ListViewThresholdforAuditorsandAdministrators != webApplicationDestination.ListViewThresholdforAuditorsandAdministrators)
            {
                differentProperties.Add("List view threshold for auditors and administrators");
            }
            // Limits and thresholds in this block are each reported on their own. Raising
            // MaximumAlerts alone from 500 to 1000 adds just "Maximum alerts", even though it
            // shares a label prefix with other alert settings.
            if (webApplicationOrigin.MaximumAlerts != webApplicationDestination.MaximumAlerts)
            {
                differentProperties.Add("Maximum alerts");
            }
            if (webApplicationOrigin.MaximumUniquePermissionsPerList != webApplicationDestination.MaximumUniquePermissionsPerList)
            {
                differentProperties.Add("Maximum unique permissions per list");
            }
            if (webApplicationOrigin.MaximumUploadSize != webApplicationDestination.MaximumUploadSize)
            {
                differentProperties.Add("Maximum upload size");
            }
            if (webApplicationOrigin.MaxQueryLookupFields != webApplicationDestination.MaxQueryLookupFields)
            {
                differentProperties.Add("Max query LookupFields");
            }
            if (webApplicationOrigin.MaxSizeForSelfServiceEvalSiteCreationMB != webApplicationDestination.MaxSizeForSelfServiceEvalSiteCreationMB)
            {
                differentProperties.Add("Max size for self service eval site creation MB");
            }
            // Upgrade state is compared like any other setting. Two otherwise identical web
            // applications at different upgrade stages still produce a non-empty result.
            if (webApplicationOrigin.NeedsUpgrade != webApplicationDestination.NeedsUpgrade)
            {
                differentProperties.Add("Needs Upgrade");
            }
            if (webApplicationOrigin.NumberofNotificationBeforeDeletion != webApplicationDestination.NumberofNotificationBeforeDeletion)
            {
                differentProperties.Add("Number of notification before deletion");
            }
            if (webApplicationOrigin.ObjectModelOverride != webApplicationDestination.ObjectModelOverride)
            {
                differentProperties.Add("Object model override");
            }
            // The outbound mail addresses are distinct from the email addresses checked earlier.
            // Both pairs can appear in the result for the same web applications.
            if (webApplicationOrigin.OutboundMailReplyToAddress != webApplicationDestination.OutboundMailReplyToAddress)
            {
                differentProperties.Add("Outbound mail reply to address");
            }
            if (webApplicationOrigin.OutboundMailSenderAddress != webApplicationDestination.OutboundMailSenderAddress)
            {
                differentProperties.Add("Outbound mail sender address");
            }
            if (webApplicationOrigin.OutboundMmsServiceAccount != webApplicationDestination.OutboundMmsServiceAccount)
            {
                differentProperties.Add("Outbound Mms service account");
            }
            if (webApplicationOrigin.OutboundSmsServiceAccount != webApplicationDestination.OutboundSmsServiceAccount)
            {
                differentProperties.Add("Outbound Sms service account");
            }
            if (webApplicationOrigin.PortNumber != webApplicationDestination.PortNumber)
            {
                differentProperties.Add("Port Number");
            }
            if (webApplicationOrigin.PresenseEnabled != webApplicationDestination.PresenseEnabled)
            {
                differentProperties.Add("Presense enabled");
            }
            if (webApplicationOrigin.ReadOnlyMaintenanceLink != webApplicationDestination.ReadOnlyMaintenanceLink)
            {
                differentProperties.Add("ReadOnly maintenance link");
            }
            // The three recycle bin checks are independent of each other. Turning the bin off
            // without changing its retention period adds only "RecycleBin enabled".
            if (webApplicationOrigin.RecycleBinCleanUpEnabled != webApplicationDestination.RecycleBinCleanUpEnabled)
            {
                differentProperties.Add("RecycleBin cleanUp enabled");
            }
            if (webApplicationOrigin.RecycleBinEnabled != webApplicationDestination.RecycleBinEnabled)
            {
                differentProperties.Add("RecycleBin enabled");
            }
            if (webApplicationOrigin.RecycleBinRetentionPeriod != webApplicationDestination.RecycleBinRetentionPeriod)
            {
                differentProperties.Add("RecycleBin retention period");
            }
            if (webApplicationOrigin.RenderingFromMetainfoEnable != webApplicationDestination.RenderingFromMetainfoEnable)
            {
                differentProperties.Add("Rendering from meta info enable");
            }
            if (webApplicationOrigin.RequireSecondaryContact != webApplicationDestination.RequireSecondaryContact)
            {
                differentProperties.Add("Require secondary contact");
            }
            if (webApplicationOrigin.RSSFeedsEnabled != webApplicationDestination.RSSFeedsEnabled)
            {
                differentProperties.Add("RSS feeds enabled");
            }
            if (webApplicationOrigin.ScopeExternalConnectionsToSiteSubscriptions != webApplicationDestination.ScopeExternalConnectionsToSiteSubscriptions)
            {
                differentProperties.Add("Scope external connections to site subscriptions");
            }
            // The second-stage quota is checked apart from the other recycle bin settings, so its
            // label appears away from the "RecycleBin" group in the output order.
            if (webApplicationOrigin.SecondStageRecycleBinQuota != webApplicationDestination.SecondStageRecycleBinQuota)
            {
                differentProperties.Add("Second stage recyclebin quota");
            }
            // The three security validation checks each add their own label. Disabling validation
            // while keeping the same timeout produces just "Security validation enabled".
            if (webApplicationOrigin.SecurityValidationEnabled != webApplicationDestination.SecurityValidationEnabled)
            {
                differentProperties.Add("Security validation enabled");
            }
            if (webApplicationOrigin.SecurityValidationExpires != webApplicationDestination.SecurityValidationExpires)
            {
                differentProperties.Add("Security validation expires");
            }
            if (webApplicationOrigin.SecurityValidationTimeout != webApplicationDestination.SecurityValidationTimeout)
            {
                differentProperties.Add("Security validation timeout");
            }
            // For URL strings, trailing slashes or letter case count as differences here, since
            // the values are compared exactly rather than as parsed URLs.
            if (webApplicationOrigin.SelfServiceCreationParentSiteUrl != webApplicationDestination.SelfServiceCreationParentSiteUrl)
            {
                differentProperties.Add("Self service creation parent site URL");
            }
            if (webApplicationOrigin.SelfServiceCreationQuotaTemplate != webApplicationDestination.SelfServiceCreationQuotaTemplate)
            {
                differentProperties.Add("Self service creation quota template");
            }
            if (webApplicationOrigin.SelfServiceSiteCreatingEnabled != webApplicationDestination.SelfServiceSiteCreatingEnabled)
            {
                differentProperties.Add("Self service site creating enabled");
            }
            if (webApplicationOrigin.SelfServiceSiteCustomFormUrl != webApplicationDestination.SelfServiceSiteCustomFormUrl)
            {
                differentProperties.Add("Self service site custom form URL");
            }
            if (webApplicationOrigin.SendLoginCredentialsByEmail != webApplicationDestination.SendLoginCredentialsByEmail)
            {
                differentProperties.Add("Send login credentials by email");
            }
            if (webApplicationOrigin.SendNotificationsAfter != webApplicationDestination.SendNotificationsAfter)
            {
                differentProperties.Add("Send notifications after");
            }
            if (webApplicationOrigin.SendSiteUpgradeEmails != webApplicationDestination.SendSiteUpgradeEmails)
            {
                differentProperties.Add("Send site upgrade emails");
            }
            if (webApplicationOrigin.SendUnusedSiteCollectionEmailNotification != webApplicationDestination.SendUnusedSiteCollectionEmailNotification)
            {
                differentProperties.Add("Send unused site collection email notification");
            }
            if (webApplicationOrigin.SendUnusedSiteCollectionNotifications != webApplicationDestination.SendUnusedSiteCollectionNotifications)
            {
                differentProperties.Add("Send unused site collection notifications");
            }
            if (webApplicationOrigin.ServiceApplicationProxyGroupName != webApplicationDestination.ServiceApplicationProxyGroupName)
            {
                differentProperties.Add("Service application proxy group name");
            }
            if (webApplicationOrigin.ServiceEnabled != webApplicationDestination.ServiceEnabled)
            {
                differentProperties.Add("Service enabled");
            }
            if (webApplicationOrigin.ShowStartASiteMenuItem != webApplicationDestination.ShowStartASiteMenuItem)
            {
                differentProperties.Add("Show start a site menu item");
            }
            // Counts are compared along with configuration. Two identically configured web
            // applications holding a different number of sites still report "Sites count".
            if (webApplicationOrigin.SiteDataServersCount != webApplicationDestination.SiteDataServersCount)
            {
                differentProperties.Add("Site data servers count");
            }
            if (webApplicationOrigin.SitesCount != webApplicationDestination.SitesCount)
            {
                differentProperties.Add("Sites count");
            }
            if (webApplicationOrigin.Status != webApplicationDestination.Status)
            {
                differentProperties.Add("Status");
            }
            if (webApplicationOrigin.StorageMetricsProcessingDuration != webApplicationDestination.StorageMetricsProcessingDuration)
            {
                differentProperties.Add("Storage metrics processing duration");
            }
            // If this value is a string, the markup is compared character by character. A
            // difference in whitespace or attribute order alone is enough to add the label.
            if (webApplicationOrigin.SuiteBarBrandingElementHtml != webApplicationDestination.SuiteBarBrandingElementHtml)
            {
                differentProperties.Add("Suitebar branding elementHtml");
            }
            if (webApplicationOrigin.TypeName != webApplicationDestination.TypeName)
            {
                differentProperties.Add("Type name");
            }
            if (webApplicationOrigin.UnconfirmedSiteCollectionDeletionEnabled != webApplicationDestination.UnconfirmedSiteCollectionDeletionEnabled)
            {
                differentProperties.Add("Unconfirmed site collection deletion enabled");
            }
            if (webApplicationOrigin.UnthrottledPrivilegedOperationWindowEnabled != webApplicationDestination.UnthrottledPrivilegedOperationWindowEnabled)
            {
                differentProperties.Add("Unthrottled privileged operation window enabled");
            }
            if (webApplicationOrigin.UnusedSiteNotificationPeriod != webApplicationDestination.UnusedSiteNotificationPeriod)
            {
                differentProperties.Add("Unused site notification period");
            }
            if (webApplicationOrigin.UpdateSupportEnabled != webApplicationDestination.UpdateSupportEnabled)
            {
                differentProperties.Add("Update support enabled");
            }
            if (webApplicationOrigin.UpgradeEvalSitesRetentionDays != webApplicationDestination.UpgradeEvalSitesRetentionDays)
            {
                differentProperties.Add("Upgrade eval sites retention days");
            }
            if (webApplicationOrigin.UpgradeMaintenanceLink != webApplicationDestination.UpgradeMaintenanceLink)
            {
                differentProperties.Add("Upgrade maintenance link");
            }
            if (webApplicationOrigin.UpgradeReminderDelay != webApplicationDestination.UpgradeReminderDelay)
            {
                differentProperties.Add("Upgrade reminder delay");
            }
            if (webApplicationOrigin.UseClaimsAuthentication != webApplicationDestination.UseClaimsAuthentication)
            {
                differentProperties.Add("Use claims authentication");
            }
            if (webApplicationOrigin.UseExternalUrlZoneForAlerts != webApplicationDestination.UseExternalUrlZoneForAlerts)
            {
                differentProperties.Add("Use external url zone for alerts");
            }
            if (webApplicationOrigin.UserDefinedWorkflowsEnabled != webApplicationDestination.UserDefinedWorkflowsEnabled)
            {
                differentProperties.Add("User defined Workflows enabled");
            }
            // UserPermission is compared with the property type's own != operator. If the type is
            // an enum of flags, any differing bit makes the whole value unequal, and a single
            // label is added.
            if (webApplicationOrigin.UserPermission != webApplicationDestination.UserPermission)
            {
                differentProperties.Add("User permission");
            }
            if (webApplicationOrigin.UserPhotoErrorExpiration != webApplicationDestination.UserPhotoErrorExpiration)
            {
                differentProperties.Add("User photo error expiration");
            }
            if (webApplicationOrigin.UserPhotoExpiration != webApplicationDestination.UserPhotoExpiration)
            {
                differentProperties.Add("User photo expiration");
            }
            if (webApplicationOrigin.UserPhotoImportEnabled != webApplicationDestination.UserPhotoImportEnabled)
            {
                differentProperties.Add("User photo import enabled");
            }
            if (webApplicationOrigin.UserPhotoOnlineImportEnabled != webApplicationDestination.UserPhotoOnlineImportEnabled)
            {
                differentProperties.Add("User photo online import enabled");
            }
            if (webApplicationOrigin.UseSecuritySocketLayer != webApplicationDestination.UseSecuritySocketLayer)
            {
                differentProperties.Add("Use SecuritySocketLayer");
            }
            // Version is compared as a whole value. Unless its type defines a looser !=,
            // formatting differences in an otherwise equal version also count.
            if (webApplicationOrigin.Version != webApplicationDestination.Version)
            {
                differentProperties.Add("Version");
            }
            if (webApplicationOrigin.WebServiceName != webApplicationDestination.WebServiceName)
            {
                differentProperties.Add("Web service name");
            }
            // Labels are in check order, not in order of importance. Example: AlertsEnabled true
            // against false plus PortNumber 80 against 443 returns ["Alerts enabled", "Port
            // Number"].
            return differentProperties;
        }
        /// <summary>
        /// A void callback that takes one WebApplicationViewModel. It is nested in this static
        /// class, so outside code refers to it as
        /// WebApplicationViewModelExtension.WebApplicationViewModelExtensionCallback.
        /// </summary>
        public delegate void WebApplicationViewModelExtensionCallback(WebApplicationViewModel webApplicationSource);
    }
}
