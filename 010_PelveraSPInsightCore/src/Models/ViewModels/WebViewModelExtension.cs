/*
 * Compares two WebViewModel instances property by property and returns a list of readable labels,
 * one for each property whose values differ. GetDifference consults the static
 * WebViewModel.webSelectedProperties on every call: when it is null, all 122 properties it knows
 * are compared; otherwise a property is compared only when that collection's Contains accepts the
 * property's name. GetLiveDifference ignores the selection and compares a fixed subset of 116 of
 * those properties. Both methods fill a new list in the order of their checks and write to neither
 * model, so callers need only set the selection before calling GetDifference.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Web.UI.WebControls;
using System.Xml.Serialization;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    /// <summary>
    /// Holds only static extension methods, so each is called on a WebViewModel as if it were an
    /// instance method, with the receiver as the origin and the argument as the destination. The
    /// class has no fields; apart from its two arguments, the one value a method reads is
    /// WebViewModel.webSelectedProperties, which is static and therefore shared by every caller in
    /// the process. For strings and the built-in value types, != gives the same answer either way
    /// round, so swapping origin and destination yields the same labels for those properties.
    /// </summary>
    public static class WebViewModelExtension
    {
        /// <summary>
        /// Delegate type for any method that takes one WebViewModel and returns nothing; the
        /// parameter name marks the model handed in as the source. Because it is nested in this
        /// static class, code outside refers to it as
        /// WebViewModelExtension.WebViewModelExtensionCallback.
        /// </summary>
        public delegate void WebViewModelExtensionCallback(WebViewModel webSource);

        /// <summary>
        /// Returns the labels of properties whose values differ, using the static selection to
        /// choose which properties to test. Worked example: with the selection null and only Title
        /// and Url differing, the result is ["Title", "URL"]; with a selection holding just "Title"
        /// it is ["Title"]; with a selection holding neither name it is empty. A null receiver or
        /// argument does not fail at the call itself, because extension calls on null are legal. It
        /// raises NullReferenceException at the first property the method actually reads, and in
        /// the filtered branch that read happens only after a key is matched.
        /// </summary>
        public static List<string> GetDifference(this WebViewModel webOrigin, WebViewModel webDestination)
        {
            // Created fresh on each call and handed to the caller, so the caller may sort, extend
            // or clear it without affecting later calls. The method never returns null: when no
            // tested property differs, this list comes back empty. No label can appear twice,
            // because every label string in this method is distinct and each property is tested by
            // exactly one if in whichever branch runs.
            List<string> webDifference = new List<string>();

            // The null test picks one of two full sets of checks. A non-null selection acts purely
            // as a filter: a property absent from it is skipped even when its values differ, so a
            // selection that is non-null but empty returns an empty list for any pair of models.
            // The static member is read again inside each condition of the filtered branch, giving
            // up to 122 Contains calls per comparison, so the cost of a call grows with the cost
            // of that collection's Contains.
            if (WebViewModel.webSelectedProperties != null)
            {
                // Each filtered check pairs a key with a label. The key handed to Contains is the
                // property's identifier as written in code, while the label added to the result is
                // display text; for Alerts the two happen to match. Because && short-circuits,
                // neither model's property is read when the key is not selected, which is also why
                // null models pass through this branch without error when no key matches.
                if (WebViewModel.webSelectedProperties.Contains("Alerts") && webOrigin.Alerts != webDestination.Alerts)
                {
                    webDifference.Add("Alerts");
                }
                // Here key and label part ways: the selection has to hold
                // "AllowAutomaticASPXPageIndexing", yet the result receives "Allow automatic ASPX
                // page indexing". Under an exact-match Contains, labels taken from a previous
                // result cannot simply be fed back into webSelectedProperties, since only the
                // identifier form is looked up. Adding a property to the comparison means writing
                // both strings here and the label again in the unfiltered branch below, with the
                // key spelled exactly as the selection stores it.
                if (WebViewModel.webSelectedProperties.Contains("AllowAutomaticASPXPageIndexing") && webOrigin.AllowAutomaticASPXPageIndexing != webDestination.AllowAutomaticASPXPageIndexing)
                {
                    webDifference.Add("Allow automatic ASPX page indexing");
                }
                if (WebViewModel.webSelectedProperties.Contains("AllowDesignerForCurrentUser") && webOrigin.AllowDesignerForCurrentUser != webDestination.AllowDesignerForCurrentUser)
                {
                    webDifference.Add("Allow designer for current user");
                }
                if (WebViewModel.webSelectedProperties.Contains("AllowMasterPageEditingForCurrentUser") && webOrigin.AllowMasterPageEditingForCurrentUser != webDestination.AllowMasterPageEditingForCurrentUser)
                {
                    webDifference.Add("Allow master page editing for current user");
                }
                if (WebViewModel.webSelectedProperties.Contains("AllowRevertFromTemplateForCurrentUser") && webOrigin.AllowRevertFromTemplateForCurrentUser != webDestination.AllowRevertFromTemplateForCurrentUser)
                {
                    webDifference.Add("Allow revert from template for current user");
                }
                if (WebViewModel.webSelectedProperties.Contains("AllowRssFeeds") && webOrigin.AllowRssFeeds != webDestination.AllowRssFeeds)
                {
                    webDifference.Add("Allow Rss feeds");
                }
                if (WebViewModel.webSelectedProperties.Contains("AllowUnsafeUpdates") && webOrigin.AllowUnsafeUpdates != webDestination.AllowUnsafeUpdates)
                {
                    webDifference.Add("Allow unsafe updates");
                }
                if (WebViewModel.webSelectedProperties.Contains("AllRolesForCurrentUser") && webOrigin.AllRolesForCurrentUser != webDestination.AllRolesForCurrentUser)
                {
                    webDifference.Add("All roles for current user");
                }
                // If a property such as AllUsers has a reference type that defines no != operator,
                // this test compares object identity rather than contents. Two models filled
                // separately from the same data will then report it as different, while two models
                // sharing one instance will not. Strings compare by text and value types by value,
                // so which rule applies depends on each property's declared type in WebViewModel,
                // and the same holds for every other check in this file.
                if (WebViewModel.webSelectedProperties.Contains("AllUsers") && webOrigin.AllUsers != webDestination.AllUsers)
                {
                    webDifference.Add("AllUsers");
                }
                if (WebViewModel.webSelectedProperties.Contains("AllWebTemplatesAllowed") && webOrigin.AllWebTemplatesAllowed != webDestination.AllWebTemplatesAllowed)
                {
                    webDifference.Add("All Web templates allowed");
                }
                if (WebViewModel.webSelectedProperties.Contains("AlternateCssUrl") && webOrigin.AlternateCssUrl != webDestination.AlternateCssUrl)
                {
                    webDifference.Add("Alternate css URL");
                }
                if (WebViewModel.webSelectedProperties.Contains("AlternateHeader") && webOrigin.AlternateHeader != webDestination.AlternateHeader)
                {
                    webDifference.Add("Alternate header");
                }
                // Labels are mostly the key split into words, but the casing is not uniform. Some
                // keep the identifier's capitals ("Anonymous PermMask64",
                // "FirstUniqueAncestorWeb"), while others lower-case later words ("Anonymous
                // state"). Code that matches, filters or translates labels should use them exactly
                // as written here rather than deriving them from property names.
                if (WebViewModel.webSelectedProperties.Contains("AnonymousPermMask64") && webOrigin.AnonymousPermMask64 != webDestination.AnonymousPermMask64)
                {
                    webDifference.Add("Anonymous PermMask64");
                }
                if (WebViewModel.webSelectedProperties.Contains("AnonymousState") && webOrigin.AnonymousState != webDestination.AnonymousState)
                {
                    webDifference.Add("Anonymous state");
                }
                if (WebViewModel.webSelectedProperties.Contains("AppDatabaseName") && webOrigin.AppDatabaseName != webDestination.AppDatabaseName)
                {
                    webDifference.Add("App database name");
                }
                if (WebViewModel.webSelectedProperties.Contains("AppDatabaseServerReferenceId") && webOrigin.AppDatabaseServerReferenceId != webDestination.AppDatabaseServerReferenceId)
                {
                    webDifference.Add("App database server reference ID");
                }
                if (WebViewModel.webSelectedProperties.Contains("AppDatabaseTargetApplicationId") && webOrigin.AppDatabaseTargetApplicationId != webDestination.AppDatabaseTargetApplicationId)
                {
                    webDifference.Add("App database target application ID");
                }
                if (WebViewModel.webSelectedProperties.Contains("AppInstanceId") && webOrigin.AppInstanceId != webDestination.AppInstanceId)
                {
                    webDifference.Add("App instance ID");
                }
                // The checks run in order of key compared without regard to case, which is why the
                // ASPX pair follows the App entries and Lists precedes ListTemplates; the result
                // keeps that order. Example: if Audit and Alerts both differ, the list is
                // ["Alerts", "Audit"], whichever of them changed first. Callers that display or
                // store the list in this order depend on new checks being placed at the same
                // sorted position in both branches.
                if (WebViewModel.webSelectedProperties.Contains("ASPXPageIndexed") && webOrigin.ASPXPageIndexed != webDestination.ASPXPageIndexed)
                {
                    webDifference.Add("ASPX page indexed");
                }
                if (WebViewModel.webSelectedProperties.Contains("ASPXPageIndexMode") && webOrigin.ASPXPageIndexMode != webDestination.ASPXPageIndexMode)
                {
                    webDifference.Add("ASPX page index mode");
                }
                // The four group properties are tested separately. A change confined to the owner
                // group adds only "Associated owner group", while a change to both
                // AssociatedGroups and AssociatedMemberGroup adds two labels in that order.
                // Nothing here relates the collection property to the three single-group
                // properties.
                if (WebViewModel.webSelectedProperties.Contains("AssociatedGroups") && webOrigin.AssociatedGroups != webDestination.AssociatedGroups)
                {
                    webDifference.Add("Associated groups");
                }
                if (WebViewModel.webSelectedProperties.Contains("AssociatedMemberGroup") && webOrigin.AssociatedMemberGroup != webDestination.AssociatedMemberGroup)
                {
                    webDifference.Add("Associated member group");
                }
                if (WebViewModel.webSelectedProperties.Contains("AssociatedOwnerGroup") && webOrigin.AssociatedOwnerGroup != webDestination.AssociatedOwnerGroup)
                {
                    webDifference.Add("Associated owner group");
                }
                if (WebViewModel.webSelectedProperties.Contains("AssociatedVisitorGroup") && webOrigin.AssociatedVisitorGroup != webDestination.AssociatedVisitorGroup)
                {
                    webDifference.Add("Associated visitor group");
                }
                if (WebViewModel.webSelectedProperties.Contains("Audit") && webOrigin.Audit != webDestination.Audit)
                {
                    webDifference.Add("Audit");
                }
                if (WebViewModel.webSelectedProperties.Contains("Author") && webOrigin.Author != webDestination.Author)
                {
                    webDifference.Add("Author");
                }
                if (WebViewModel.webSelectedProperties.Contains("AvailableFields") && webOrigin.AvailableFields != webDestination.AvailableFields)
                {
                    webDifference.Add("Available fields");
                }
                if (WebViewModel.webSelectedProperties.Contains("CacheAllSchema") && webOrigin.CacheAllSchema != webDestination.CacheAllSchema)
                {
                    webDifference.Add("Cache all schema");
                }
                if (WebViewModel.webSelectedProperties.Contains("ClientFormWebDataCount") && webOrigin.ClientFormWebDataCount != webDestination.ClientFormWebDataCount)
                {
                    webDifference.Add("Client form Web data count");
                }
                if (WebViewModel.webSelectedProperties.Contains("ClientTag") && webOrigin.ClientTag != webDestination.ClientTag)
                {
                    webDifference.Add("Client Tag");
                }
                if (WebViewModel.webSelectedProperties.Contains("Configuration") && webOrigin.Configuration != webDestination.Configuration)
                {
                    webDifference.Add("Configuration");
                }
                if (WebViewModel.webSelectedProperties.Contains("Created") && webOrigin.Created != webDestination.Created)
                {
                    webDifference.Add("Created");
                }
                if (WebViewModel.webSelectedProperties.Contains("CurrencyLocaleID") && webOrigin.CurrencyLocaleID != webDestination.CurrencyLocaleID)
                {
                    webDifference.Add("Currency locale ID");
                }
                if (WebViewModel.webSelectedProperties.Contains("CurrentChangeToken") && webOrigin.CurrentChangeToken != webDestination.CurrentChangeToken)
                {
                    webDifference.Add("Current change token");
                }
                if (WebViewModel.webSelectedProperties.Contains("CurrentUser") && webOrigin.CurrentUser != webDestination.CurrentUser)
                {
                    webDifference.Add("CurrentUser");
                }
                if (WebViewModel.webSelectedProperties.Contains("CustomJavaScriptFileUrl") && webOrigin.CustomJavaScriptFileUrl != webDestination.CustomJavaScriptFileUrl)
                {
                    webDifference.Add("Custom java script file URL");
                }
                if (WebViewModel.webSelectedProperties.Contains("CustomMasterUrl") && webOrigin.CustomMasterUrl != webDestination.CustomMasterUrl)
                {
                    webDifference.Add("Custom master URL");
                }
                if (WebViewModel.webSelectedProperties.Contains("CustomUploadPage") && webOrigin.CustomUploadPage != webDestination.CustomUploadPage)
                {
                    webDifference.Add("Custom upload page");
                }
                if (WebViewModel.webSelectedProperties.Contains("DescriptionResource") && webOrigin.DescriptionResource != webDestination.DescriptionResource)
                {
                    webDifference.Add("Description resource");
                }
                // Several labels are identical to their keys, for example "DocTemplates",
                // "EventReceivers", "Files" and "WorkflowTemplates". For these, a label taken from
                // a result is also a valid selection key, unlike the labels that were split into
                // words.
                if (WebViewModel.webSelectedProperties.Contains("DocTemplates") && webOrigin.DocTemplates != webDestination.DocTemplates)
                {
                    webDifference.Add("DocTemplates");
                }
                if (WebViewModel.webSelectedProperties.Contains("DocumentLibraryCalloutOfficeWebAppPreviewersDisabled") && webOrigin.DocumentLibraryCalloutOfficeWebAppPreviewersDisabled != webDestination.DocumentLibraryCalloutOfficeWebAppPreviewersDisabled)
                {
                    webDifference.Add("DocumentLibrary callout office WebApp previewers disabled");
                }
                if (WebViewModel.webSelectedProperties.Contains("EffectivePresenceEnabled") && webOrigin.EffectivePresenceEnabled != webDestination.EffectivePresenceEnabled)
                {
                    webDifference.Add("Effective presence enabled");
                }
                if (WebViewModel.webSelectedProperties.Contains("EnableMinimalDownload") && webOrigin.EnableMinimalDownload != webDestination.EnableMinimalDownload)
                {
                    webDifference.Add("Enable minimal download");
                }
                if (WebViewModel.webSelectedProperties.Contains("EventReceivers") && webOrigin.EventReceivers != webDestination.EventReceivers)
                {
                    webDifference.Add("EventReceivers");
                }
                if (WebViewModel.webSelectedProperties.Contains("ExcludeFromOfflineClient") && webOrigin.ExcludeFromOfflineClient != webDestination.ExcludeFromOfflineClient)
                {
                    webDifference.Add("Exclude from offline client");
                }
                if (WebViewModel.webSelectedProperties.Contains("ExecuteUrl") && webOrigin.ExecuteUrl != webDestination.ExecuteUrl)
                {
                    webDifference.Add("Execute URL");
                }
                if (WebViewModel.webSelectedProperties.Contains("Exists") && webOrigin.Exists != webDestination.Exists)
                {
                    webDifference.Add("Exists");
                }
                if (WebViewModel.webSelectedProperties.Contains("FeatureDefinitions") && webOrigin.FeatureDefinitions != webDestination.FeatureDefinitions)
                {
                    webDifference.Add("FeatureDefinitions");
                }
                if (WebViewModel.webSelectedProperties.Contains("FieldTypeDefinitionCollection") && webOrigin.FieldTypeDefinitionCollection != webDestination.FieldTypeDefinitionCollection)
                {
                    webDifference.Add("FieldType Definition collection");
                }
                if (WebViewModel.webSelectedProperties.Contains("FileDialogPostProcessorId") && webOrigin.FileDialogPostProcessorId != webDestination.FileDialogPostProcessorId)
                {
                    webDifference.Add("FileDialog post processor ID");
                }
                if (WebViewModel.webSelectedProperties.Contains("Files") && webOrigin.Files != webDestination.Files)
                {
                    webDifference.Add("Files");
                }
                if (WebViewModel.webSelectedProperties.Contains("FirstUniqueAncestorWeb") && webOrigin.FirstUniqueAncestorWeb != webDestination.FirstUniqueAncestorWeb)
                {
                    webDifference.Add("FirstUniqueAncestorWeb");
                }
                if (WebViewModel.webSelectedProperties.Contains("FirstUniqueRoleDefinitionWeb") && webOrigin.FirstUniqueRoleDefinitionWeb != webDestination.FirstUniqueRoleDefinitionWeb)
                {
                    webDifference.Add("FirstUnique role definition Web");
                }
                if (WebViewModel.webSelectedProperties.Contains("Folders") && webOrigin.Folders != webDestination.Folders)
                {
                    webDifference.Add("Folders");
                }
                if (WebViewModel.webSelectedProperties.Contains("HasUniqueRoleAssignments") && webOrigin.HasUniqueRoleAssignments != webDestination.HasUniqueRoleAssignments)
                {
                    webDifference.Add("Has unique role assignments");
                }
                if (WebViewModel.webSelectedProperties.Contains("HasUniqueRoleDefinitions") && webOrigin.HasUniqueRoleDefinitions != webDestination.HasUniqueRoleDefinitions)
                {
                    webDifference.Add("Has unique role definitions");
                }
                if (WebViewModel.webSelectedProperties.Contains("HideSiteContentsLink") && webOrigin.HideSiteContentsLink != webDestination.HideSiteContentsLink)
                {
                    webDifference.Add("Hide site contents Link");
                }
                if (WebViewModel.webSelectedProperties.Contains("IncludeSupportingFolders") && webOrigin.IncludeSupportingFolders != webDestination.IncludeSupportingFolders)
                {
                    webDifference.Add("Include supporting folders");
                }
                if (WebViewModel.webSelectedProperties.Contains("IndexedPropertyKeys") && webOrigin.IndexedPropertyKeys != webDestination.IndexedPropertyKeys)
                {
                    webDifference.Add("Indexed property keys");
                }
                if (WebViewModel.webSelectedProperties.Contains("IsADAccountCreationMode") && webOrigin.IsADAccountCreationMode != webDestination.IsADAccountCreationMode)
                {
                    webDifference.Add("Is AD account creation mode");
                }
                if (WebViewModel.webSelectedProperties.Contains("IsADEmailEnabled") && webOrigin.IsADEmailEnabled != webDestination.IsADEmailEnabled)
                {
                    webDifference.Add("Is AD email enabled");
                }
                if (WebViewModel.webSelectedProperties.Contains("IsAppWeb") && webOrigin.IsAppWeb != webDestination.IsAppWeb)
                {
                    webDifference.Add("IsAppWeb");
                }
                if (WebViewModel.webSelectedProperties.Contains("IsMultilingual") && webOrigin.IsMultilingual != webDestination.IsMultilingual)
                {
                    webDifference.Add("IsMultilingual");
                }
                if (WebViewModel.webSelectedProperties.Contains("IsRootWeb") && webOrigin.IsRootWeb != webDestination.IsRootWeb)
                {
                    webDifference.Add("IsRootWeb");
                }
                if (WebViewModel.webSelectedProperties.Contains("ItemsInRecycleBin") && webOrigin.ItemsInRecycleBin != webDestination.ItemsInRecycleBin)
                {
                    webDifference.Add("Items in RecycleBin");
                }
                // If a property like Language is a value type, the test compares values directly,
                // so 5 against 6 is reported and 6 against 6 is not. If it is a nullable value
                // type, null on one side and any value, including 0, on the other also counts as a
                // difference.
                if (WebViewModel.webSelectedProperties.Contains("Language") && webOrigin.Language != webDestination.Language)
                {
                    webDifference.Add("Language");
                }
                if (WebViewModel.webSelectedProperties.Contains("LastItemModifiedDate") && webOrigin.LastItemModifiedDate != webDestination.LastItemModifiedDate)
                {
                    webDifference.Add("LastItem modified date");
                }
                if (WebViewModel.webSelectedProperties.Contains("Lists") && webOrigin.Lists != webDestination.Lists)
                {
                    webDifference.Add("Lists");
                }
                if (WebViewModel.webSelectedProperties.Contains("ListTemplates") && webOrigin.ListTemplates != webDestination.ListTemplates)
                {
                    webDifference.Add("ListTemplates");
                }
                if (WebViewModel.webSelectedProperties.Contains("Locale") && webOrigin.Locale != webDestination.Locale)
                {
                    webDifference.Add("Locale");
                }
                if (WebViewModel.webSelectedProperties.Contains("MasterPageReferenceEnabled") && webOrigin.MasterPageReferenceEnabled != webDestination.MasterPageReferenceEnabled)
                {
                    webDifference.Add("MasterPage reference enabled");
                }
                if (WebViewModel.webSelectedProperties.Contains("MasterUrl") && webOrigin.MasterUrl != webDestination.MasterUrl)
                {
                    webDifference.Add("Master URL");
                }
                if (WebViewModel.webSelectedProperties.Contains("Modules") && webOrigin.Modules != webDestination.Modules)
                {
                    webDifference.Add("Modules");
                }
                // Name and Title are separate checks with separate keys, so a selection holding
                // only "Title" ignores a change to Name, and the reverse.
                if (WebViewModel.webSelectedProperties.Contains("Name") && webOrigin.Name != webDestination.Name)
                {
                    webDifference.Add("Name");
                }
                if (WebViewModel.webSelectedProperties.Contains("NoCrawl") && webOrigin.NoCrawl != webDestination.NoCrawl)
                {
                    webDifference.Add("NoCrawl");
                }
                if (WebViewModel.webSelectedProperties.Contains("NonHostHeaderUrl") && webOrigin.NonHostHeaderUrl != webDestination.NonHostHeaderUrl)
                {
                    webDifference.Add("Non host header Url");
                }
                if (WebViewModel.webSelectedProperties.Contains("OverwriteTranslationsOnChange") && webOrigin.OverwriteTranslationsOnChange != webDestination.OverwriteTranslationsOnChange)
                {
                    webDifference.Add("Overwrite translations onchange");
                }
                if (WebViewModel.webSelectedProperties.Contains("ParentWebId") && webOrigin.ParentWebId != webDestination.ParentWebId)
                {
                    webDifference.Add("ParentWebId");
                }
                if (WebViewModel.webSelectedProperties.Contains("ParserEnabled") && webOrigin.ParserEnabled != webDestination.ParserEnabled)
                {
                    webDifference.Add("Parser enabled");
                }
                if (WebViewModel.webSelectedProperties.Contains("PortalMember") && webOrigin.PortalMember != webDestination.PortalMember)
                {
                    webDifference.Add("Portal member");
                }
                if (WebViewModel.webSelectedProperties.Contains("PortalName") && webOrigin.PortalName != webDestination.PortalName)
                {
                    webDifference.Add("Portal name");
                }
                if (WebViewModel.webSelectedProperties.Contains("PortalSubscriptionUrl") && webOrigin.PortalSubscriptionUrl != webDestination.PortalSubscriptionUrl)
                {
                    webDifference.Add("Portal subscription Url");
                }
                if (WebViewModel.webSelectedProperties.Contains("PortalUrl") && webOrigin.PortalUrl != webDestination.PortalUrl)
                {
                    webDifference.Add("Portal Url");
                }
                if (WebViewModel.webSelectedProperties.Contains("PresenceEnabled") && webOrigin.PresenceEnabled != webDestination.PresenceEnabled)
                {
                    webDifference.Add("Presence enabled");
                }
                if (WebViewModel.webSelectedProperties.Contains("Provisioned") && webOrigin.Provisioned != webDestination.Provisioned)
                {
                    webDifference.Add("Provisioned");
                }
                if (WebViewModel.webSelectedProperties.Contains("QuickLaunchEnabled") && webOrigin.QuickLaunchEnabled != webDestination.QuickLaunchEnabled)
                {
                    webDifference.Add("QuickLaunch enabled");
                }
                if (WebViewModel.webSelectedProperties.Contains("RecycleBinEnabled") && webOrigin.RecycleBinEnabled != webDestination.RecycleBinEnabled)
                {
                    webDifference.Add("RecycleBin enabled");
                }
                // The three regional-settings properties have separate keys, so selecting
                // "RegionalSettingsDateFormat" tests only the date format; calendar type and
                // installed languages need their own entries in the selection.
                if (WebViewModel.webSelectedProperties.Contains("RegionalSettingsCalendarType") && webOrigin.RegionalSettingsCalendarType != webDestination.RegionalSettingsCalendarType)
                {
                    webDifference.Add("Regional settings calendar type");
                }
                if (WebViewModel.webSelectedProperties.Contains("RegionalSettingsDateFormat") && webOrigin.RegionalSettingsDateFormat != webDestination.RegionalSettingsDateFormat)
                {
                    webDifference.Add("Regional settings date format");
                }
                if (WebViewModel.webSelectedProperties.Contains("RegionalSettingsInstalledLanguages") && webOrigin.RegionalSettingsInstalledLanguages != webDestination.RegionalSettingsInstalledLanguages)
                {
                    webDifference.Add("Regional settings installed languages");
                }
                if (WebViewModel.webSelectedProperties.Contains("RequestAccessEmail") && webOrigin.RequestAccessEmail != webDestination.RequestAccessEmail)
                {
                    webDifference.Add("Request access email");
                }
                if (WebViewModel.webSelectedProperties.Contains("RequestAccessEnabled") && webOrigin.RequestAccessEnabled != webDestination.RequestAccessEnabled)
                {
                    webDifference.Add("RequestAccess enabled");
                }
                if (WebViewModel.webSelectedProperties.Contains("RequireDynamicCanary") && webOrigin.RequireDynamicCanary != webDestination.RequireDynamicCanary)
                {
                    webDifference.Add("Require dynamic canary");
                }
                if (WebViewModel.webSelectedProperties.Contains("RootFolder") && webOrigin.RootFolder != webDestination.RootFolder)
                {
                    webDifference.Add("RootFolder");
                }
                if (WebViewModel.webSelectedProperties.Contains("SaveSiteAsTemplateEnabled") && webOrigin.SaveSiteAsTemplateEnabled != webDestination.SaveSiteAsTemplateEnabled)
                {
                    webDifference.Add("Save site as template enabled");
                }
                if (WebViewModel.webSelectedProperties.Contains("ServerRelativeUrl") && webOrigin.ServerRelativeUrl != webDestination.ServerRelativeUrl)
                {
                    webDifference.Add("Server Relative Url");
                }
                if (WebViewModel.webSelectedProperties.Contains("ShowUrlStructureForCurrentUser") && webOrigin.ShowUrlStructureForCurrentUser != webDestination.ShowUrlStructureForCurrentUser)
                {
                    webDifference.Add("Show URL structure for current user");
                }
                if (WebViewModel.webSelectedProperties.Contains("Site") && webOrigin.Site != webDestination.Site)
                {
                    webDifference.Add("Site");
                }
                if (WebViewModel.webSelectedProperties.Contains("SiteAdministrators") && webOrigin.SiteAdministrators != webDestination.SiteAdministrators)
                {
                    webDifference.Add("Site administrators");
                }
                if (WebViewModel.webSelectedProperties.Contains("SiteClientTag") && webOrigin.SiteClientTag != webDestination.SiteClientTag)
                {
                    webDifference.Add("Site client tag");
                }
                if (WebViewModel.webSelectedProperties.Contains("SiteLogoDescription") && webOrigin.SiteLogoDescription != webDestination.SiteLogoDescription)
                {
                    webDifference.Add("Site logo description");
                }
                if (WebViewModel.webSelectedProperties.Contains("SiteLogoUrl") && webOrigin.SiteLogoUrl != webDestination.SiteLogoUrl)
                {
                    webDifference.Add("Site logo URL");
                }
                if (WebViewModel.webSelectedProperties.Contains("SiteUserInfoList") && webOrigin.SiteUserInfoList != webDestination.SiteUserInfoList)
                {
                    webDifference.Add("Site user info list");
                }
                if (WebViewModel.webSelectedProperties.Contains("SyndicationEnabled") && webOrigin.SyndicationEnabled != webDestination.SyndicationEnabled)
                {
                    webDifference.Add("Syndication enabled");
                }
                if (WebViewModel.webSelectedProperties.Contains("ThemedCssFolderUrl") && webOrigin.ThemedCssFolderUrl != webDestination.ThemedCssFolderUrl)
                {
                    webDifference.Add("Themed css folder URL");
                }
                // If Title is a string, the comparison is ordinal and case-sensitive, so "Team"
                // against "team" is reported. Null on one side and "" on the other also counts as
                // a difference, even though both may display as blank.
                if (WebViewModel.webSelectedProperties.Contains("Title") && webOrigin.Title != webDestination.Title)
                {
                    webDifference.Add("Title");
                }
                if (WebViewModel.webSelectedProperties.Contains("TreeViewEnabled") && webOrigin.TreeViewEnabled != webDestination.TreeViewEnabled)
                {
                    webDifference.Add("TreeView enabled");
                }
                if (WebViewModel.webSelectedProperties.Contains("UICulture") && webOrigin.UICulture != webDestination.UICulture)
                {
                    webDifference.Add("UI culture");
                }
                if (WebViewModel.webSelectedProperties.Contains("UIVersion") && webOrigin.UIVersion != webDestination.UIVersion)
                {
                    webDifference.Add("UI version");
                }
                if (WebViewModel.webSelectedProperties.Contains("Url") && webOrigin.Url != webDestination.Url)
                {
                    webDifference.Add("URL");
                }
                if (WebViewModel.webSelectedProperties.Contains("UserCustomActions") && webOrigin.UserCustomActions != webDestination.UserCustomActions)
                {
                    webDifference.Add("User custom actions");
                }
                // UserIsSiteAdmin and UserIsWebAdmin are independent checks; if both differ, "User
                // is site admin" and then "User is Web admin" are both added.
                if (WebViewModel.webSelectedProperties.Contains("UserIsSiteAdmin") && webOrigin.UserIsSiteAdmin != webDestination.UserIsSiteAdmin)
                {
                    webDifference.Add("User is site admin");
                }
                if (WebViewModel.webSelectedProperties.Contains("UserIsWebAdmin") && webOrigin.UserIsWebAdmin != webDestination.UserIsWebAdmin)
                {
                    webDifference.Add("User is Web admin");
                }
                if (WebViewModel.webSelectedProperties.Contains("UserResources") && webOrigin.UserResources != webDestination.UserResources)
                {
                    webDifference.Add("User resources");
                }
                if (WebViewModel.webSelectedProperties.Contains("Users") && webOrigin.Users != webDestination.Users)
                {
                    webDifference.Add("Users");
                }
                if (WebViewModel.webSelectedProperties.Contains("ViewStyles") && webOrigin.ViewStyles != webDestination.ViewStyles)
                {
                    webDifference.Add("View styles");
                }
                if (WebViewModel.webSelectedProperties.Contains("Webs") && webOrigin.Webs != webDestination.Webs)
                {
                    webDifference.Add("Webs");
                }
                if (WebViewModel.webSelectedProperties.Contains("WebTemplate") && webOrigin.WebTemplate != webDestination.WebTemplate)
                {
                    webDifference.Add("WebTemplate");
                }
                if (WebViewModel.webSelectedProperties.Contains("WebTemplateId") && webOrigin.WebTemplateId != webDestination.WebTemplateId)
                {
                    webDifference.Add("Web template ID");
                }
                if (WebViewModel.webSelectedProperties.Contains("WorkflowAssociations") && webOrigin.WorkflowAssociations != webDestination.WorkflowAssociations)
                {
                    webDifference.Add("WorkflowAssociations");
                }
                if (WebViewModel.webSelectedProperties.Contains("Workflows") && webOrigin.Workflows != webDestination.Workflows)
                {
                    webDifference.Add("Workflows");
                }
                // Last filtered check. An entry in webSelectedProperties that matches none of the
                // 122 keys above is never looked up, so an unknown or differently spelled name
                // produces neither an error nor a label. The caller sees only properties that both
                // appear in the selection and differ.
                if (WebViewModel.webSelectedProperties.Contains("WorkflowTemplates") && webOrigin.WorkflowTemplates != webDestination.WorkflowTemplates)
                {
                    webDifference.Add("WorkflowTemplates");
                }
            }
            else
            {
                // Runs when no selection is set and tests the same 122 properties, in the same
                // order and with the same labels, as the filtered branch. A selection holding
                // every key above therefore produces the same list as a null selection. Unlike the
                // filtered branch, nothing guards the property reads here, so a null origin or
                // destination raises NullReferenceException at this first comparison.
                if (webOrigin.Alerts != webDestination.Alerts)
                {
                    webDifference.Add("Alerts");
                }
                // In this branch all 122 properties of each model are read on every call,
                // including ones no caller may need.
                if (webOrigin.AllowAutomaticASPXPageIndexing != webDestination.AllowAutomaticASPXPageIndexing)
                {
                    webDifference.Add("Allow automatic ASPX page indexing");
                }
                if (webOrigin.AllowDesignerForCurrentUser != webDestination.AllowDesignerForCurrentUser)
                {
                    webDifference.Add("Allow designer for current user");
                }
                if (webOrigin.AllowMasterPageEditingForCurrentUser != webDestination.AllowMasterPageEditingForCurrentUser)
                {
                    webDifference.Add("Allow master page editing for current user");
                }
                if (webOrigin.AllowRevertFromTemplateForCurrentUser != webDestination.AllowRevertFromTemplateForCurrentUser)
                {
                    webDifference.Add("Allow revert from template for current user");
                }
                if (webOrigin.AllowRssFeeds != webDestination.AllowRssFeeds)
                {
                    webDifference.Add("Allow Rss feeds");
                }
                if (webOrigin.AllowUnsafeUpdates != webDestination.AllowUnsafeUpdates)
                {
                    webDifference.Add("Allow unsafe updates");
                }
                if (webOrigin.AllRolesForCurrentUser != webDestination.AllRolesForCurrentUser)
                {
                    webDifference.Add("All roles for current user");
                }
                if (webOrigin.AllUsers != webDestination.AllUsers)
                {
                    webDifference.Add("AllUsers");
                }
                if (webOrigin.AllWebTemplatesAllowed != webDestination.AllWebTemplatesAllowed)
                {
                    webDifference.Add("All Web templates allowed");
                }
                if (webOrigin.AlternateCssUrl != webDestination.AlternateCssUrl)
                {
                    webDifference.Add("Alternate css URL");
                }
                if (webOrigin.AlternateHeader != webDestination.AlternateHeader)
                {
                    webDifference.Add("Alternate header");
                }
                if (webOrigin.AnonymousPermMask64 != webDestination.AnonymousPermMask64)
                {
                    webDifference.Add("Anonymous PermMask64");
                }
                if (webOrigin.AnonymousState != webDestination.AnonymousState)
                {
                    webDifference.Add("Anonymous state");
                }
                if (webOrigin.AppDatabaseName != webDestination.AppDatabaseName)
                {
                    webDifference.Add("App database name");
                }
                if (webOrigin.AppDatabaseServerReferenceId != webDestination.AppDatabaseServerReferenceId)
                {
                    webDifference.Add("App database server reference ID");
                }
                if (webOrigin.AppDatabaseTargetApplicationId != webDestination.AppDatabaseTargetApplicationId)
                {
                    webDifference.Add("App database target application ID");
                }
                if (webOrigin.AppInstanceId != webDestination.AppInstanceId)
                {
                    webDifference.Add("App instance ID");
                }
                if (webOrigin.ASPXPageIndexed != webDestination.ASPXPageIndexed)
                {
                    webDifference.Add("ASPX page indexed");
                }
                if (webOrigin.ASPXPageIndexMode != webDestination.ASPXPageIndexMode)
                {
                    webDifference.Add("ASPX page index mode");
                }
                if (webOrigin.AssociatedGroups != webDestination.AssociatedGroups)
                {
                    webDifference.Add("Associated groups");
                }
                if (webOrigin.AssociatedMemberGroup != webDestination.AssociatedMemberGroup)
                {
                    webDifference.Add("Associated member group");
                }
                if (webOrigin.AssociatedOwnerGroup != webDestination.AssociatedOwnerGroup)
                {
                    webDifference.Add("Associated owner group");
                }
                if (webOrigin.AssociatedVisitorGroup != webDestination.AssociatedVisitorGroup)
                {
                    webDifference.Add("Associated visitor group");
                }
                if (webOrigin.Audit != webDestination.Audit)
                {
                    webDifference.Add("Audit");
                }
                if (webOrigin.Author != webDestination.Author)
                {
                    webDifference.Add("Author");
                }
                if (webOrigin.AvailableFields != webDestination.AvailableFields)
                {
                    webDifference.Add("Available fields");
                }
                if (webOrigin.CacheAllSchema != webDestination.CacheAllSchema)
                {
                    webDifference.Add("Cache all schema");
                }
                if (webOrigin.ClientFormWebDataCount != webDestination.ClientFormWebDataCount)
                {
                    webDifference.Add("Client form Web data count");
                }
                if (webOrigin.ClientTag != webDestination.ClientTag)
                {
                    webDifference.Add("Client Tag");
                }
                if (webOrigin.Configuration != webDestination.Configuration)
                {
                    webDifference.Add("Configuration");
                }
                // Keep this block aligned with the filtered one above. If a label were spelled
                // differently between the two, the same difference would be reported under two
                // names depending on whether a selection happens to be set.
                if (webOrigin.Created != webDestination.Created)
                {
                    webDifference.Add("Created");
                }
                if (webOrigin.CurrencyLocaleID != webDestination.CurrencyLocaleID)
                {
                    webDifference.Add("Currency locale ID");
                }
                if (webOrigin.CurrentChangeToken != webDestination.CurrentChangeToken)
                {
                    webDifference.Add("Current change token");
                }
                if (webOrigin.CurrentUser != webDestination.CurrentUser)
                {
                    webDifference.Add("CurrentUser");
                }
                if (webOrigin.CustomJavaScriptFileUrl != webDestination.CustomJavaScriptFileUrl)
                {
                    webDifference.Add("Custom java script file URL");
                }
                if (webOrigin.CustomMasterUrl != webDestination.CustomMasterUrl)
                {
                    webDifference.Add("Custom master URL");
                }
                if (webOrigin.CustomUploadPage != webDestination.CustomUploadPage)
                {
                    webDifference.Add("Custom upload page");
                }
                if (webOrigin.DescriptionResource != webDestination.DescriptionResource)
                {
                    webDifference.Add("Description resource");
                }
                if (webOrigin.DocTemplates != webDestination.DocTemplates)
                {
                    webDifference.Add("DocTemplates");
                }
                if (webOrigin.DocumentLibraryCalloutOfficeWebAppPreviewersDisabled != webDestination.DocumentLibraryCalloutOfficeWebAppPreviewersDisabled)
                {
                    webDifference.Add("DocumentLibrary callout office WebApp previewers disabled");
                }
                if (webOrigin.EffectivePresenceEnabled != webDestination.EffectivePresenceEnabled)
                {
                    webDifference.Add("Effective presence enabled");
                }
                if (webOrigin.EnableMinimalDownload != webDestination.EnableMinimalDownload)
                {
                    webDifference.Add("Enable minimal download");
                }
                if (webOrigin.EventReceivers != webDestination.EventReceivers)
                {
                    webDifference.Add("EventReceivers");
                }
                if (webOrigin.ExcludeFromOfflineClient != webDestination.ExcludeFromOfflineClient)
                {
                    webDifference.Add("Exclude from offline client");
                }
                if (webOrigin.ExecuteUrl != webDestination.ExecuteUrl)
                {
                    webDifference.Add("Execute URL");
                }
                if (webOrigin.Exists != webDestination.Exists)
                {
                    webDifference.Add("Exists");
                }
                if (webOrigin.FeatureDefinitions != webDestination.FeatureDefinitions)
                {
                    webDifference.Add("FeatureDefinitions");
                }
                if (webOrigin.FieldTypeDefinitionCollection != webDestination.FieldTypeDefinitionCollection)
                {
                    webDifference.Add("FieldType Definition collection");
                }
                if (webOrigin.FileDialogPostProcessorId != webDestination.FileDialogPostProcessorId)
                {
                    webDifference.Add("FileDialog post processor ID");
                }
                if (webOrigin.Files != webDestination.Files)
                {
                    webDifference.Add("Files");
                }
                if (webOrigin.FirstUniqueAncestorWeb != webDestination.FirstUniqueAncestorWeb)
                {
                    webDifference.Add("FirstUniqueAncestorWeb");
                }
                if (webOrigin.FirstUniqueRoleDefinitionWeb != webDestination.FirstUniqueRoleDefinitionWeb)
                {
                    webDifference.Add("FirstUnique role definition Web");
                }
                if (webOrigin.Folders != webDestination.Folders)
                {
                    webDifference.Add("Folders");
                }
                if (webOrigin.HasUniqueRoleAssignments != webDestination.HasUniqueRoleAssignments)
                {
                    webDifference.Add("Has unique role assignments");
                }
                if (webOrigin.HasUniqueRoleDefinitions != webDestination.HasUniqueRoleDefinitions)
                {
                    webDifference.Add("Has unique role definitions");
                }
                if (webOrigin.HideSiteContentsLink != webDestination.HideSiteContentsLink)
                {
                    webDifference.Add("Hide site contents Link");
                }
                if (webOrigin.IncludeSupportingFolders != webDestination.IncludeSupportingFolders)
                {
                    webDifference.Add("Include supporting folders");
                }
                if (webOrigin.IndexedPropertyKeys != webDestination.IndexedPropertyKeys)
                {
                    webDifference.Add("Indexed property keys");
                }
                if (webOrigin.IsADAccountCreationMode != webDestination.IsADAccountCreationMode)
                {
                    webDifference.Add("Is AD account creation mode");
                }
                if (webOrigin.IsADEmailEnabled != webDestination.IsADEmailEnabled)
                {
                    webDifference.Add("Is AD email enabled");
                }
                if (webOrigin.IsAppWeb != webDestination.IsAppWeb)
                {
                    webDifference.Add("IsAppWeb");
                }
                if (webOrigin.IsMultilingual != webDestination.IsMultilingual)
                {
                    webDifference.Add("IsMultilingual");
                }
                if (webOrigin.IsRootWeb != webDestination.IsRootWeb)
                {
                    webDifference.Add("IsRootWeb");
                }
                if (webOrigin.ItemsInRecycleBin != webDestination.ItemsInRecycleBin)
                {
                    webDifference.Add("Items in RecycleBin");
                }
                if (webOrigin.Language != webDestination.Language)
                {
                    webDifference.Add("Language");
                }
                if (webOrigin.LastItemModifiedDate != webDestination.LastItemModifiedDate)
                {
                    webDifference.Add("LastItem modified date");
                }
                if (webOrigin.Lists != webDestination.Lists)
                {
                    webDifference.Add("Lists");
                }
                if (webOrigin.ListTemplates != webDestination.ListTemplates)
                {
                    webDifference.Add("ListTemplates");
                }
                if (webOrigin.Locale != webDestination.Locale)
                {
                    webDifference.Add("Locale");
                }
                if (webOrigin.MasterPageReferenceEnabled != webDestination.MasterPageReferenceEnabled)
                {
                    webDifference.Add("MasterPage reference enabled");
                }
                if (webOrigin.MasterUrl != webDestination.MasterUrl)
                {
                    webDifference.Add("Master URL");
                }
                if (webOrigin.Modules != webDestination.Modules)
                {
                    webDifference.Add("Modules");
                }
                if (webOrigin.Name != webDestination.Name)
                {
                    webDifference.Add("Name");
                }
                if (webOrigin.NoCrawl != webDestination.NoCrawl)
                {
                    webDifference.Add("NoCrawl");
                }
                if (webOrigin.NonHostHeaderUrl != webDestination.NonHostHeaderUrl)
                {
                    webDifference.Add("Non host header Url");
                }
                if (webOrigin.OverwriteTranslationsOnChange != webDestination.OverwriteTranslationsOnChange)
                {
                    webDifference.Add("Overwrite translations onchange");
                }
                if (webOrigin.ParentWebId != webDestination.ParentWebId)
                {
                    webDifference.Add("ParentWebId");
                }
                if (webOrigin.ParserEnabled != webDestination.ParserEnabled)
                {
                    webDifference.Add("Parser enabled");
                }
                if (webOrigin.PortalMember != webDestination.PortalMember)
                {
                    webDifference.Add("Portal member");
                }
                if (webOrigin.PortalName != webDestination.PortalName)
                {
                    webDifference.Add("Portal name");
                }
                if (webOrigin.PortalSubscriptionUrl != webDestination.PortalSubscriptionUrl)
                {
                    webDifference.Add("Portal subscription Url");
                }
                if (webOrigin.PortalUrl != webDestination.PortalUrl)
                {
                    webDifference.Add("Portal Url");
                }
                if (webOrigin.PresenceEnabled != webDestination.PresenceEnabled)
                {
                    webDifference.Add("Presence enabled");
                }
                if (webOrigin.Provisioned != webDestination.Provisioned)
                {
                    webDifference.Add("Provisioned");
                }
                if (webOrigin.QuickLaunchEnabled != webDestination.QuickLaunchEnabled)
                {
                    webDifference.Add("QuickLaunch enabled");
                }
                if (webOrigin.RecycleBinEnabled != webDestination.RecycleBinEnabled)
                {
                    webDifference.Add("RecycleBin enabled");
                }
                if (webOrigin.RegionalSettingsCalendarType != webDestination.RegionalSettingsCalendarType)
                {
                    webDifference.Add("Regional settings calendar type");
                }
                if (webOrigin.RegionalSettingsDateFormat != webDestination.RegionalSettingsDateFormat)
                {
                    webDifference.Add("Regional settings date format");
                }
                if (webOrigin.RegionalSettingsInstalledLanguages != webDestination.RegionalSettingsInstalledLanguages)
                {
                    webDifference.Add("Regional settings installed languages");
                }
                if (webOrigin.RequestAccessEmail != webDestination.RequestAccessEmail)
                {
                    webDifference.Add("Request access email");
                }
                if (webOrigin.RequestAccessEnabled != webDestination.RequestAccessEnabled)
                {
                    webDifference.Add("RequestAccess enabled");
                }
                if (webOrigin.RequireDynamicCanary != webDestination.RequireDynamicCanary)
                {
                    webDifference.Add("Require dynamic canary");
                }
                if (webOrigin.RootFolder != webDestination.RootFolder)
                {
                    webDifference.Add("RootFolder");
                }
                if (webOrigin.SaveSiteAsTemplateEnabled != webDestination.SaveSiteAsTemplateEnabled)
                {
                    webDifference.Add("Save site as template enabled");
                }
                if (webOrigin.ServerRelativeUrl != webDestination.ServerRelativeUrl)
                {
                    webDifference.Add("Server Relative Url");
                }
                if (webOrigin.ShowUrlStructureForCurrentUser != webDestination.ShowUrlStructureForCurrentUser)
                {
                    webDifference.Add("Show URL structure for current user");
                }
                if (webOrigin.Site != webDestination.Site)
                {
                    webDifference.Add("Site");
                }
                if (webOrigin.SiteAdministrators != webDestination.SiteAdministrators)
                {
                    webDifference.Add("Site administrators");
                }
                if (webOrigin.SiteClientTag != webDestination.SiteClientTag)
                {
                    webDifference.Add("Site client tag");
                }
                if (webOrigin.SiteLogoDescription != webDestination.SiteLogoDescription)
                {
                    webDifference.Add("Site logo description");
                }
                if (webOrigin.SiteLogoUrl != webDestination.SiteLogoUrl)
                {
                    webDifference.Add("Site logo URL");
                }
                if (webOrigin.SiteUserInfoList != webDestination.SiteUserInfoList)
                {
                    webDifference.Add("Site user info list");
                }
                if (webOrigin.SyndicationEnabled != webDestination.SyndicationEnabled)
                {
                    webDifference.Add("Syndication enabled");
                }
                if (webOrigin.ThemedCssFolderUrl != webDestination.ThemedCssFolderUrl)
                {
                    webDifference.Add("Themed css folder URL");
                }
                if (webOrigin.Title != webDestination.Title)
                {
                    webDifference.Add("Title");
                }
                if (webOrigin.TreeViewEnabled != webDestination.TreeViewEnabled)
                {
                    webDifference.Add("TreeView enabled");
                }
                if (webOrigin.UICulture != webDestination.UICulture)
                {
                    webDifference.Add("UI culture");
                }
                if (webOrigin.UIVersion != webDestination.UIVersion)
                {
                    webDifference.Add("UI version");
                }
                // The key Url maps to the all-capitals label "URL", while labels such as "Non host
                // header Url" and "Portal Url" in this method use mixed case. The labels here
                // match the filtered branch exactly.
                if (webOrigin.Url != webDestination.Url)
                {
                    webDifference.Add("URL");
                }
                if (webOrigin.UserCustomActions != webDestination.UserCustomActions)
                {
                    webDifference.Add("User custom actions");
                }
                if (webOrigin.UserIsSiteAdmin != webDestination.UserIsSiteAdmin)
                {
                    webDifference.Add("User is site admin");
                }
                if (webOrigin.UserIsWebAdmin != webDestination.UserIsWebAdmin)
                {
                    webDifference.Add("User is Web admin");
                }
                if (webOrigin.UserResources != webDestination.UserResources)
                {
                    webDifference.Add("User resources");
                }
                if (webOrigin.Users != webDestination.Users)
                {
                    webDifference.Add("Users");
                }
                if (webOrigin.ViewStyles != webDestination.ViewStyles)
                {
                    webDifference.Add("View styles");
                }
                if (webOrigin.Webs != webDestination.Webs)
                {
                    webDifference.Add("Webs");
                }
                if (webOrigin.WebTemplate != webDestination.WebTemplate)
                {
                    webDifference.Add("WebTemplate");
                }
                if (webOrigin.WebTemplateId != webDestination.WebTemplateId)
                {
                    webDifference.Add("Web template ID");
                }
                if (webOrigin.WorkflowAssociations != webDestination.WorkflowAssociations)
                {
                    webDifference.Add("WorkflowAssociations");
                }
                if (webOrigin.Workflows != webDestination.Workflows)
                {
                    webDifference.Add("Workflows");
                }
                // Final unfiltered check. The largest possible result has 122 labels, reached when
                // every tested property differs.
                if (webOrigin.WorkflowTemplates != webDestination.WorkflowTemplates)
                {
                    webDifference.Add("WorkflowTemplates");
                }

            }
            // Both branches end here, and the list is returned as built, with nothing sorted or
            // removed.
            return webDifference;

        }


        /// <summary>
        /// Compares the same pair of models without consulting webSelectedProperties, so the static
        /// selection has no effect on the result. It tests 116 properties, each of which
        /// GetDifference also tests, in the same sorted order. Worked example: for models that
        /// differ only in Title and Url, this method returns ["Title"], while GetDifference with a
        /// null selection returns ["Title", "URL"]. For the shared properties the labels match
        /// GetDifference word for word, except for the casing of "URL" in four of them, noted at
        /// each.
        /// </summary>
        public static List<string> GetLiveDifference(this WebViewModel webOrigin, WebViewModel webDestination)
        {
            // A new list per call, owned by the caller and returned even when empty.
            List<string> webDifference = new List<string>();

            // The tests here are unconditional, so a null origin or destination raises
            // NullReferenceException on this first read, whatever the static selection holds.
            if (webOrigin.Alerts != webDestination.Alerts)
            {
                webDifference.Add("Alerts");
            }
            if (webOrigin.AllowAutomaticASPXPageIndexing != webDestination.AllowAutomaticASPXPageIndexing)
            {
                webDifference.Add("Allow automatic ASPX page indexing");
            }
            if (webOrigin.AllowDesignerForCurrentUser != webDestination.AllowDesignerForCurrentUser)
            {
                webDifference.Add("Allow designer for current user");
            }
            if (webOrigin.AllowMasterPageEditingForCurrentUser != webDestination.AllowMasterPageEditingForCurrentUser)
            {
                webDifference.Add("Allow master page editing for current user");
            }
            if (webOrigin.AllowRevertFromTemplateForCurrentUser != webDestination.AllowRevertFromTemplateForCurrentUser)
            {
                webDifference.Add("Allow revert from template for current user");
            }
            if (webOrigin.AllowRssFeeds != webDestination.AllowRssFeeds)
            {
                webDifference.Add("Allow Rss feeds");
            }
            if (webOrigin.AllowUnsafeUpdates != webDestination.AllowUnsafeUpdates)
            {
                webDifference.Add("Allow unsafe updates");
            }
            if (webOrigin.AllRolesForCurrentUser != webDestination.AllRolesForCurrentUser)
            {
                webDifference.Add("All roles for current user");
            }
            if (webOrigin.AllUsers != webDestination.AllUsers)
            {
                webDifference.Add("AllUsers");
            }
            if (webOrigin.AllWebTemplatesAllowed != webDestination.AllWebTemplatesAllowed)
            {
                webDifference.Add("All Web templates allowed");
            }
            if (webOrigin.AlternateCssUrl != webDestination.AlternateCssUrl)
            {
                webDifference.Add("Alternate css URL");
            }
            if (webOrigin.AlternateHeader != webDestination.AlternateHeader)
            {
                webDifference.Add("Alternate header");
            }
            if (webOrigin.AnonymousPermMask64 != webDestination.AnonymousPermMask64)
            {
                webDifference.Add("Anonymous PermMask64");
            }
            if (webOrigin.AnonymousState != webDestination.AnonymousState)
            {
                webDifference.Add("Anonymous state");
            }
            if (webOrigin.AppDatabaseName != webDestination.AppDatabaseName)
            {
                webDifference.Add("App database name");
            }
            if (webOrigin.AppDatabaseServerReferenceId != webDestination.AppDatabaseServerReferenceId)
            {
                webDifference.Add("App database server reference ID");
            }
            if (webOrigin.AppDatabaseTargetApplicationId != webDestination.AppDatabaseTargetApplicationId)
            {
                webDifference.Add("App database target application ID");
            }
            if (webOrigin.AppInstanceId != webDestination.AppInstanceId)
            {
                webDifference.Add("App instance ID");
            }
            if (webOrigin.ASPXPageIndexed != webDestination.ASPXPageIndexed)
            {
                webDifference.Add("ASPX page indexed");
            }
            if (webOrigin.ASPXPageIndexMode != webDestination.ASPXPageIndexMode)
            {
                webDifference.Add("ASPX page index mode");
            }
            if (webOrigin.AssociatedGroups != webDestination.AssociatedGroups)
            {
                webDifference.Add("Associated groups");
            }
            if (webOrigin.AssociatedMemberGroup != webDestination.AssociatedMemberGroup)
            {
                webDifference.Add("Associated member group");
            }
            if (webOrigin.AssociatedOwnerGroup != webDestination.AssociatedOwnerGroup)
            {
                webDifference.Add("Associated owner group");
            }
            if (webOrigin.AssociatedVisitorGroup != webDestination.AssociatedVisitorGroup)
            {
                webDifference.Add("Associated visitor group");
            }
            if (webOrigin.Audit != webDestination.Audit)
            {
                webDifference.Add("Audit");
            }
            if (webOrigin.Author != webDestination.Author)
            {
                webDifference.Add("Author");
            }
            if (webOrigin.AvailableFields != webDestination.AvailableFields)
            {
                webDifference.Add("Available fields");
            }
            if (webOrigin.CacheAllSchema != webDestination.CacheAllSchema)
            {
                webDifference.Add("Cache all schema");
            }
            if (webOrigin.ClientFormWebDataCount != webDestination.ClientFormWebDataCount)
            {
                webDifference.Add("Client form Web data count");
            }
            if (webOrigin.ClientTag != webDestination.ClientTag)
            {
                webDifference.Add("Client Tag");
            }
            if (webOrigin.Configuration != webDestination.Configuration)
            {
                webDifference.Add("Configuration");
            }
            // Created is not compared here; in this order it would sit between Configuration and
            // CurrencyLocaleID. Two models that differ only in Created yield an empty list here,
            // but ["Created"] from GetDifference when no selection is set.
            if (webOrigin.CurrencyLocaleID != webDestination.CurrencyLocaleID)
            {
                webDifference.Add("Currency locale ID");
            }
            if (webOrigin.CurrentChangeToken != webDestination.CurrentChangeToken)
            {
                webDifference.Add("Current change token");
            }
            if (webOrigin.CurrentUser != webDestination.CurrentUser)
            {
                webDifference.Add("CurrentUser");
            }
            if (webOrigin.CustomJavaScriptFileUrl != webDestination.CustomJavaScriptFileUrl)
            {
                webDifference.Add("Custom java script file URL");
            }
            if (webOrigin.CustomMasterUrl != webDestination.CustomMasterUrl)
            {
                webDifference.Add("Custom master URL");
            }
            if (webOrigin.CustomUploadPage != webDestination.CustomUploadPage)
            {
                webDifference.Add("Custom upload page");
            }
            if (webOrigin.DescriptionResource != webDestination.DescriptionResource)
            {
                webDifference.Add("Description resource");
            }
            if (webOrigin.DocTemplates != webDestination.DocTemplates)
            {
                webDifference.Add("DocTemplates");
            }
            if (webOrigin.DocumentLibraryCalloutOfficeWebAppPreviewersDisabled != webDestination.DocumentLibraryCalloutOfficeWebAppPreviewersDisabled)
            {
                webDifference.Add("DocumentLibrary callout office WebApp previewers disabled");
            }
            if (webOrigin.EffectivePresenceEnabled != webDestination.EffectivePresenceEnabled)
            {
                webDifference.Add("Effective presence enabled");
            }
            if (webOrigin.EnableMinimalDownload != webDestination.EnableMinimalDownload)
            {
                webDifference.Add("Enable minimal download");
            }
            if (webOrigin.EventReceivers != webDestination.EventReceivers)
            {
                webDifference.Add("EventReceivers");
            }
            if (webOrigin.ExcludeFromOfflineClient != webDestination.ExcludeFromOfflineClient)
            {
                webDifference.Add("Exclude from offline client");
            }
            if (webOrigin.ExecuteUrl != webDestination.ExecuteUrl)
            {
                webDifference.Add("Execute URL");
            }
            if (webOrigin.Exists != webDestination.Exists)
            {
                webDifference.Add("Exists");
            }
            if (webOrigin.FeatureDefinitions != webDestination.FeatureDefinitions)
            {
                webDifference.Add("FeatureDefinitions");
            }
            if (webOrigin.FieldTypeDefinitionCollection != webDestination.FieldTypeDefinitionCollection)
            {
                webDifference.Add("FieldType Definition collection");
            }
            if (webOrigin.FileDialogPostProcessorId != webDestination.FileDialogPostProcessorId)
            {
                webDifference.Add("FileDialog post processor ID");
            }
            if (webOrigin.Files != webDestination.Files)
            {
                webDifference.Add("Files");
            }
            if (webOrigin.FirstUniqueAncestorWeb != webDestination.FirstUniqueAncestorWeb)
            {
                webDifference.Add("FirstUniqueAncestorWeb");
            }
            if (webOrigin.FirstUniqueRoleDefinitionWeb != webDestination.FirstUniqueRoleDefinitionWeb)
            {
                webDifference.Add("FirstUnique role definition Web");
            }
            if (webOrigin.Folders != webDestination.Folders)
            {
                webDifference.Add("Folders");
            }
            if (webOrigin.HasUniqueRoleAssignments != webDestination.HasUniqueRoleAssignments)
            {
                webDifference.Add("Has unique role assignments");
            }
            if (webOrigin.HasUniqueRoleDefinitions != webDestination.HasUniqueRoleDefinitions)
            {
                webDifference.Add("Has unique role definitions");
            }
            if (webOrigin.HideSiteContentsLink != webDestination.HideSiteContentsLink)
            {
                webDifference.Add("Hide site contents Link");
            }
            if (webOrigin.IncludeSupportingFolders != webDestination.IncludeSupportingFolders)
            {
                webDifference.Add("Include supporting folders");
            }
            if (webOrigin.IndexedPropertyKeys != webDestination.IndexedPropertyKeys)
            {
                webDifference.Add("Indexed property keys");
            }
            if (webOrigin.IsADAccountCreationMode != webDestination.IsADAccountCreationMode)
            {
                webDifference.Add("Is AD account creation mode");
            }
            if (webOrigin.IsADEmailEnabled != webDestination.IsADEmailEnabled)
            {
                webDifference.Add("Is AD email enabled");
            }
            if (webOrigin.IsAppWeb != webDestination.IsAppWeb)
            {
                webDifference.Add("IsAppWeb");
            }
            if (webOrigin.IsMultilingual != webDestination.IsMultilingual)
            {
                webDifference.Add("IsMultilingual");
            }
            if (webOrigin.IsRootWeb != webDestination.IsRootWeb)
            {
                webDifference.Add("IsRootWeb");
            }
            if (webOrigin.ItemsInRecycleBin != webDestination.ItemsInRecycleBin)
            {
                webDifference.Add("Items in RecycleBin");
            }
            if (webOrigin.Language != webDestination.Language)
            {
                webDifference.Add("Language");
            }
            if (webOrigin.LastItemModifiedDate != webDestination.LastItemModifiedDate)
            {
                webDifference.Add("LastItem modified date");
            }
            if (webOrigin.Lists != webDestination.Lists)
            {
                webDifference.Add("Lists");
            }
            if (webOrigin.ListTemplates != webDestination.ListTemplates)
            {
                webDifference.Add("ListTemplates");
            }
            if (webOrigin.Locale != webDestination.Locale)
            {
                webDifference.Add("Locale");
            }
            if (webOrigin.MasterPageReferenceEnabled != webDestination.MasterPageReferenceEnabled)
            {
                webDifference.Add("MasterPage reference enabled");
            }
            // MasterUrl is not compared here, although CustomMasterUrl and
            // MasterPageReferenceEnabled are, so a change limited to MasterUrl goes unreported by
            // this method.
            if (webOrigin.Modules != webDestination.Modules)
            {
                webDifference.Add("Modules");
            }
            if (webOrigin.Name != webDestination.Name)
            {
                webDifference.Add("Name");
            }
            if (webOrigin.NoCrawl != webDestination.NoCrawl)
            {
                webDifference.Add("NoCrawl");
            }
            // This label ends in "URL", whereas GetDifference adds "Non host header Url" for the
            // same property. Code that matches labels from both methods has to accept either
            // casing.
            if (webOrigin.NonHostHeaderUrl != webDestination.NonHostHeaderUrl)
            {
                webDifference.Add("Non host header URL");
            }
            if (webOrigin.OverwriteTranslationsOnChange != webDestination.OverwriteTranslationsOnChange)
            {
                webDifference.Add("Overwrite translations onchange");
            }
            // GetDifference checks ParentWebId between OverwriteTranslationsOnChange and
            // ParserEnabled, but this method does not, so models that differ only in ParentWebId
            // give an empty list here.
            if (webOrigin.ParserEnabled != webDestination.ParserEnabled)
            {
                webDifference.Add("Parser enabled");
            }
            if (webOrigin.PortalMember != webDestination.PortalMember)
            {
                webDifference.Add("Portal member");
            }
            if (webOrigin.PortalName != webDestination.PortalName)
            {
                webDifference.Add("Portal name");
            }
            // Both portal URL labels in this method end in "URL", while GetDifference adds "Portal
            // subscription Url" and "Portal Url" for the same two properties. A case-sensitive
            // comparison of labels across the two methods treats them as different.
            if (webOrigin.PortalSubscriptionUrl != webDestination.PortalSubscriptionUrl)
            {
                webDifference.Add("Portal subscription URL");
            }
            if (webOrigin.PortalUrl != webDestination.PortalUrl)
            {
                webDifference.Add("Portal URL");
            }
            if (webOrigin.PresenceEnabled != webDestination.PresenceEnabled)
            {
                webDifference.Add("Presence enabled");
            }
            if (webOrigin.Provisioned != webDestination.Provisioned)
            {
                webDifference.Add("Provisioned");
            }
            if (webOrigin.QuickLaunchEnabled != webDestination.QuickLaunchEnabled)
            {
                webDifference.Add("QuickLaunch enabled");
            }
            if (webOrigin.RecycleBinEnabled != webDestination.RecycleBinEnabled)
            {
                webDifference.Add("RecycleBin enabled");
            }
            if (webOrigin.RegionalSettingsCalendarType != webDestination.RegionalSettingsCalendarType)
            {
                webDifference.Add("Regional settings calendar type");
            }
            if (webOrigin.RegionalSettingsDateFormat != webDestination.RegionalSettingsDateFormat)
            {
                webDifference.Add("Regional settings date format");
            }
            if (webOrigin.RegionalSettingsInstalledLanguages != webDestination.RegionalSettingsInstalledLanguages)
            {
                webDifference.Add("Regional settings installed languages");
            }
            if (webOrigin.RequestAccessEmail != webDestination.RequestAccessEmail)
            {
                webDifference.Add("Request access email");
            }
            if (webOrigin.RequestAccessEnabled != webDestination.RequestAccessEnabled)
            {
                webDifference.Add("RequestAccess enabled");
            }
            if (webOrigin.RequireDynamicCanary != webDestination.RequireDynamicCanary)
            {
                webDifference.Add("Require dynamic canary");
            }
            if (webOrigin.RootFolder != webDestination.RootFolder)
            {
                webDifference.Add("RootFolder");
            }
            if (webOrigin.SaveSiteAsTemplateEnabled != webDestination.SaveSiteAsTemplateEnabled)
            {
                webDifference.Add("Save site as template enabled");
            }
            // The same casing split again: "Server Relative URL" here and "Server Relative Url"
            // from GetDifference, both for the ServerRelativeUrl property.
            if (webOrigin.ServerRelativeUrl != webDestination.ServerRelativeUrl)
            {
                webDifference.Add("Server Relative URL");
            }
            if (webOrigin.ShowUrlStructureForCurrentUser != webDestination.ShowUrlStructureForCurrentUser)
            {
                webDifference.Add("Show URL structure for current user");
            }
            // Site is not compared here, although SiteAdministrators and SiteClientTag, which
            // follow, are.
            if (webOrigin.SiteAdministrators != webDestination.SiteAdministrators)
            {
                webDifference.Add("Site administrators");
            }
            if (webOrigin.SiteClientTag != webDestination.SiteClientTag)
            {
                webDifference.Add("Site client tag");
            }
            if (webOrigin.SiteLogoDescription != webDestination.SiteLogoDescription)
            {
                webDifference.Add("Site logo description");
            }
            // SiteLogoUrl is skipped while SiteLogoDescription is kept. If both differ, this
            // method reports only "Site logo description", whereas GetDifference with a null
            // selection also adds "Site logo URL" after it.
            if (webOrigin.SiteUserInfoList != webDestination.SiteUserInfoList)
            {
                webDifference.Add("Site user info list");
            }
            if (webOrigin.SyndicationEnabled != webDestination.SyndicationEnabled)
            {
                webDifference.Add("Syndication enabled");
            }
            if (webOrigin.ThemedCssFolderUrl != webDestination.ThemedCssFolderUrl)
            {
                webDifference.Add("Themed css folder URL");
            }
            if (webOrigin.Title != webDestination.Title)
            {
                webDifference.Add("Title");
            }
            if (webOrigin.TreeViewEnabled != webDestination.TreeViewEnabled)
            {
                webDifference.Add("TreeView enabled");
            }
            if (webOrigin.UICulture != webDestination.UICulture)
            {
                webDifference.Add("UI culture");
            }
            if (webOrigin.UIVersion != webDestination.UIVersion)
            {
                webDifference.Add("UI version");
            }
            // Url has no check here, while ServerRelativeUrl and NonHostHeaderUrl above are still
            // compared, so a change to Url alone is reported only by GetDifference.
            if (webOrigin.UserCustomActions != webDestination.UserCustomActions)
            {
                webDifference.Add("User custom actions");
            }
            if (webOrigin.UserIsSiteAdmin != webDestination.UserIsSiteAdmin)
            {
                webDifference.Add("User is site admin");
            }
            if (webOrigin.UserIsWebAdmin != webDestination.UserIsWebAdmin)
            {
                webDifference.Add("User is Web admin");
            }
            if (webOrigin.UserResources != webDestination.UserResources)
            {
                webDifference.Add("User resources");
            }
            // Users, AllUsers and SiteAdministrators each have their own check, so a change that
            // touches all three adds three labels in sorted order: "AllUsers", "Site
            // administrators", "Users".
            if (webOrigin.Users != webDestination.Users)
            {
                webDifference.Add("Users");
            }
            if (webOrigin.ViewStyles != webDestination.ViewStyles)
            {
                webDifference.Add("View styles");
            }
            if (webOrigin.Webs != webDestination.Webs)
            {
                webDifference.Add("Webs");
            }
            // WebTemplate and WebTemplateId are compared separately, so when both differ the
            // result gains "WebTemplate" followed by "Web template ID".
            if (webOrigin.WebTemplate != webDestination.WebTemplate)
            {
                webDifference.Add("WebTemplate");
            }
            if (webOrigin.WebTemplateId != webDestination.WebTemplateId)
            {
                webDifference.Add("Web template ID");
            }
            if (webOrigin.WorkflowAssociations != webDestination.WorkflowAssociations)
            {
                webDifference.Add("WorkflowAssociations");
            }
            if (webOrigin.Workflows != webDestination.Workflows)
            {
                webDifference.Add("Workflows");
            }
            // Last check; with 116 tests, the list here holds at most 116 labels.
            if (webOrigin.WorkflowTemplates != webDestination.WorkflowTemplates)
            {
                webDifference.Add("WorkflowTemplates");
            }

            // Returned as built, in check order. An empty list means none of the 116 compared
            // properties differ, not that the models agree on every property they have.
            return webDifference;

        }

    }

}
