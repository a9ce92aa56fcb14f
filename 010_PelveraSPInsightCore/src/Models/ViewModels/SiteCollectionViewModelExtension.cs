/*
 * Compares two site collection view models property by property and returns readable labels for
 * each property whose values differ. GetDifference reads the static
 * SiteCollectionViewModel.sitecollectionSelectedProperties. When it is set, only properties whose
 * names it contains are compared; when it is null, all sixty properties are compared.
 * GetLiveDifference ignores that selection and always compares a fixed set of fifty-three
 * properties. It leaves out certification date, host header, host name, port, source site ID, URL
 * and web application ID. Both methods build a new list whose order follows the fixed order of
 * their checks, and neither changes either model.
 */
#region Using directives
using System;
using System.Collections.Generic;
using System.Linq;

#endregion

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    /// <summary>
    /// Extension methods on SiteCollectionViewModel, so a call reads as
    /// source.GetDifference(destination). The receiver is the source side and the argument is the
    /// destination side. The labels say only which property differs, not which side holds which
    /// value. An extension method can be invoked on a null receiver, so a null source is not
    /// rejected up front. It surfaces as a NullReferenceException at the first property read that
    /// actually runs.
    /// </summary>
    public static class SiteCollectionViewModelExtension
    {
        /// <summary>
        /// Returns the List of different Properties of both the site collections
        /// </summary>
        public static List<string> GetDifference(this SiteCollectionViewModel siteSource,
            SiteCollectionViewModel siteDestination)
        {
            // A fresh list is made on every call and returned as is, so the result is never null
            // and the caller may keep or change it without affecting later calls. It is empty when
            // no compared property differs. Each label is added at most once per call, because
            // each property is checked exactly once on whichever branch runs.
            List<string> lst = new List<string>();
            // The selection is a static member reached through the type, so every caller shares
            // it. It is read again at each check below rather than copied once, and whatever it
            // holds at that moment decides whether that property is compared. A non-null but empty
            // selection lets no check through, so the result is empty even when the models differ.
            // Neither model is read on that path, so null arguments go unnoticed there.
            if (SiteCollectionViewModel.sitecollectionSelectedProperties != null)
            {
                // Each block here has one shape. The selection is asked whether it contains the
                // property's name, written exactly as the property is named, and only then are the
                // two values compared. The key and the label differ: the key is the property name,
                // while the label is a spaced, mostly lower-case phrase. A selection built from
                // labels such as "Allow anonomous" would not match this key.
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("AllowAnonomous"))
                {
                    // The != used throughout is the operator of each property's own type. It
                    // compares by value for strings and the built-in numeric, Boolean and date
                    // types, and by reference for a class type that does not overload it. For
                    // strings and nullable value types, two nulls count as equal, so a value that
                    // is null on both sides is not reported.
                    if (siteSource.AllowAnonomous != siteDestination.AllowAnonomous)
                    {
                        // The label, not the property name, is what reaches the caller. Any code
                        // that looks for a particular difference in the returned list has to match
                        // this exact text, spelling included.
                        lst.Add("Allow anonomous");
                    }
                }
                // The selection is consulted afresh for each key, so one lookup runs per property.
                // With a selection holding only a few names, most blocks do a lookup and then skip
                // the comparison.
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("AllowDesigner"))
                {
                    if (siteSource.AllowDesigner != siteDestination.AllowDesigner)
                    {
                        lst.Add("Allow designer");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("AllowMasterPageEditing"))
                {
                    if (siteSource.AllowMasterPageEditing != siteDestination.AllowMasterPageEditing)
                    {
                        lst.Add("Allow master page editing");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("AllowRevertFromTemplate"))
                {
                    if (siteSource.AllowRevertFromTemplate != siteDestination.AllowRevertFromTemplate)
                    {
                        lst.Add("Allow revert from template");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("AllowRSSFeed"))
                {
                    if (siteSource.AllowRSSFeed != siteDestination.AllowRSSFeed)
                    {
                        lst.Add("Allow RSS feed");
                    }
                }
                // Each check is independent of the ones before it. A difference found earlier does
                // not stop later checks, so one call can report many properties at once.
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("AllowUnsafeUpdates"))
                {
                    if (siteSource.AllowUnsafeUpdates != siteDestination.AllowUnsafeUpdates)
                    {
                        lst.Add("Allow unsafe updates");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("AllWebs"))
                {
                    if (siteSource.AllWebs != siteDestination.AllWebs)
                    {
                        lst.Add("All webs");
                    }
                }
                // Where the label equals the property name, as with Archived, Owner, Port, Zone
                // and URL, the same word serves as both selection key and result text. That holds
                // only for these entries and cannot be relied on in general.
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("Archived"))
                {
                    if (siteSource.Archived != siteDestination.Archived)
                    {
                        lst.Add("Archived");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("AuditLogTrimmingCallout"))
                {
                    if (siteSource.AuditLogTrimmingCallout != siteDestination.AuditLogTrimmingCallout)
                    {
                        lst.Add("Audit log trimming callout");
                    }
                }
                // The two audit log trimming entries have separate keys, so selecting
                // AuditLogTrimmingCallout alone leaves the retention value uncompared.
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("AuditLogTrimmingRetention"))
                {
                    if (siteSource.AuditLogTrimmingRetention != siteDestination.AuditLogTrimmingRetention)
                    {
                        lst.Add("Audit log trimming retention");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("AverageResourceUsage"))
                {
                    if (siteSource.AverageResourceUsage != siteDestination.AverageResourceUsage)
                    {
                        lst.Add("Average resource usage");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("BrowserDocumentsEnabled"))
                {
                    if (siteSource.BrowserDocumentsEnabled != siteDestination.BrowserDocumentsEnabled)
                    {
                        lst.Add("Browser documents enabled");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("CanUpgrade"))
                {
                    if (siteSource.CanUpgrade != siteDestination.CanUpgrade)
                    {
                        lst.Add("Can upgrade");
                    }
                }
                // CertificationDate is compared here and in the unselected branch, but
                // GetLiveDifference has no check for it. A changed certification date shows up
                // only through GetDifference.
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("CertificationDate"))
                {
                    if (siteSource.CertificationDate != siteDestination.CertificationDate)
                    {
                        lst.Add("Certification date");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("CompatibilityLevel"))
                {
                    if (siteSource.CompatibilityLevel != siteDestination.CompatibilityLevel)
                    {
                        lst.Add("Compatibility level");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("ConfirmUsage"))
                {
                    if (siteSource.ConfirmUsage != siteDestination.ConfirmUsage)
                    {
                        lst.Add("Confirm usage");
                    }
                }
                // AverageResourceUsage and CurrentResourceUsage are compared exactly with !=, with
                // no tolerance. Any change between the two values, however small, adds its label.
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("CurrentResourceUsage"))
                {
                    if (siteSource.CurrentResourceUsage != siteDestination.CurrentResourceUsage)
                    {
                        lst.Add("Current resource usage");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("DeadWebNotificationCount"))
                {
                    if (siteSource.DeadWebNotificationCount != siteDestination.DeadWebNotificationCount)
                    {
                        lst.Add("Dead web notification count");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("EvalSite"))
                {
                    if (siteSource.EvalSite != siteDestination.EvalSite)
                    {
                        // The label for EvalSite keeps the property name unspaced, as do
                        // PortalName, QuotaID and ReadOnly further down, unlike the spaced phrases
                        // used for most other properties.
                        lst.Add("EvalSite");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("ExpirationDate"))
                {
                    if (siteSource.ExpirationDate != siteDestination.ExpirationDate)
                    {
                        lst.Add("Expiration date");
                    }
                }
                // HostHeader and HostName have separate keys and labels, and both are compared
                // only by GetDifference.
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("HostHeader"))
                {
                    if (siteSource.HostHeader != siteDestination.HostHeader)
                    {
                        lst.Add("Host header");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("HostName"))
                {
                    if (siteSource.HostName != siteDestination.HostName)
                    {
                        lst.Add("Host name");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("Impersonating"))
                {
                    if (siteSource.Impersonating != siteDestination.Impersonating)
                    {
                        lst.Add("Impersonating");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("InvitedUserMaximumLevel"))
                {
                    if (siteSource.InvitedUserMaximumLevel != siteDestination.InvitedUserMaximumLevel)
                    {
                        lst.Add("Invited user maximum level");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("LastContentModifiedDate"))
                {
                    if (siteSource.LastContentModifiedDate != siteDestination.LastContentModifiedDate)
                    {
                        lst.Add("Last content modified date");
                    }
                }
                // The key is LastSecurityModified, without the Date suffix that
                // LastContentModifiedDate carries. A selection entry needs the exact form used
                // here.
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("LastSecurityModified"))
                {
                    if (siteSource.LastSecurityModified != siteDestination.LastSecurityModified)
                    {
                        lst.Add("Last security modified");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("LockIssues"))
                {
                    if (siteSource.LockIssues != siteDestination.LockIssues)
                    {
                        lst.Add("Lock issues");
                    }
                }
                // Key and label both spell Maintainance this way, and the selection entry has to
                // match it.
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("MaintainanceMode"))
                {
                    if (siteSource.MaintainanceMode != siteDestination.MaintainanceMode)
                    {
                        lst.Add("Maintainance mode");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("NeedsUpgrade"))
                {
                    if (siteSource.NeedsUpgrade != siteDestination.NeedsUpgrade)
                    {
                        lst.Add("Needs upgrade");
                    }
                }
                // The key uses a capital G in OutGoingEmailAddress, and the label splits it into
                // "Out going". Matching code on either side has to use these forms.
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("OutGoingEmailAddress"))
                {
                    if (siteSource.OutGoingEmailAddress != siteDestination.OutGoingEmailAddress)
                    {
                        lst.Add("Out going email address");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("Owner"))
                {
                    if (siteSource.Owner != siteDestination.Owner)
                    {
                        lst.Add("Owner");
                    }
                }
                // Example: the selection contains "Owner" and "Port". The source's Owner differs
                // from the destination's, Port matches, and Zone also differs. The Owner check
                // adds "Owner", this check adds nothing, and the Zone check is skipped because
                // Zone is not selected, giving ["Owner"]. With the selection null, the else branch
                // would return ["Owner", "Zone"].
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("Port"))
                {
                    if (siteSource.Port != siteDestination.Port)
                    {
                        lst.Add("Port");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("PortalName"))
                {
                    if (siteSource.PortalName != siteDestination.PortalName)
                    {
                        lst.Add("PortalName");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("QuotaID"))
                {
                    if (siteSource.QuotaID != siteDestination.QuotaID)
                    {
                        lst.Add("QuotaID");
                    }
                }
                // ReadLocked, ReadOnly and WriteLocked are three separate checks. Models that
                // differ in one lock state report only that state's label, and the label does not
                // say which value each side holds.
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("ReadLocked"))
                {
                    if (siteSource.ReadLocked != siteDestination.ReadLocked)
                    {
                        lst.Add("Read locked");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("ReadOnly"))
                {
                    if (siteSource.ReadOnly != siteDestination.ReadOnly)
                    {
                        lst.Add("ReadOnly");
                    }
                }
                // The key and label here are spelled "Resouec". The selection must carry this
                // exact spelling for the property to be compared, so a key spelled
                // ResourceQuotaExceededNotificationSent would leave it out.
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("ResouecQuotaExceededNotificationSent"))
                {
                    if (siteSource.ResouecQuotaExceededNotificationSent != siteDestination.ResouecQuotaExceededNotificationSent)
                    {
                        lst.Add("Resouec quota exceeded notification sent");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("ResourceQuotaExceeded"))
                {
                    if (siteSource.ResourceQuotaExceeded != siteDestination.ResourceQuotaExceeded)
                    {
                        lst.Add("Resource quota exceeded");
                    }
                }
                // The two notification-sent flags, ResouecQuotaExceededNotificationSent and
                // ResourceQuotaWarningNotificationSent, spell their first word differently. Only
                // the first one is spelled Resouec, in both key and label.
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("ResourceQuotaWarningNotificationSent"))
                {
                    if (siteSource.ResourceQuotaWarningNotificationSent != siteDestination.ResourceQuotaWarningNotificationSent)
                    {
                        lst.Add("Resource quota warning notification sent");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("SchemaVersion"))
                {
                    if (siteSource.SchemaVersion != siteDestination.SchemaVersion)
                    {
                        lst.Add("Schema version");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("ServerRelativeURL"))
                {
                    if (siteSource.ServerRelativeURL != siteDestination.ServerRelativeURL)
                    {
                        lst.Add("Server relative URL");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("ShareByEmailEnabled"))
                {
                    if (siteSource.ShareByEmailEnabled != siteDestination.ShareByEmailEnabled)
                    {
                        lst.Add("Share by email enabled");
                    }
                }
                // The key here is written SharebyLinkEnabled, with a lower-case b, while the
                // neighbouring key is ShareByEmailEnabled. A selection entry must follow each
                // casing as written here whenever the selection compares names case-sensitively.
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("SharebyLinkEnabled"))
                {
                    if (siteSource.SharebyLinkEnabled != siteDestination.SharebyLinkEnabled)
                    {
                        lst.Add("Share by link enabled");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("ShowURLStructure"))
                {
                    if (siteSource.ShowURLStructure != siteDestination.ShowURLStructure)
                    {
                        lst.Add("Show URL structure");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("SiteSubscription"))
                {
                    if (siteSource.SiteSubscription != siteDestination.SiteSubscription)
                    {
                        lst.Add("Site subscription");
                    }
                }
                // The key ends in a lower-case Id, while the label reads "Source site ID".
                // WebApplicationID and QuotaID use an upper-case ID in their keys.
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("SourceSiteId"))
                {
                    if (siteSource.SourceSiteId != siteDestination.SourceSiteId)
                    {
                        lst.Add("Source site ID");
                    }
                }
                // StorageLevelWarning and StorageMaximumLevel are separate keys, so a selection
                // can compare the warning level without the maximum.
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("StorageLevelWarning"))
                {
                    if (siteSource.StorageLevelWarning != siteDestination.StorageLevelWarning)
                    {
                        lst.Add("Storage level warning");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("StorageMaximumLevel"))
                {
                    if (siteSource.StorageMaximumLevel != siteDestination.StorageMaximumLevel)
                    {
                        lst.Add("Storage maximum level");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("SyndicationEnabled"))
                {
                    if (siteSource.SyndicationEnabled != siteDestination.SyndicationEnabled)
                    {
                        lst.Add("Syndication enabled");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("TrimAuditLog"))
                {
                    if (siteSource.TrimAuditLog != siteDestination.TrimAuditLog)
                    {
                        lst.Add("Trim audit log");
                    }
                }
                // URL, like HostHeader, HostName, Port and WebApplicationID, is checked on both
                // branches of GetDifference but never by GetLiveDifference.
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("URL"))
                {
                    if (siteSource.URL != siteDestination.URL)
                    {
                        lst.Add("URL");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("UserAccountDirectoryPath"))
                {
                    if (siteSource.UserAccountDirectoryPath != siteDestination.UserAccountDirectoryPath)
                    {
                        lst.Add("User account directory path");
                    }
                }
                // The three UserCode entries are compared independently. Selecting UserCodeEnabled
                // does not bring in the maximum or warning levels.
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("UserCodeEnabled"))
                {
                    if (siteSource.UserCodeEnabled != siteDestination.UserCodeEnabled)
                    {
                        lst.Add("User code enabled");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("UserCodeMaximumLevel"))
                {
                    if (siteSource.UserCodeMaximumLevel != siteDestination.UserCodeMaximumLevel)
                    {
                        lst.Add("User code maximum level");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("UserCodeWarningLevel"))
                {
                    if (siteSource.UserCodeWarningLevel != siteDestination.UserCodeWarningLevel)
                    {
                        lst.Add("User code warning level");
                    }
                }
                // The key capitalises Flow in UserDefinedWorkFlowEnabled, while the label writes
                // "Workflow" as one word with a capital W.
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("UserDefinedWorkFlowEnabled"))
                {
                    if (siteSource.UserDefinedWorkFlowEnabled != siteDestination.UserDefinedWorkFlowEnabled)
                    {
                        lst.Add("User defined Workflow enabled");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("WarningNotificationSent"))
                {
                    if (siteSource.WarningNotificationSent != siteDestination.WarningNotificationSent)
                    {
                        lst.Add("Warning notification sent");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("WebApplicationID"))
                {
                    if (siteSource.WebApplicationID != siteDestination.WebApplicationID)
                    {
                        lst.Add("Web application ID");
                    }
                }
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("WriteLocked"))
                {
                    if (siteSource.WriteLocked != siteDestination.WriteLocked)
                    {
                        lst.Add("Write locked");
                    }
                }
                // Zone is the last check, so when it is selected and differs, its label is always
                // the final entry of the list. The order of labels as a whole follows the order of
                // these blocks, not the order of names in the selection.
                if (SiteCollectionViewModel.sitecollectionSelectedProperties.Contains("Zone"))
                {
                    if (siteSource.Zone != siteDestination.Zone)
                    {
                        lst.Add("Zone");
                    }
                }
            }
            else
            {
                // With no selection, each of the sixty properties is compared in the same order
                // and with the same labels as above. For the same pair of models, this branch
                // therefore returns a superset of what any selection could produce. A property
                // added to only one branch would be reported or not depending on whether a
                // selection is set. Both models are read at once here, so a null source or
                // destination fails at the first comparison.
                if (siteSource.AllowAnonomous != siteDestination.AllowAnonomous)
                {
                    lst.Add("Allow anonomous");
                }
                if (siteSource.AllowDesigner != siteDestination.AllowDesigner)
                {
                    lst.Add("Allow designer");
                }
                if (siteSource.AllowMasterPageEditing != siteDestination.AllowMasterPageEditing)
                {
                    lst.Add("Allow master page editing");
                }
                if (siteSource.AllowRevertFromTemplate != siteDestination.AllowRevertFromTemplate)
                {
                    lst.Add("Allow revert from template");
                }
                if (siteSource.AllowRSSFeed != siteDestination.AllowRSSFeed)
                {
                    lst.Add("Allow RSS feed");
                }
                if (siteSource.AllowUnsafeUpdates != siteDestination.AllowUnsafeUpdates)
                {
                    lst.Add("Allow unsafe updates");
                }
                if (siteSource.AllWebs != siteDestination.AllWebs)
                {
                    lst.Add("All webs");
                }
                // Each check in this branch reads both models directly with no guard, so every
                // call runs all sixty comparisons regardless of how many differ.
                if (siteSource.Archived != siteDestination.Archived)
                {
                    lst.Add("Archived");
                }
                if (siteSource.AuditLogTrimmingCallout != siteDestination.AuditLogTrimmingCallout)
                {
                    lst.Add("Audit log trimming callout");
                }
                if (siteSource.AuditLogTrimmingRetention != siteDestination.AuditLogTrimmingRetention)
                {
                    lst.Add("Audit log trimming retention");
                }
                if (siteSource.AverageResourceUsage != siteDestination.AverageResourceUsage)
                {
                    lst.Add("Average resource usage");
                }
                if (siteSource.BrowserDocumentsEnabled != siteDestination.BrowserDocumentsEnabled)
                {
                    lst.Add("Browser documents enabled");
                }
                if (siteSource.CanUpgrade != siteDestination.CanUpgrade)
                {
                    lst.Add("Can upgrade");
                }
                if (siteSource.CertificationDate != siteDestination.CertificationDate)
                {
                    lst.Add("Certification date");
                }
                if (siteSource.CompatibilityLevel != siteDestination.CompatibilityLevel)
                {
                    lst.Add("Compatibility level");
                }
                if (siteSource.ConfirmUsage != siteDestination.ConfirmUsage)
                {
                    lst.Add("Confirm usage");
                }
                if (siteSource.CurrentResourceUsage != siteDestination.CurrentResourceUsage)
                {
                    lst.Add("Current resource usage");
                }
                if (siteSource.DeadWebNotificationCount != siteDestination.DeadWebNotificationCount)
                {
                    lst.Add("Dead web notification count");
                }
                if (siteSource.EvalSite != siteDestination.EvalSite)
                {
                    lst.Add("EvalSite");
                }
                if (siteSource.ExpirationDate != siteDestination.ExpirationDate)
                {
                    lst.Add("Expiration date");
                }
                if (siteSource.HostHeader != siteDestination.HostHeader)
                {
                    lst.Add("Host header");
                }
                if (siteSource.HostName != siteDestination.HostName)
                {
                    lst.Add("Host name");
                }
                if (siteSource.Impersonating != siteDestination.Impersonating)
                {
                    lst.Add("Impersonating");
                }
                if (siteSource.InvitedUserMaximumLevel != siteDestination.InvitedUserMaximumLevel)
                {
                    lst.Add("Invited user maximum level");
                }
                // A difference in this value alone is enough to make the list non-empty. An empty
                // result requires every compared value, dates included, to match.
                if (siteSource.LastContentModifiedDate != siteDestination.LastContentModifiedDate)
                {
                    lst.Add("Last content modified date");
                }
                if (siteSource.LastSecurityModified != siteDestination.LastSecurityModified)
                {
                    lst.Add("Last security modified");
                }
                if (siteSource.LockIssues != siteDestination.LockIssues)
                {
                    lst.Add("Lock issues");
                }
                if (siteSource.MaintainanceMode != siteDestination.MaintainanceMode)
                {
                    lst.Add("Maintainance mode");
                }
                if (siteSource.NeedsUpgrade != siteDestination.NeedsUpgrade)
                {
                    lst.Add("Needs upgrade");
                }
                if (siteSource.OutGoingEmailAddress != siteDestination.OutGoingEmailAddress)
                {
                    lst.Add("Out going email address");
                }
                // Owner is compared with != on whatever type it has. If Owner is a string, a
                // change only in letter case counts as a difference, since string equality in C#
                // is ordinal and case-sensitive.
                if (siteSource.Owner != siteDestination.Owner)
                {
                    lst.Add("Owner");
                }
                if (siteSource.Port != siteDestination.Port)
                {
                    lst.Add("Port");
                }
                if (siteSource.PortalName != siteDestination.PortalName)
                {
                    lst.Add("PortalName");
                }
                if (siteSource.QuotaID != siteDestination.QuotaID)
                {
                    lst.Add("QuotaID");
                }
                if (siteSource.ReadLocked != siteDestination.ReadLocked)
                {
                    lst.Add("Read locked");
                }
                if (siteSource.ReadOnly != siteDestination.ReadOnly)
                {
                    lst.Add("ReadOnly");
                }
                if (siteSource.ResouecQuotaExceededNotificationSent != siteDestination.ResouecQuotaExceededNotificationSent)
                {
                    lst.Add("Resouec quota exceeded notification sent");
                }
                if (siteSource.ResourceQuotaExceeded != siteDestination.ResourceQuotaExceeded)
                {
                    lst.Add("Resource quota exceeded");
                }
                if (siteSource.ResourceQuotaWarningNotificationSent != siteDestination.ResourceQuotaWarningNotificationSent)
                {
                    lst.Add("Resource quota warning notification sent");
                }
                if (siteSource.SchemaVersion != siteDestination.SchemaVersion)
                {
                    lst.Add("Schema version");
                }
                if (siteSource.ServerRelativeURL != siteDestination.ServerRelativeURL)
                {
                    lst.Add("Server relative URL");
                }
                if (siteSource.ShareByEmailEnabled != siteDestination.ShareByEmailEnabled)
                {
                    lst.Add("Share by email enabled");
                }
                if (siteSource.SharebyLinkEnabled != siteDestination.SharebyLinkEnabled)
                {
                    lst.Add("Share by link enabled");
                }
                if (siteSource.ShowURLStructure != siteDestination.ShowURLStructure)
                {
                    lst.Add("Show URL structure");
                }
                if (siteSource.SiteSubscription != siteDestination.SiteSubscription)
                {
                    lst.Add("Site subscription");
                }
                // This branch and the selected branch use the same labels, so callers see "Source
                // site ID" whichever path produced it.
                if (siteSource.SourceSiteId != siteDestination.SourceSiteId)
                {
                    lst.Add("Source site ID");
                }
                if (siteSource.StorageLevelWarning != siteDestination.StorageLevelWarning)
                {
                    lst.Add("Storage level warning");
                }
                if (siteSource.StorageMaximumLevel != siteDestination.StorageMaximumLevel)
                {
                    lst.Add("Storage maximum level");
                }
                if (siteSource.SyndicationEnabled != siteDestination.SyndicationEnabled)
                {
                    lst.Add("Syndication enabled");
                }
                if (siteSource.TrimAuditLog != siteDestination.TrimAuditLog)
                {
                    lst.Add("Trim audit log");
                }
                if (siteSource.URL != siteDestination.URL)
                {
                    lst.Add("URL");
                }
                if (siteSource.UserAccountDirectoryPath != siteDestination.UserAccountDirectoryPath)
                {
                    lst.Add("User account directory path");
                }
                if (siteSource.UserCodeEnabled != siteDestination.UserCodeEnabled)
                {
                    lst.Add("User code enabled");
                }
                if (siteSource.UserCodeMaximumLevel != siteDestination.UserCodeMaximumLevel)
                {
                    lst.Add("User code maximum level");
                }
                if (siteSource.UserCodeWarningLevel != siteDestination.UserCodeWarningLevel)
                {
                    lst.Add("User code warning level");
                }
                if (siteSource.UserDefinedWorkFlowEnabled != siteDestination.UserDefinedWorkFlowEnabled)
                {
                    lst.Add("User defined Workflow enabled");
                }
                if (siteSource.WarningNotificationSent != siteDestination.WarningNotificationSent)
                {
                    lst.Add("Warning notification sent");
                }
                if (siteSource.WebApplicationID != siteDestination.WebApplicationID)
                {
                    lst.Add("Web application ID");
                }
                if (siteSource.WriteLocked != siteDestination.WriteLocked)
                {
                    lst.Add("Write locked");
                }
                // As in the selected branch, Zone is checked last and closes the list.
                if (siteSource.Zone != siteDestination.Zone)
                {
                    lst.Add("Zone");
                }
            }
            // Both branches fall through to this single return. No exception handling wraps the
            // checks, so a failure reading any property propagates to the caller and no partial
            // list is returned.
            return lst;
        }

        /// <summary>
        /// Returns the List of Live Difference Properties of both the site collections
        /// </summary>
        public static List<string> GetLiveDifference(this SiteCollectionViewModel siteSource,
            SiteCollectionViewModel siteDestination)
        {
            // Compares the two models without consulting sitecollectionSelectedProperties, so its
            // result does not change when a selection is set or cleared. It checks fifty-three
            // properties: the same ones as GetDifference minus seven, in the same order and with
            // the same labels. Its result therefore equals the null-selection result of
            // GetDifference with those seven labels removed. Example: if only Port and Owner
            // differ, this returns ["Owner"], while GetDifference with no selection returns
            // ["Owner", "Port"].
            List<string> lst = new List<string>();

            // Unlike the selection branch of GetDifference, both models are read from the first
            // check on. A null source or destination always raises a NullReferenceException here.
            if (siteSource.AllowAnonomous != siteDestination.AllowAnonomous)
            {
                lst.Add("Allow anonomous");
            }
            if (siteSource.AllowDesigner != siteDestination.AllowDesigner)
            {
                lst.Add("Allow designer");
            }
            if (siteSource.AllowMasterPageEditing != siteDestination.AllowMasterPageEditing)
            {
                lst.Add("Allow master page editing");
            }
            if (siteSource.AllowRevertFromTemplate != siteDestination.AllowRevertFromTemplate)
            {
                lst.Add("Allow revert from template");
            }
            if (siteSource.AllowRSSFeed != siteDestination.AllowRSSFeed)
            {
                lst.Add("Allow RSS feed");
            }
            if (siteSource.AllowUnsafeUpdates != siteDestination.AllowUnsafeUpdates)
            {
                lst.Add("Allow unsafe updates");
            }
            if (siteSource.AllWebs != siteDestination.AllWebs)
            {
                lst.Add("All webs");
            }
            if (siteSource.Archived != siteDestination.Archived)
            {
                lst.Add("Archived");
            }
            if (siteSource.AuditLogTrimmingCallout != siteDestination.AuditLogTrimmingCallout)
            {
                lst.Add("Audit log trimming callout");
            }
            if (siteSource.AuditLogTrimmingRetention != siteDestination.AuditLogTrimmingRetention)
            {
                lst.Add("Audit log trimming retention");
            }
            if (siteSource.AverageResourceUsage != siteDestination.AverageResourceUsage)
            {
                lst.Add("Average resource usage");
            }
            if (siteSource.BrowserDocumentsEnabled != siteDestination.BrowserDocumentsEnabled)
            {
                lst.Add("Browser documents enabled");
            }
            if (siteSource.CanUpgrade != siteDestination.CanUpgrade)
            {
                lst.Add("Can upgrade");
            }
            // No CertificationDate check sits between CanUpgrade and CompatibilityLevel here,
            // unlike in GetDifference. A source and destination that differ only in certification
            // date give an empty list from this method.
            if (siteSource.CompatibilityLevel != siteDestination.CompatibilityLevel)
            {
                lst.Add("Compatibility level");
            }
            if (siteSource.ConfirmUsage != siteDestination.ConfirmUsage)
            {
                lst.Add("Confirm usage");
            }
            if (siteSource.CurrentResourceUsage != siteDestination.CurrentResourceUsage)
            {
                lst.Add("Current resource usage");
            }
            if (siteSource.DeadWebNotificationCount != siteDestination.DeadWebNotificationCount)
            {
                lst.Add("Dead web notification count");
            }
            if (siteSource.EvalSite != siteDestination.EvalSite)
            {
                lst.Add("EvalSite");
            }
            if (siteSource.ExpirationDate != siteDestination.ExpirationDate)
            {
                lst.Add("Expiration date");
            }
            // HostHeader and HostName are not compared here, so two models that differ only in
            // those values count as having no live difference.
            if (siteSource.Impersonating != siteDestination.Impersonating)
            {
                lst.Add("Impersonating");
            }
            if (siteSource.InvitedUserMaximumLevel != siteDestination.InvitedUserMaximumLevel)
            {
                lst.Add("Invited user maximum level");
            }
            if (siteSource.LastContentModifiedDate != siteDestination.LastContentModifiedDate)
            {
                lst.Add("Last content modified date");
            }
            if (siteSource.LastSecurityModified != siteDestination.LastSecurityModified)
            {
                lst.Add("Last security modified");
            }
            if (siteSource.LockIssues != siteDestination.LockIssues)
            {
                lst.Add("Lock issues");
            }
            if (siteSource.MaintainanceMode != siteDestination.MaintainanceMode)
            {
                lst.Add("Maintainance mode");
            }
            if (siteSource.NeedsUpgrade != siteDestination.NeedsUpgrade)
            {
                lst.Add("Needs upgrade");
            }
            if (siteSource.OutGoingEmailAddress != siteDestination.OutGoingEmailAddress)
            {
                lst.Add("Out going email address");
            }
            if (siteSource.Owner != siteDestination.Owner)
            {
                lst.Add("Owner");
            }
            // Port has no check here; the next check after Owner is PortalName, so port
            // differences never appear in this method's result.
            if (siteSource.PortalName != siteDestination.PortalName)
            {
                lst.Add("PortalName");
            }
            if (siteSource.QuotaID != siteDestination.QuotaID)
            {
                lst.Add("QuotaID");
            }
            if (siteSource.ReadLocked != siteDestination.ReadLocked)
            {
                lst.Add("Read locked");
            }
            if (siteSource.ReadOnly != siteDestination.ReadOnly)
            {
                lst.Add("ReadOnly");
            }
            if (siteSource.ResouecQuotaExceededNotificationSent != siteDestination.ResouecQuotaExceededNotificationSent)
            {
                lst.Add("Resouec quota exceeded notification sent");
            }
            if (siteSource.ResourceQuotaExceeded != siteDestination.ResourceQuotaExceeded)
            {
                lst.Add("Resource quota exceeded");
            }
            if (siteSource.ResourceQuotaWarningNotificationSent != siteDestination.ResourceQuotaWarningNotificationSent)
            {
                lst.Add("Resource quota warning notification sent");
            }
            if (siteSource.SchemaVersion != siteDestination.SchemaVersion)
            {
                lst.Add("Schema version");
            }
            // ServerRelativeURL is still compared here even though URL is not, so a difference in
            // the relative path still shows up.
            if (siteSource.ServerRelativeURL != siteDestination.ServerRelativeURL)
            {
                lst.Add("Server relative URL");
            }
            if (siteSource.ShareByEmailEnabled != siteDestination.ShareByEmailEnabled)
            {
                lst.Add("Share by email enabled");
            }
            if (siteSource.SharebyLinkEnabled != siteDestination.SharebyLinkEnabled)
            {
                lst.Add("Share by link enabled");
            }
            if (siteSource.ShowURLStructure != siteDestination.ShowURLStructure)
            {
                lst.Add("Show URL structure");
            }
            if (siteSource.SiteSubscription != siteDestination.SiteSubscription)
            {
                lst.Add("Site subscription");
            }
            // SourceSiteId is skipped between SiteSubscription and StorageLevelWarning, so a
            // differing source site ID never adds a label here.
            if (siteSource.StorageLevelWarning != siteDestination.StorageLevelWarning)
            {
                lst.Add("Storage level warning");
            }
            if (siteSource.StorageMaximumLevel != siteDestination.StorageMaximumLevel)
            {
                lst.Add("Storage maximum level");
            }
            if (siteSource.SyndicationEnabled != siteDestination.SyndicationEnabled)
            {
                lst.Add("Syndication enabled");
            }
            if (siteSource.TrimAuditLog != siteDestination.TrimAuditLog)
            {
                lst.Add("Trim audit log");
            }
            // URL has no check here, although ServerRelativeURL above does, so a difference
            // confined to URL is not reported by this method.
            if (siteSource.UserAccountDirectoryPath != siteDestination.UserAccountDirectoryPath)
            {
                lst.Add("User account directory path");
            }
            if (siteSource.UserCodeEnabled != siteDestination.UserCodeEnabled)
            {
                lst.Add("User code enabled");
            }
            if (siteSource.UserCodeMaximumLevel != siteDestination.UserCodeMaximumLevel)
            {
                lst.Add("User code maximum level");
            }
            if (siteSource.UserCodeWarningLevel != siteDestination.UserCodeWarningLevel)
            {
                lst.Add("User code warning level");
            }
            if (siteSource.UserDefinedWorkFlowEnabled != siteDestination.UserDefinedWorkFlowEnabled)
            {
                lst.Add("User defined Workflow enabled");
            }
            if (siteSource.WarningNotificationSent != siteDestination.WarningNotificationSent)
            {
                lst.Add("Warning notification sent");
            }
            // WebApplicationID is not compared, so the checks go straight from
            // WarningNotificationSent to WriteLocked.
            if (siteSource.WriteLocked != siteDestination.WriteLocked)
            {
                lst.Add("Write locked");
            }
            // Zone is again the final check. On every path, "Zone" ends the list whenever it is
            // compared and differs.
            if (siteSource.Zone != siteDestination.Zone)
            {
                lst.Add("Zone");
            }
            // Like GetDifference, returns a new list whose order follows the checks above. It is
            // empty when all fifty-three compared values match.
            return lst;
        }

        // Define a delegate.
        public delegate void SiteCollectionViewModelCallback(SiteCollectionViewModel siteSource);
    }
}
