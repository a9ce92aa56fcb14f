/*
 * Holds the settings and state of one site collection as a flat display model with readable
 * labels. The constructor copies each value from a SiteCollection record by plain assignment,
 * mapping a few differently named source members. Most values are text, while flags, quotas, usage
 * and storage figures keep bool, int or long types. If copying throws, the error is logged and the
 * model keeps whatever was copied before the failure. A static list of selected property names
 * sits beside it, shared by every instance.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.ComponentModel;
using System.Windows.Forms;

using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SharePoint.Remoting;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    public class SiteCollectionViewModel
    {
        /// <summary>
        /// There is one list for the whole process, not one per instance, so a change made through
        /// any reference is seen everywhere. It is null until some caller assigns it, since nothing
        /// here initializes it. Use from several threads needs outside locking, because
        /// List&lt;string&gt; does not synchronize.
        /// </summary>
        public static List<string> sitecollectionSelectedProperties;

        public string URL { get; set; }

        [DisplayName("Allow anonomous")]
        public bool AllowAnonomous { get; set; }

        [DisplayName("Allow designer")]
        public string AllowDesigner { get; set; }

        [DisplayName("Allow master page editing")]
        public string AllowMasterPageEditing { get; set; }

        [DisplayName("Allow revert from template")]
        public string AllowRevertFromTemplate { get; set; }

        [DisplayName("Allow RSS feed")]
        public string AllowRSSFeed { get; set; }

        [DisplayName("Allow unsafe updates")]
        public string AllowUnsafeUpdates { get; set; }

        [DisplayName("All webs")]
        public string AllWebs { get; set; }

        public string Archived { get; set; }

        [DisplayName("Audit log trimming callout")]
        public string AuditLogTrimmingCallout { get; set; }

        [DisplayName("Audit log trimming retention")]
        public string AuditLogTrimmingRetention { get; set; }

        /// <summary>
        /// This usage figure is typed int while the current-usage figure beside it is text, so only
        /// this one holds a number that compares numerically. A failed copy leaves it 0.
        /// </summary>
        [DisplayName("Average resource usage")]
        public int AverageResourceUsage { get; set; }

        [DisplayName("Browser documents enabled")]
        public string BrowserDocumentsEnabled { get; set; }

        /// <summary>
        /// CanUpgrade is a bool here while NeedsUpgrade is text, so the two upgrade columns display
        /// and compare differently.
        /// </summary>
        [DisplayName("Can upgrade")]
        public bool CanUpgrade { get; set; }

        [DisplayName("Certification date")]
        public string CertificationDate { get; set; }

        [DisplayName("Confirm usage")]
        public string ConfirmUsage { get; set; }

        [DisplayName("Compatibility level")]
        public string CompatibilityLevel { get; set; }

        [DisplayName("Current resource usage")]
        public string CurrentResourceUsage { get; set; }

        [DisplayName("Dead web notification count")]
        public string DeadWebNotificationCount { get; set; }

        public string EvalSite { get; set; }

        [DisplayName("Expiration date")]
        public string ExpirationDate { get; set; }

        [DisplayName("Host header")]
        public string HostHeader { get; set; }

        [DisplayName("Host name")]
        public string HostName { get; set; }

        public string Impersonating { get; set; }

        [DisplayName("Read locked")]
        public string ReadLocked { get; set; }

        [DisplayName("Invited user maximum level")]
        public string InvitedUserMaximumLevel { get; set; }

        [DisplayName("Last content modified date")]
        public string LastContentModifiedDate { get; set; }

        [DisplayName("Last security modified")]
        public string LastSecurityModified { get; set; }

        [DisplayName("Lock issues")]
        public string LockIssues { get; set; }

        [DisplayName("Maintainance mode")]
        public string MaintainanceMode { get; set; }

        [DisplayName("Needs upgrade")]
        public string NeedsUpgrade { get; set; }

        [DisplayName("Out going email address")]
        public string OutGoingEmailAddress { get; set; }

        public string Owner { get; set; }

        public string Port { get; set; }

        public string PortalName { get; set; }

        /// <summary>
        /// This is a numeric quota identifier, copied from the record's quotaId, and it stays 0 if
        /// construction fails before reaching that line.
        /// </summary>
        public int QuotaID { get; set; }

        /// <summary>
        /// ReadOnly is a bool, while the neighbouring lock states ReadLocked and WriteLocked are
        /// kept as text.
        /// </summary>
        public bool ReadOnly { get; set; }

        [DisplayName("Resource quota exceeded")]
        public bool ResourceQuotaExceeded { get; set; }

        [DisplayName("Resouec quota exceeded notification sent")]
        public string ResouecQuotaExceededNotificationSent { get; set; }

        [DisplayName("Resource quota warning notification sent")]
        public string ResourceQuotaWarningNotificationSent { get; set; }

        [DisplayName("Schema version")]
        public string SchemaVersion { get; set; }

        [DisplayName("Server relative URL")]
        public string ServerRelativeURL { get; set; }

        [DisplayName("Share by email enabled")]
        public string ShareByEmailEnabled { get; set; }

        [DisplayName("Share by link enabled")]
        public string SharebyLinkEnabled { get; set; }

        [DisplayName("Show URL structure")]
        public string ShowURLStructure { get; set; }

        [DisplayName("Site subscription")]
        public string SiteSubscription { get; set; }

        [DisplayName("Source site ID")]
        public string SourceSiteId { get; set; }

        /// <summary>
        /// Both storage limits are long, so values above the int range of about 2.1 billion fit.
        /// They stay in whatever units the record uses, because nothing here converts them.
        /// </summary>
        [DisplayName("Storage maximum level")]
        public long StorageMaximumLevel { get; set; }

        [DisplayName("Storage level warning")]
        public long StorageLevelWarning { get; set; }

        [DisplayName("Syndication enabled")]
        public bool SyndicationEnabled { get; set; }

        [DisplayName("Trim audit log")]
        public string TrimAuditLog { get; set; }

        public string Upgrading { get; set; }

        [DisplayName("User account directory path")]
        public string UserAccountDirectoryPath { get; set; }

        /// <summary>
        /// The user code settings mix a bool flag with two int levels, and all three keep their
        /// defaults of false, 0 and 0 if an earlier assignment throws.
        /// </summary>
        [DisplayName("User code enabled")]
        public bool UserCodeEnabled { get; set; }

        [DisplayName("User code maximum level")]
        public int UserCodeMaximumLevel { get; set; }

        [DisplayName("User code warning level")]
        public int UserCodeWarningLevel { get; set; }

        [DisplayName("User defined Workflow enabled")]
        public bool UserDefinedWorkFlowEnabled { get; set; }

        [DisplayName("Warning notification sent")]
        public string WarningNotificationSent { get; set; }

        [DisplayName("Web application ID")]
        public string WebApplicationID { get; set; }

        [DisplayName("Write locked")]
        public string WriteLocked { get; set; }

        public string Zone { get; set; }

        /// <summary>
        /// This needs a non-null record. The first line reads from it, so a null argument throws at
        /// once and, after logging, yields a model of defaults: strings null, flags false, numbers
        /// 0.
        /// </summary>
        public SiteCollectionViewModel(SiteCollection siteColl)
        {
            // The assignments run one at a time in the order written, so a source getter that
            // throws partway leaves earlier properties filled and later ones at their defaults.
            // Moving a read that can fail toward the top therefore blanks more of the row.
            try
            {
                // The source member is named url in lowercase, and only the casing differs from
                // this property.
                URL = siteColl.url;
                AllowAnonomous = siteColl.AllowAnonomous;
                AllowDesigner = siteColl.AllowDesigner;
                AllowMasterPageEditing = siteColl.AllowMasterPageEditing;
                AllowRevertFromTemplate = siteColl.AllowRevertFromTemplate;
                AllowRSSFeed = siteColl.AllowRSSFeed;
                AllowUnsafeUpdates = siteColl.AllowUnsafeUpdates;
                AllWebs = siteColl.AllWebs;
                Archived = siteColl.Archived;
                AuditLogTrimmingCallout = siteColl.AuditLogTrimmingCallout;
                AuditLogTrimmingRetention = siteColl.AuditLogTrimmingRetention;
                AverageResourceUsage = siteColl.AverageResourceUsage;
                BrowserDocumentsEnabled = siteColl.BrowserDocumentsEnabled;
                CanUpgrade = siteColl.CanUpgrade;
                CertificationDate = siteColl.CertificationDate;
                CompatibilityLevel = siteColl.CompatibilityLevel;
                DeadWebNotificationCount = siteColl.DeadWebNotificationCount;
                EvalSite = siteColl.EvalSite;
                ExpirationDate = siteColl.ExpirationDate;
                HostHeader = siteColl.HostHeader;
                HostName = siteColl.HostName;
                Impersonating = siteColl.Impersonating;
                InvitedUserMaximumLevel = siteColl.InvitedUserMaximumLevel;
                LastContentModifiedDate = siteColl.LastContentModifiedDate;
                LastSecurityModified = siteColl.LastSecurityModified;
                LockIssues = siteColl.LockIssues;
                MaintainanceMode = siteColl.MaintainanceMode;
                NeedsUpgrade = siteColl.NeedsUpgrade;
                OutGoingEmailAddress = siteColl.OutGoingEmailAddress;
                Owner = siteColl.Owner;
                Port = siteColl.Port;
                PortalName = siteColl.PortalName;
                QuotaID = siteColl.quotaId;
                ReadLocked = siteColl.ReadLocked;
                ReadOnly = siteColl.ReadOnly;
                ResouecQuotaExceededNotificationSent = siteColl.ResouecQuotaExceededNotificationSent;
                ResourceQuotaExceeded = siteColl.ResourceQuotaExceeded;
                ResourceQuotaWarningNotificationSent = siteColl.ResourceQuotaWarningNotificationSent;
                SchemaVersion = siteColl.SchemaVersion;
                ServerRelativeURL = siteColl.ServerRelativeURL;
                // The source member is spelled ShaowURLStructure, and that is the name to use when
                // changing this mapping.
                ShowURLStructure = siteColl.ShaowURLStructure;
                ShareByEmailEnabled = siteColl.ShareByEmailEnabled;
                SharebyLinkEnabled = siteColl.SharebyLinkEnabled;
                SiteSubscription = siteColl.SiteSubscription;
                SourceSiteId = siteColl.SourceSiteId;
                StorageLevelWarning = siteColl.StorageLevelWarning;
                StorageMaximumLevel = siteColl.StorageMaximumLevel;
                SyndicationEnabled = siteColl.SyndicationEnabled;
                Upgrading = siteColl.Upgrading;
                UserAccountDirectoryPath = siteColl.UserAccountDirectoryPath;
                UserCodeEnabled = siteColl.UserCodeEnabled;
                UserCodeMaximumLevel = siteColl.UserCodeMaximumLevel;
                UserCodeWarningLevel = siteColl.UserCodeWarningLevel;
                UserDefinedWorkFlowEnabled = siteColl.UserDefinedWorkFlowEnabled;
                WarningNotificationSent = siteColl.WarningNotificationSent;
                WebApplicationID = siteColl.WebapplicationName;
                WriteLocked = siteColl.WriteLocked;
                Zone = siteColl.Zone;
            }
            catch (Exception ex)
            {
                // The class and method arguments are both the type name, because the constructor
                // shares the class name, so every log entry from here carries that label twice.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteCollectionViewModel", "SiteCollectionViewModel", ex);
            }
        }
    }
}
