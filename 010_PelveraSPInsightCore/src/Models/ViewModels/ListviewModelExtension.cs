/*
 * Compares two ListViewModel snapshots of a SharePoint list property by property and returns
 * readable labels, one for each property whose values differ. GetDifference checks the static
 * ListViewModel.propertyCollection once to pick a branch. When that collection is set, a property
 * is compared only if its name appears in it; when it is null, every property in the fixed set is
 * compared. GetLiveDifference never reads that collection and compares its own fixed set, which
 * lacks eight of the properties GetDifference can check. Both methods only read the two models and
 * return a new list whose labels follow one fixed order.
 */
using System.Collections.Generic;
using Microsoft.SharePoint.Client;


namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    /// <summary>
    /// Holds no fields of its own. The only shared state either method reads is
    /// ListViewModel.propertyCollection, which is static, so a filter set by one caller changes
    /// what GetDifference reports for every other caller until it is replaced or set back to null.
    /// </summary>
    public static class ListViewModelExtension
    {
        /// <summary>
        /// Declares a callback type that takes one ListViewModel and returns nothing. Because it is
        /// nested in a static class, outside code names it as
        /// ListViewModelExtension.ListViewModelExtensionCallback. Neither comparison method takes a
        /// parameter of this type.
        /// </summary>
        public delegate void ListViewModelExtensionCallback(ListViewModel ListSource);

        /// <summary>
        /// The this modifier lets it be called as origin.GetDifference(destination), which binds
        /// the receiver to ListOrigin. The result holds one label per compared property whose
        /// values differ, in the fixed order of the checks below, so an empty list means no
        /// difference among the properties considered. With symmetric equality operators, swapping
        /// the two models gives the same labels. A null model throws NullReferenceException at the
        /// first property read. The only path that reads no property is a non-null filter that
        /// names none of these properties, and that path returns an empty list.
        /// </summary>
        public static List<string> GetDifference(this ListViewModel ListOrigin, ListViewModel ListDestination)
        {
            // Created on each call and returned directly, so the caller owns it and can sort or
            // extend it without affecting later comparisons. It only grows by Add; nothing here
            // removes or replaces a label once added.
            List<string> resultCollection = new List<string>();
            // The null test alone picks the branch. Null means compare everything, while any
            // non-null collection, even an empty one, means compare only what it names. An empty
            // collection therefore yields an empty result no matter how much the two models
            // differ. The collection is read again at each Contains call below rather than copied,
            // so the filter in effect is whatever it holds at that moment.
            if (ListViewModel.propertyCollection != null)
            {
                // Each block first tests whether the exact property name, spelled as in the string
                // here, is in the filter, using whatever matching that collection's Contains
                // applies. Only then does it compare the two values. Labels are appended in the
                // order of these blocks, not the filter's order, and each name is tested once, so
                // duplicates in the filter never duplicate a label. Example: with a filter of
                // Title and Hidden, origin Title A, destination Title B and both Hidden false,
                // only the Title block finds a difference, giving the single label Title.
                if (ListViewModel.propertyCollection.Contains("AlertTemplate"))
                {
                    // The != operator uses the equality defined for the property's type. Value
                    // types and strings compare by value, while a class without an overloaded
                    // operator compares by reference, so two separately built but identical
                    // objects still count as different. The same rule governs every comparison in
                    // both methods.
                    if (ListOrigin.AlertTemplate != ListDestination.AlertTemplate)
                    {
                        // Labels are display text rather than property names. Their spacing and
                        // casing differ from the names, and a few use different words altogether,
                        // so code that maps a label back to a property has to match these exact
                        // strings.
                        resultCollection.Add("Alert template");
                    }
                }
                // AllowContentTypes and the later ContentTypesEnabled are separate properties with
                // separate blocks. A difference in one adds only its own label, never the other's.
                if (ListViewModel.propertyCollection.Contains("AllowContentTypes"))
                {
                    if (ListOrigin.AllowContentTypes != ListDestination.AllowContentTypes)
                    {
                        resultCollection.Add("Allow content types");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("AllowDeletion"))
                {
                    if (ListOrigin.AllowDeletion != ListDestination.AllowDeletion)
                    {
                        resultCollection.Add("Allow deletion");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("AllowEveryoneViewItems"))
                {
                    if (ListOrigin.AllowEveryoneViewItems != ListDestination.AllowEveryoneViewItems)
                    {
                        resultCollection.Add("Allow everyone to view items");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("AllowMultiResponses"))
                {
                    if (ListOrigin.AllowMultiResponses != ListDestination.AllowMultiResponses)
                    {
                        resultCollection.Add("Allow multi responses");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("AllowRssFeeds"))
                {
                    if (ListOrigin.AllowRssFeeds != ListDestination.AllowRssFeeds)
                    {
                        resultCollection.Add("Allow Rss Feeds");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("AllRolesForCurrentUser"))
                {
                    if (ListOrigin.AllRolesForCurrentUser != ListDestination.AllRolesForCurrentUser)
                    {
                        resultCollection.Add("All roles for current user");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("Author"))
                {
                    if (ListOrigin.Author != ListDestination.Author)
                    {
                        resultCollection.Add("Author");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("BaseType"))
                {
                    if (ListOrigin.BaseType != ListDestination.BaseType)
                    {
                        resultCollection.Add("Base Type");
                    }
                }
                // CanReceiveEmail, EmailAlias and EmailNotificationEnabled are independent checks.
                // Two models that both allow email but carry different aliases add only Email
                // alias.
                if (ListViewModel.propertyCollection.Contains("CanReceiveEmail"))
                {
                    if (ListOrigin.CanReceiveEmail != ListDestination.CanReceiveEmail)
                    {
                        resultCollection.Add("Can receive email");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("ContentApprovalEnabled"))
                {
                    if (ListOrigin.ContentApprovalEnabled != ListDestination.ContentApprovalEnabled)
                    {
                        resultCollection.Add("Content approval enabled");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("ContentTypesEnabled"))
                {
                    if (ListOrigin.ContentTypesEnabled != ListDestination.ContentTypesEnabled)
                    {
                        resultCollection.Add("ContentTypes enabled");
                    }
                }
                // The default form and view URL blocks are where the two branches start to diverge
                // in output text. This filtered branch labels them with upper-case URL, while the
                // unfiltered branch below writes url in lower case for the edit form, new form and
                // view entries.
                if (ListViewModel.propertyCollection.Contains("DefaultDisplayFormUrl"))
                {
                    if (ListOrigin.DefaultDisplayFormUrl != ListDestination.DefaultDisplayFormUrl)
                    {
                        resultCollection.Add("Default display form URL");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("DefaultEditFormUrl"))
                {
                    if (ListOrigin.DefaultEditFormUrl != ListDestination.DefaultEditFormUrl)
                    {
                        resultCollection.Add("Default edit form URL");
                    }
                }
                // The name and label differ more than most here. A filter must use the name
                // DefaultItemOpenSetting, while the result carries the longer parenthesised label,
                // which is identical in both branches and in GetLiveDifference.
                if (ListViewModel.propertyCollection.Contains("DefaultItemOpenSetting"))
                {
                    if (ListOrigin.DefaultItemOpenSetting != ListDestination.DefaultItemOpenSetting)
                    {
                        resultCollection.Add("Default Item open(Browser enabled documents setting)");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("DefaultNewFormUrl"))
                {
                    if (ListOrigin.DefaultNewFormUrl != ListDestination.DefaultNewFormUrl)
                    {
                        resultCollection.Add("Default new form URL");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("DefaultViewUrl"))
                {
                    if (ListOrigin.DefaultViewUrl != ListDestination.DefaultViewUrl)
                    {
                        resultCollection.Add("Default view URL");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("Direction"))
                {
                    if (ListOrigin.Direction != ListDestination.Direction)
                    {
                        resultCollection.Add("Direction");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("DisableGridEditing"))
                {
                    if (ListOrigin.DisableGridEditing != ListDestination.DisableGridEditing)
                    {
                        resultCollection.Add("Disable grid editing");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("DraftVersionVisibility"))
                {
                    if (ListOrigin.DraftVersionVisibility != ListDestination.DraftVersionVisibility)
                    {
                        resultCollection.Add("Draft version visibility");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("EmailAlias"))
                {
                    if (ListOrigin.EmailAlias != ListDestination.EmailAlias)
                    {
                        resultCollection.Add("Email alias");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("EmailNotificationEnabled"))
                {
                    if (ListOrigin.EmailNotificationEnabled != ListDestination.EmailNotificationEnabled)
                    {
                        resultCollection.Add("Email notification enabled");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("EnableAttachments"))
                {
                    if (ListOrigin.EnableAttachments != ListDestination.EnableAttachments)
                    {
                        resultCollection.Add("Enable attachments");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("EnableFolderCreation"))
                {
                    if (ListOrigin.EnableFolderCreation != ListDestination.EnableFolderCreation)
                    {
                        resultCollection.Add("Enable folder creation");
                    }
                }
                // Versioning settings are spread over several independent blocks: this one, the
                // two version limits and VersioningEnabled near the end. A pair of models
                // differing in all of them adds one label for each, not a single combined entry.
                if (ListViewModel.propertyCollection.Contains("EnableMinorVersions"))
                {
                    if (ListOrigin.EnableMinorVersions != ListDestination.EnableMinorVersions)
                    {
                        resultCollection.Add("Enable minor versions");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("EnablePeopleSelector"))
                {
                    if (ListOrigin.EnablePeopleSelector != ListDestination.EnablePeopleSelector)
                    {
                        resultCollection.Add("Enable people selector");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("EnableResourceSelector"))
                {
                    if (ListOrigin.EnableResourceSelector != ListDestination.EnableResourceSelector)
                    {
                        resultCollection.Add("Enable resource selector");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("EnableSchemaCaching"))
                {
                    if (ListOrigin.EnableSchemaCaching != ListDestination.EnableSchemaCaching)
                    {
                        resultCollection.Add("Enable schema caching");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("EnableThrottling"))
                {
                    if (ListOrigin.EnableThrottling != ListDestination.EnableThrottling)
                    {
                        resultCollection.Add("Enable throttling");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("EnforceDataValidation"))
                {
                    if (ListOrigin.EnforceDataValidation != ListDestination.EnforceDataValidation)
                    {
                        resultCollection.Add("Enforce data validation");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("EntityTypeName"))
                {
                    if (ListOrigin.EntityTypeName != ListDestination.EntityTypeName)
                    {
                        resultCollection.Add("Entity type name");
                    }
                }

                if (ListViewModel.propertyCollection.Contains("ExcludeFromTemplate"))
                {
                    if (ListOrigin.ExcludeFromTemplate != ListDestination.ExcludeFromTemplate)
                    {
                        resultCollection.Add("Exclude from template");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("FetchPropertyBagForListView"))
                {
                    if (ListOrigin.FetchPropertyBagForListView != ListDestination.FetchPropertyBagForListView)
                    {
                        resultCollection.Add("Fetch property bag for list view");
                    }
                }
                // Counts are compared for exact equality with no tolerance. One folder more on one
                // side is enough to add Folders count, and the same holds for Forms count and
                // Items count further down.
                if (ListViewModel.propertyCollection.Contains("FoldersCount"))
                {
                    if (ListOrigin.FoldersCount != ListDestination.FoldersCount)
                    {
                        resultCollection.Add("Folders count");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("ForceCheckout"))
                {
                    if (ListOrigin.ForceCheckout != ListDestination.ForceCheckout)
                    {
                        resultCollection.Add("Force checkout");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("ForceDefaultContentType"))
                {
                    if (ListOrigin.ForceDefaultContentType != ListDestination.ForceDefaultContentType)
                    {
                        resultCollection.Add("Force default content type");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("FormsCount"))
                {
                    if (ListOrigin.FormsCount != ListDestination.FormsCount)
                    {
                        resultCollection.Add("Forms count");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("HasExternalDataSource"))
                {
                    if (ListOrigin.HasExternalDataSource != ListDestination.HasExternalDataSource)
                    {
                        resultCollection.Add("Has external datasource");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("HasUniqueRoleAssignments"))
                {
                    if (ListOrigin.HasUniqueRoleAssignments != ListDestination.HasUniqueRoleAssignments)
                    {
                        resultCollection.Add("Has unique role assignments");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("Hidden"))
                {
                    if (ListOrigin.Hidden != ListDestination.Hidden)
                    {
                        resultCollection.Add("Hidden");
                    }
                }
                // The filtered label is Image URL. Without a filter, the same difference is
                // reported as ImageUrl with no space, so the text depends on whether
                // propertyCollection is null.
                if (ListViewModel.propertyCollection.Contains("ImageUrl"))
                {
                    if (ListOrigin.ImageUrl != ListDestination.ImageUrl)
                    {
                        resultCollection.Add("Image URL");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("IsAppearsInQuickLaunch"))
                {
                    if (ListOrigin.IsAppearsInQuickLaunch != ListDestination.IsAppearsInQuickLaunch)
                    {
                        resultCollection.Add("Is Appears in quick launch");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("IsApplicationList"))
                {
                    if (ListOrigin.IsApplicationList != ListDestination.IsApplicationList)
                    {
                        resultCollection.Add("Is Application list");
                    }
                }
                // The three rights management blocks are independent. Models differing in all
                // three add three labels in this order: enabled, expired, rejection enabled.
                if (ListViewModel.propertyCollection.Contains("IsInformationRightsManagementEnabled"))
                {
                    if (ListOrigin.IsInformationRightsManagementEnabled != ListDestination.IsInformationRightsManagementEnabled)
                    {
                        resultCollection.Add("Is information rights management enabled");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("IsInformationRightsManagementExpired"))
                {
                    if (ListOrigin.IsInformationRightsManagementExpired != ListDestination.IsInformationRightsManagementExpired)
                    {
                        resultCollection.Add("Is information rights management expired");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("IsInformationRightsManagementRejectionEnabled"))
                {
                    if (ListOrigin.IsInformationRightsManagementRejectionEnabled != ListDestination.IsInformationRightsManagementRejectionEnabled)
                    {
                        resultCollection.Add("Is information rights management rejection Enabled");
                    }
                }
                // A filter entry enables this check only if it carries this exact name, spelling
                // included.
                if (ListViewModel.propertyCollection.Contains("IsListInWokspaceSiteContainsMultipleInstance"))
                {
                    if (ListOrigin.IsListInWokspaceSiteContainsMultipleInstance != ListDestination.IsListInWokspaceSiteContainsMultipleInstance)
                    {
                        resultCollection.Add("Is list in wokspace site contains multipleInstance");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("IsReorderItemsEnabled"))
                {
                    if (ListOrigin.IsReorderItemsEnabled != ListDestination.IsReorderItemsEnabled)
                    {
                        resultCollection.Add("Is reorder items enabled");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("IsRestrictedToAccessTemplate"))
                {
                    if (ListOrigin.IsRestrictedToAccessTemplate != ListDestination.IsRestrictedToAccessTemplate)
                    {
                        resultCollection.Add("Is restricted to access template");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("IsRestrictUserUpdates"))
                {
                    if (ListOrigin.IsRestrictUserUpdates != ListDestination.IsRestrictUserUpdates)
                    {
                        resultCollection.Add("Is restrict user updates");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("IsServerTemplateFolderCreationEnabled"))
                {
                    if (ListOrigin.IsServerTemplateFolderCreationEnabled != ListDestination.IsServerTemplateFolderCreationEnabled)
                    {
                        resultCollection.Add("Is server template folder creation enabled");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("IsSiteAssetsLibrary"))
                {
                    if (ListOrigin.IsSiteAssetsLibrary != ListDestination.IsSiteAssetsLibrary)
                    {
                        resultCollection.Add("Is SiteAssets library");
                    }
                }
                // This label does not echo the property name. A difference in IsThrottled is
                // reported as Items upper limit exceeds in every branch and in both methods, while
                // a filter still has to name IsThrottled.
                if (ListViewModel.propertyCollection.Contains("IsThrottled"))
                {
                    if (ListOrigin.IsThrottled != ListDestination.IsThrottled)
                    {
                        resultCollection.Add("Items upper limit exceeds");
                    }
                }
                // Example: origin ItemCount 10 and destination 12 add Items count. Equal counts
                // add nothing even if the items themselves differ, because only the stored values
                // are compared.
                if (ListViewModel.propertyCollection.Contains("ItemCount"))
                {
                    if (ListOrigin.ItemCount != ListDestination.ItemCount)
                    {
                        resultCollection.Add("Items count");
                    }
                }
                // Dates are compared with exact equality, so any difference in the stored value,
                // however small, is reported. Neither method applies a tolerance window here or at
                // the modified date below.
                if (ListViewModel.propertyCollection.Contains("LastItemDeletedDate"))
                {
                    if (ListOrigin.LastItemDeletedDate != ListDestination.LastItemDeletedDate)
                    {
                        resultCollection.Add("Last item deleted date");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("LastItemModifiedDate"))
                {
                    if (ListOrigin.LastItemModifiedDate != ListDestination.LastItemModifiedDate)
                    {
                        resultCollection.Add("Last item modified date");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("ListDeployedWithDependentList"))
                {
                    if (ListOrigin.ListDeployedWithDependentList != ListDestination.ListDeployedWithDependentList)
                    {
                        resultCollection.Add("List deployed with dependent list");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("ListItemEntityTypeFullName"))
                {
                    if (ListOrigin.ListItemEntityTypeFullName != ListDestination.ListItemEntityTypeFullName)
                    {
                        resultCollection.Add("List item entity type full name");
                    }
                }
                // The two version limits are separate blocks. A pair differing in both limits adds
                // two labels, Major version limit first.
                if (ListViewModel.propertyCollection.Contains("MajorVersionLimit"))
                {
                    if (ListOrigin.MajorVersionLimit != ListDestination.MajorVersionLimit)
                    {
                        resultCollection.Add("Major version limit");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("MajorWithMinorVersionsLimit"))
                {
                    if (ListOrigin.MajorWithMinorVersionsLimit != ListDestination.MajorWithMinorVersionsLimit)
                    {
                        resultCollection.Add("Major with minor versions limit");
                    }
                }
                // The mobile form URL labels keep upper-case URL in both branches of this method,
                // unlike the desktop edit form, new form and view labels in the unfiltered branch.
                if (ListViewModel.propertyCollection.Contains("MobileDefaultDisplayFormUrl"))
                {
                    if (ListOrigin.MobileDefaultDisplayFormUrl != ListDestination.MobileDefaultDisplayFormUrl)
                    {
                        resultCollection.Add("Mobile default display form URL");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("MobileDefaultEditFormUrl"))
                {
                    if (ListOrigin.MobileDefaultEditFormUrl != ListDestination.MobileDefaultEditFormUrl)
                    {
                        resultCollection.Add("Mobile default edit form URL");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("MobileDefaultNewFormUrl"))
                {
                    if (ListOrigin.MobileDefaultNewFormUrl != ListDestination.MobileDefaultNewFormUrl)
                    {
                        resultCollection.Add("Mobile default new form URL");
                    }
                }
                // MobileDefaultView is compared here and in the unfiltered branch but has no check
                // in GetLiveDifference, so only GetDifference can report it.
                if (ListViewModel.propertyCollection.Contains("MobileDefaultView"))
                {
                    if (ListOrigin.MobileDefaultView != ListDestination.MobileDefaultView)
                    {
                        resultCollection.Add("Mobile default view");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("NavigateForFormsPages"))
                {
                    if (ListOrigin.NavigateForFormsPages != ListDestination.NavigateForFormsPages)
                    {
                        resultCollection.Add("Navigate for forms pages");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("NeedUpdateSiteClientTag"))
                {
                    if (ListOrigin.NeedUpdateSiteClientTag != ListDestination.NeedUpdateSiteClientTag)
                    {
                        resultCollection.Add("Need update site client tag");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("NoCrawl"))
                {
                    if (ListOrigin.NoCrawl != ListDestination.NoCrawl)
                    {
                        resultCollection.Add("No crawl");
                    }
                }
                // The three parent web checks that start here exist only in GetDifference;
                // GetLiveDifference has none of them. Whether two ParentWeb values match follows
                // the equality rule noted at the first comparison.
                if (ListViewModel.propertyCollection.Contains("ParentWeb"))
                {
                    if (ListOrigin.ParentWeb != ListDestination.ParentWeb)
                    {
                        resultCollection.Add("Parent web");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("ParentWebID"))
                {
                    if (ListOrigin.ParentWebID != ListDestination.ParentWebID)
                    {
                        resultCollection.Add("Parent web Id");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("ParentWebUrl"))
                {
                    if (ListOrigin.ParentWebUrl != ListDestination.ParentWebUrl)
                    {
                        // In this branch the label is Parent web URL; the unfiltered branch writes
                        // Parent web url for the same difference.
                        resultCollection.Add("Parent web URL");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("ReadOnlyUI"))
                {
                    if (ListOrigin.ReadOnlyUI != ListDestination.ReadOnlyUI)
                    {
                        resultCollection.Add("ReadOnly UI");
                    }
                }
                // Read and write security settings are compared in separate blocks, this one here
                // and WriteSecuritySettings at the very end. A change to either adds only its own
                // label.
                if (ListViewModel.propertyCollection.Contains("ReadSecuritySettings"))
                {
                    if (ListOrigin.ReadSecuritySettings != ListDestination.ReadSecuritySettings)
                    {
                        resultCollection.Add("Read security settings");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("RequestAccessEnabled"))
                {
                    if (ListOrigin.RequestAccessEnabled != ListDestination.RequestAccessEnabled)
                    {
                        resultCollection.Add("Request access enabled");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("RootFolder"))
                {
                    if (ListOrigin.RootFolder != ListDestination.RootFolder)
                    {
                        resultCollection.Add("Root folder");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("RootWebOnly"))
                {
                    if (ListOrigin.RootWebOnly != ListDestination.RootWebOnly)
                    {
                        resultCollection.Add("Root web only");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("RSSSyndicationEnabled"))
                {
                    if (ListOrigin.RSSSyndicationEnabled != ListDestination.RSSSyndicationEnabled)
                    {
                        resultCollection.Add("RSS syndication enabled");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("ShowUser"))
                {
                    if (ListOrigin.ShowUser != ListDestination.ShowUser)
                    {
                        // Unlike the other labels, this one is the property name verbatim, with no
                        // space inserted.
                        resultCollection.Add("ShowUser");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("SmsAlertTemplate"))
                {
                    if (ListOrigin.SmsAlertTemplate != ListDestination.SmsAlertTemplate)
                    {
                        resultCollection.Add("Sms alert template");
                    }
                }
                // Title is checked like any other property and is not used to confirm that the two
                // models describe the same list. Comparing two unrelated lists simply reports all
                // their differences, Title among them.
                if (ListViewModel.propertyCollection.Contains("Title"))
                {
                    if (ListOrigin.Title != ListDestination.Title)
                    {
                        resultCollection.Add("Title");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("TitleResource"))
                {
                    if (ListOrigin.TitleResource != ListDestination.TitleResource)
                    {
                        resultCollection.Add("Title resource");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("UseFormsForDisplay"))
                {
                    if (ListOrigin.UseFormsForDisplay != ListDestination.UseFormsForDisplay)
                    {
                        resultCollection.Add("Use forms for display");
                    }
                }
                // Validation formula and message are separate checks. A changed formula with the
                // same message adds only Validation formula.
                if (ListViewModel.propertyCollection.Contains("ValidationFormula"))
                {
                    if (ListOrigin.ValidationFormula != ListDestination.ValidationFormula)
                    {
                        resultCollection.Add("Validation formula");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("ValidationMessage"))
                {
                    if (ListOrigin.ValidationMessage != ListDestination.ValidationMessage)
                    {
                        resultCollection.Add("Validation message");
                    }
                }
                // Version is compared for exact equality, so any difference in the stored version
                // value is reported.
                if (ListViewModel.propertyCollection.Contains("Version"))
                {
                    if (ListOrigin.Version != ListDestination.Version)
                    {
                        resultCollection.Add("Version");
                    }
                }
                if (ListViewModel.propertyCollection.Contains("VersioningEnabled"))
                {
                    if (ListOrigin.VersioningEnabled != ListDestination.VersioningEnabled)
                    {
                        resultCollection.Add("Versioning enabled");
                    }
                }
                // This is the last filtered check. If the filter names only properties outside
                // this set, no block matched and the method reaches the return with an empty list.
                if (ListViewModel.propertyCollection.Contains("WriteSecuritySettings"))
                {
                    if (ListOrigin.WriteSecuritySettings != ListDestination.WriteSecuritySettings)
                    {
                        resultCollection.Add("Write security settings");
                    }
                }
            }
            else
            {
                // With propertyCollection null, every property in the fixed set is compared
                // unconditionally. These blocks test the same properties in the same order as the
                // filtered branch, so a filter naming every property gives the same labels in the
                // same positions, apart from a few URL labels whose case or spacing differs.
                // Example: models differing only in ItemCount, 10 against 12, give the single
                // label Items count.
                if (ListOrigin.AlertTemplate != ListDestination.AlertTemplate)
                {
                    resultCollection.Add("Alert template");
                }
                if (ListOrigin.AllowContentTypes != ListDestination.AllowContentTypes)
                {
                    resultCollection.Add("Allow content types");
                }
                if (ListOrigin.AllowDeletion != ListDestination.AllowDeletion)
                {
                    resultCollection.Add("Allow deletion");
                }
                if (ListOrigin.AllowEveryoneViewItems != ListDestination.AllowEveryoneViewItems)
                {
                    resultCollection.Add("Allow everyone to view items");
                }
                if (ListOrigin.AllowMultiResponses != ListDestination.AllowMultiResponses)
                {
                    resultCollection.Add("Allow multi responses");
                }
                if (ListOrigin.AllowRssFeeds != ListDestination.AllowRssFeeds)
                {
                    resultCollection.Add("Allow Rss Feeds");
                }
                if (ListOrigin.AllRolesForCurrentUser != ListDestination.AllRolesForCurrentUser)
                {
                    resultCollection.Add("All roles for current user");
                }
                if (ListOrigin.Author != ListDestination.Author)
                {
                    resultCollection.Add("Author");
                }
                if (ListOrigin.BaseType != ListDestination.BaseType)
                {
                    resultCollection.Add("Base Type");
                }
                if (ListOrigin.CanReceiveEmail != ListDestination.CanReceiveEmail)
                {
                    resultCollection.Add("Can receive email");
                }
                if (ListOrigin.ContentApprovalEnabled != ListDestination.ContentApprovalEnabled)
                {
                    resultCollection.Add("Content approval enabled");
                }
                if (ListOrigin.ContentTypesEnabled != ListDestination.ContentTypesEnabled)
                {
                    resultCollection.Add("ContentTypes enabled");
                }
                if (ListOrigin.DefaultDisplayFormUrl != ListDestination.DefaultDisplayFormUrl)
                {
                    resultCollection.Add("Default display form URL");
                }
                if (ListOrigin.DefaultEditFormUrl != ListDestination.DefaultEditFormUrl)
                {
                    // Here the label is written Default edit form url in lower case, as are the
                    // new form and view labels after it, whereas the filtered branch uses URL.
                    // Callers comparing label text must allow for both forms.
                    resultCollection.Add("Default edit form url");
                }
                if (ListOrigin.DefaultItemOpenSetting != ListDestination.DefaultItemOpenSetting)
                {
                    resultCollection.Add("Default Item open(Browser enabled documents setting)");
                }
                if (ListOrigin.DefaultNewFormUrl != ListDestination.DefaultNewFormUrl)
                {
                    resultCollection.Add("Default new form url");
                }
                if (ListOrigin.DefaultViewUrl != ListDestination.DefaultViewUrl)
                {
                    resultCollection.Add("Default view url");
                }
                if (ListOrigin.Direction != ListDestination.Direction)
                {
                    resultCollection.Add("Direction");
                }
                if (ListOrigin.DisableGridEditing != ListDestination.DisableGridEditing)
                {
                    resultCollection.Add("Disable grid editing");
                }
                if (ListOrigin.DraftVersionVisibility != ListDestination.DraftVersionVisibility)
                {
                    resultCollection.Add("Draft version visibility");
                }
                if (ListOrigin.EmailAlias != ListDestination.EmailAlias)
                {
                    resultCollection.Add("Email alias");
                }
                if (ListOrigin.EmailNotificationEnabled != ListDestination.EmailNotificationEnabled)
                {
                    resultCollection.Add("Email notification enabled");
                }
                if (ListOrigin.EnableAttachments != ListDestination.EnableAttachments)
                {
                    resultCollection.Add("Enable attachments");
                }
                if (ListOrigin.EnableFolderCreation != ListDestination.EnableFolderCreation)
                {
                    resultCollection.Add("Enable folder creation");
                }
                if (ListOrigin.EnableMinorVersions != ListDestination.EnableMinorVersions)
                {
                    resultCollection.Add("Enable minor versions");
                }
                if (ListOrigin.EnablePeopleSelector != ListDestination.EnablePeopleSelector)
                {
                    resultCollection.Add("Enable people selector");
                }
                if (ListOrigin.EnableResourceSelector != ListDestination.EnableResourceSelector)
                {
                    resultCollection.Add("Enable resource selector");
                }
                if (ListOrigin.EnableSchemaCaching != ListDestination.EnableSchemaCaching)
                {
                    resultCollection.Add("Enable schema caching");
                }
                if (ListOrigin.EnableThrottling != ListDestination.EnableThrottling)
                {
                    resultCollection.Add("Enable throttling");
                }
                if (ListOrigin.EnforceDataValidation != ListDestination.EnforceDataValidation)
                {
                    resultCollection.Add("Enforce data validation");
                }
                if (ListOrigin.EntityTypeName != ListDestination.EntityTypeName)
                {
                    resultCollection.Add("Entity type name");
                }
                if (ListOrigin.ExcludeFromTemplate != ListDestination.ExcludeFromTemplate)
                {
                    resultCollection.Add("Exclude from template");
                }
                if (ListOrigin.FetchPropertyBagForListView != ListDestination.FetchPropertyBagForListView)
                {
                    resultCollection.Add("Fetch property bag for list view");
                }
                if (ListOrigin.FoldersCount != ListDestination.FoldersCount)
                {
                    resultCollection.Add("Folders count");
                }
                if (ListOrigin.ForceCheckout != ListDestination.ForceCheckout)
                {
                    resultCollection.Add("Force checkout");
                }
                if (ListOrigin.ForceDefaultContentType != ListDestination.ForceDefaultContentType)
                {
                    resultCollection.Add("Force default content type");
                }
                if (ListOrigin.FormsCount != ListDestination.FormsCount)
                {
                    resultCollection.Add("Forms count");
                }
                if (ListOrigin.HasExternalDataSource != ListDestination.HasExternalDataSource)
                {
                    resultCollection.Add("Has external datasource");
                }
                if (ListOrigin.HasUniqueRoleAssignments != ListDestination.HasUniqueRoleAssignments)
                {
                    resultCollection.Add("Has unique role assignments");
                }
                if (ListOrigin.Hidden != ListDestination.Hidden)
                {
                    resultCollection.Add("Hidden");
                }
                if (ListOrigin.ImageUrl != ListDestination.ImageUrl)
                {
                    // The unfiltered label for the image URL is ImageUrl, without the space the
                    // filtered branch uses.
                    resultCollection.Add("ImageUrl");
                }
                if (ListOrigin.IsAppearsInQuickLaunch != ListDestination.IsAppearsInQuickLaunch)
                {
                    resultCollection.Add("Is Appears in quick launch");
                }
                if (ListOrigin.IsApplicationList != ListDestination.IsApplicationList)
                {
                    resultCollection.Add("Is Application list");
                }
                if (ListOrigin.IsInformationRightsManagementEnabled != ListDestination.IsInformationRightsManagementEnabled)
                {
                    resultCollection.Add("Is information rights management enabled");
                }
                if (ListOrigin.IsInformationRightsManagementExpired != ListDestination.IsInformationRightsManagementExpired)
                {
                    resultCollection.Add("Is information rights management expired");
                }
                if (ListOrigin.IsInformationRightsManagementRejectionEnabled != ListDestination.IsInformationRightsManagementRejectionEnabled)
                {
                    resultCollection.Add("Is information rights management rejection Enabled");
                }
                if (ListOrigin.IsListInWokspaceSiteContainsMultipleInstance != ListDestination.IsListInWokspaceSiteContainsMultipleInstance)
                {
                    resultCollection.Add("Is list in wokspace site contains multipleInstance");
                }
                if (ListOrigin.IsReorderItemsEnabled != ListDestination.IsReorderItemsEnabled)
                {
                    resultCollection.Add("Is reorder items enabled");
                }
                if (ListOrigin.IsRestrictedToAccessTemplate != ListDestination.IsRestrictedToAccessTemplate)
                {
                    resultCollection.Add("Is restricted to access template");
                }
                if (ListOrigin.IsRestrictUserUpdates != ListDestination.IsRestrictUserUpdates)
                {
                    resultCollection.Add("Is restrict user updates");
                }
                if (ListOrigin.IsServerTemplateFolderCreationEnabled != ListDestination.IsServerTemplateFolderCreationEnabled)
                {
                    resultCollection.Add("Is server template folder creation enabled");
                }
                if (ListOrigin.IsSiteAssetsLibrary != ListDestination.IsSiteAssetsLibrary)
                {
                    resultCollection.Add("Is SiteAssets library");
                }
                // Same relabelling as in the filtered branch: a difference in IsThrottled is
                // reported as Items upper limit exceeds.
                if (ListOrigin.IsThrottled != ListDestination.IsThrottled)
                {
                    resultCollection.Add("Items upper limit exceeds");
                }
                if (ListOrigin.ItemCount != ListDestination.ItemCount)
                {
                    resultCollection.Add("Items count");
                }
                if (ListOrigin.LastItemDeletedDate != ListDestination.LastItemDeletedDate)
                {
                    resultCollection.Add("Last item deleted date");
                }
                if (ListOrigin.LastItemModifiedDate != ListDestination.LastItemModifiedDate)
                {
                    resultCollection.Add("Last item modified date");
                }
                if (ListOrigin.ListDeployedWithDependentList != ListDestination.ListDeployedWithDependentList)
                {
                    resultCollection.Add("List deployed with dependent list");
                }
                if (ListOrigin.ListItemEntityTypeFullName != ListDestination.ListItemEntityTypeFullName)
                {
                    resultCollection.Add("List item entity type full name");
                }
                if (ListOrigin.MajorVersionLimit != ListDestination.MajorVersionLimit)
                {
                    resultCollection.Add("Major version limit");
                }
                if (ListOrigin.MajorWithMinorVersionsLimit != ListDestination.MajorWithMinorVersionsLimit)
                {
                    resultCollection.Add("Major with minor versions limit");
                }
                if (ListOrigin.MobileDefaultDisplayFormUrl != ListDestination.MobileDefaultDisplayFormUrl)
                {
                    resultCollection.Add("Mobile default display form URL");
                }
                if (ListOrigin.MobileDefaultEditFormUrl != ListDestination.MobileDefaultEditFormUrl)
                {
                    resultCollection.Add("Mobile default edit form URL");
                }
                if (ListOrigin.MobileDefaultNewFormUrl != ListDestination.MobileDefaultNewFormUrl)
                {
                    resultCollection.Add("Mobile default new form URL");
                }
                // MobileDefaultView is compared in this branch as well; GetLiveDifference is the
                // only path that skips it.
                if (ListOrigin.MobileDefaultView != ListDestination.MobileDefaultView)
                {
                    resultCollection.Add("Mobile default view");
                }
                if (ListOrigin.NavigateForFormsPages != ListDestination.NavigateForFormsPages)
                {
                    resultCollection.Add("Navigate for forms pages");
                }
                if (ListOrigin.NeedUpdateSiteClientTag != ListDestination.NeedUpdateSiteClientTag)
                {
                    resultCollection.Add("Need update site client tag");
                }
                if (ListOrigin.NoCrawl != ListDestination.NoCrawl)
                {
                    resultCollection.Add("No crawl");
                }
                if (ListOrigin.ParentWeb != ListDestination.ParentWeb)
                {
                    resultCollection.Add("Parent web");
                }
                if (ListOrigin.ParentWebID != ListDestination.ParentWebID)
                {
                    resultCollection.Add("Parent web Id");
                }
                if (ListOrigin.ParentWebUrl != ListDestination.ParentWebUrl)
                {
                    // Lower-case url here; the filtered branch's label for this property is Parent
                    // web URL.
                    resultCollection.Add("Parent web url");
                }
                if (ListOrigin.ReadOnlyUI != ListDestination.ReadOnlyUI)
                {
                    resultCollection.Add("ReadOnly UI");
                }
                if (ListOrigin.ReadSecuritySettings != ListDestination.ReadSecuritySettings)
                {
                    resultCollection.Add("Read security settings");
                }
                if (ListOrigin.RequestAccessEnabled != ListDestination.RequestAccessEnabled)
                {
                    resultCollection.Add("Request access enabled");
                }
                if (ListOrigin.RootFolder != ListDestination.RootFolder)
                {
                    resultCollection.Add("Root folder");
                }
                if (ListOrigin.RootWebOnly != ListDestination.RootWebOnly)
                {
                    resultCollection.Add("Root web only");
                }
                if (ListOrigin.RSSSyndicationEnabled != ListDestination.RSSSyndicationEnabled)
                {
                    resultCollection.Add("RSS syndication enabled");
                }

                if (ListOrigin.ShowUser != ListDestination.ShowUser)
                {
                    resultCollection.Add("ShowUser");
                }
                if (ListOrigin.SmsAlertTemplate != ListDestination.SmsAlertTemplate)
                {
                    resultCollection.Add("Sms alert template");
                }
                if (ListOrigin.Title != ListDestination.Title)
                {
                    resultCollection.Add("Title");
                }
                if (ListOrigin.TitleResource != ListDestination.TitleResource)
                {
                    resultCollection.Add("Title resource");
                }
                if (ListOrigin.UseFormsForDisplay != ListDestination.UseFormsForDisplay)
                {
                    resultCollection.Add("Use forms for display");
                }

                if (ListOrigin.ValidationFormula != ListDestination.ValidationFormula)
                {
                    resultCollection.Add("Validation formula");
                }
                if (ListOrigin.ValidationMessage != ListDestination.ValidationMessage)
                {
                    resultCollection.Add("Validation message");
                }
                if (ListOrigin.Version != ListDestination.Version)
                {
                    resultCollection.Add("Version");
                }
                if (ListOrigin.VersioningEnabled != ListDestination.VersioningEnabled)
                {
                    resultCollection.Add("Versioning enabled");
                }
                // This is the last unfiltered check. Reaching the return from here means every
                // property in the set was compared.
                if (ListOrigin.WriteSecuritySettings != ListDestination.WriteSecuritySettings)
                {
                    resultCollection.Add("Write security settings");
                }
            }
            // Both branches meet here. The returned list is empty when nothing compared differed,
            // and it is never null.
            return resultCollection;
        }

        /// <summary>
        /// Compares unconditionally and never reads propertyCollection, so setting that filter does
        /// not change this result. Its fixed set leaves out DefaultEditFormUrl, DefaultNewFormUrl,
        /// DefaultViewUrl, ImageUrl, MobileDefaultView, ParentWeb, ParentWebID and ParentWebUrl, so
        /// differences in those never appear. The labels it does produce match the filtered branch
        /// of GetDifference in text and relative order. Example: for two models differing only in
        /// ParentWebUrl, GetDifference with no filter returns Parent web url, but this method
        /// returns an empty list.
        /// </summary>
        public static List<string> GetLiveDifference(this ListViewModel ListOrigin, ListViewModel ListDestination)
        {
            // A new list on each call, as in GetDifference; the caller owns it and later calls
            // never touch it.
            List<string> resultCollection = new List<string>();
            // No filter test comes before any comparison, so a null model throws here at the very
            // first read, before any label is added. Unlike GetDifference, this method has no path
            // that avoids reading both models.
            if (ListOrigin.AlertTemplate != ListDestination.AlertTemplate)
            {
                resultCollection.Add("Alert template");
            }
            if (ListOrigin.AllowContentTypes != ListDestination.AllowContentTypes)
            {
                resultCollection.Add("Allow content types");
            }
            if (ListOrigin.AllowDeletion != ListDestination.AllowDeletion)
            {
                resultCollection.Add("Allow deletion");
            }
            if (ListOrigin.AllowEveryoneViewItems != ListDestination.AllowEveryoneViewItems)
            {
                resultCollection.Add("Allow everyone to view items");
            }
            if (ListOrigin.AllowMultiResponses != ListDestination.AllowMultiResponses)
            {
                resultCollection.Add("Allow multi responses");
            }
            if (ListOrigin.AllowRssFeeds != ListDestination.AllowRssFeeds)
            {
                resultCollection.Add("Allow Rss Feeds");
            }
            if (ListOrigin.AllRolesForCurrentUser != ListDestination.AllRolesForCurrentUser)
            {
                resultCollection.Add("All roles for current user");
            }
            if (ListOrigin.Author != ListDestination.Author)
            {
                resultCollection.Add("Author");
            }
            if (ListOrigin.BaseType != ListDestination.BaseType)
            {
                resultCollection.Add("Base Type");
            }
            if (ListOrigin.CanReceiveEmail != ListDestination.CanReceiveEmail)
            {
                resultCollection.Add("Can receive email");
            }
            if (ListOrigin.ContentApprovalEnabled != ListDestination.ContentApprovalEnabled)
            {
                resultCollection.Add("Content approval enabled");
            }
            if (ListOrigin.ContentTypesEnabled != ListDestination.ContentTypesEnabled)
            {
                resultCollection.Add("ContentTypes enabled");
            }
            // Directly after the display form URL comes DefaultItemOpenSetting; this method has no
            // edit form URL check.
            if (ListOrigin.DefaultDisplayFormUrl != ListDestination.DefaultDisplayFormUrl)
            {
                resultCollection.Add("Default display form URL");
            }
            // Next comes Direction. The new form and view URL checks that GetDifference places at
            // this point are absent from this method.
            if (ListOrigin.DefaultItemOpenSetting != ListDestination.DefaultItemOpenSetting)
            {
                resultCollection.Add("Default Item open(Browser enabled documents setting)");
            }
            if (ListOrigin.Direction != ListDestination.Direction)
            {
                resultCollection.Add("Direction");
            }
            if (ListOrigin.DisableGridEditing != ListDestination.DisableGridEditing)
            {
                resultCollection.Add("Disable grid editing");
            }
            if (ListOrigin.DraftVersionVisibility != ListDestination.DraftVersionVisibility)
            {
                resultCollection.Add("Draft version visibility");
            }
            if (ListOrigin.EmailAlias != ListDestination.EmailAlias)
            {
                resultCollection.Add("Email alias");
            }
            if (ListOrigin.EmailNotificationEnabled != ListDestination.EmailNotificationEnabled)
            {
                resultCollection.Add("Email notification enabled");
            }
            if (ListOrigin.EnableAttachments != ListDestination.EnableAttachments)
            {
                resultCollection.Add("Enable attachments");
            }
            if (ListOrigin.EnableFolderCreation != ListDestination.EnableFolderCreation)
            {
                resultCollection.Add("Enable folder creation");
            }
            if (ListOrigin.EnableMinorVersions != ListDestination.EnableMinorVersions)
            {
                resultCollection.Add("Enable minor versions");
            }
            if (ListOrigin.EnablePeopleSelector != ListDestination.EnablePeopleSelector)
            {
                resultCollection.Add("Enable people selector");
            }
            if (ListOrigin.EnableResourceSelector != ListDestination.EnableResourceSelector)
            {
                resultCollection.Add("Enable resource selector");
            }
            if (ListOrigin.EnableSchemaCaching != ListDestination.EnableSchemaCaching)
            {
                resultCollection.Add("Enable schema caching");
            }
            if (ListOrigin.EnableThrottling != ListDestination.EnableThrottling)
            {
                resultCollection.Add("Enable throttling");
            }
            if (ListOrigin.EnforceDataValidation != ListDestination.EnforceDataValidation)
            {
                resultCollection.Add("Enforce data validation");
            }
            if (ListOrigin.EntityTypeName != ListDestination.EntityTypeName)
            {
                resultCollection.Add("Entity type name");
            }
            if (ListOrigin.ExcludeFromTemplate != ListDestination.ExcludeFromTemplate)
            {
                resultCollection.Add("Exclude from template");
            }
            if (ListOrigin.FetchPropertyBagForListView != ListDestination.FetchPropertyBagForListView)
            {
                resultCollection.Add("Fetch property bag for list view");
            }
            // Counts are exact here too. Folders 3 against 4 add Folders count, and a pair that
            // differs in folders, forms and items adds all three labels.
            if (ListOrigin.FoldersCount != ListDestination.FoldersCount)
            {
                resultCollection.Add("Folders count");
            }
            if (ListOrigin.ForceCheckout != ListDestination.ForceCheckout)
            {
                resultCollection.Add("Force checkout");
            }
            if (ListOrigin.ForceDefaultContentType != ListDestination.ForceDefaultContentType)
            {
                resultCollection.Add("Force default content type");
            }
            if (ListOrigin.FormsCount != ListDestination.FormsCount)
            {
                resultCollection.Add("Forms count");
            }
            if (ListOrigin.HasExternalDataSource != ListDestination.HasExternalDataSource)
            {
                resultCollection.Add("Has external datasource");
            }
            if (ListOrigin.HasUniqueRoleAssignments != ListDestination.HasUniqueRoleAssignments)
            {
                resultCollection.Add("Has unique role assignments");
            }
            // After Hidden, this method moves straight to IsAppearsInQuickLaunch; there is no
            // ImageUrl comparison.
            if (ListOrigin.Hidden != ListDestination.Hidden)
            {
                resultCollection.Add("Hidden");
            }
            if (ListOrigin.IsAppearsInQuickLaunch != ListDestination.IsAppearsInQuickLaunch)
            {
                resultCollection.Add("Is Appears in quick launch");
            }
            if (ListOrigin.IsApplicationList != ListDestination.IsApplicationList)
            {
                resultCollection.Add("Is Application list");
            }
            if (ListOrigin.IsInformationRightsManagementEnabled != ListDestination.IsInformationRightsManagementEnabled)
            {
                resultCollection.Add("Is information rights management enabled");
            }
            if (ListOrigin.IsInformationRightsManagementExpired != ListDestination.IsInformationRightsManagementExpired)
            {
                resultCollection.Add("Is information rights management expired");
            }
            if (ListOrigin.IsInformationRightsManagementRejectionEnabled != ListDestination.IsInformationRightsManagementRejectionEnabled)
            {
                resultCollection.Add("Is information rights management rejection Enabled");
            }
            if (ListOrigin.IsListInWokspaceSiteContainsMultipleInstance != ListDestination.IsListInWokspaceSiteContainsMultipleInstance)
            {
                resultCollection.Add("Is list in wokspace site contains multipleInstance");
            }
            if (ListOrigin.IsReorderItemsEnabled != ListDestination.IsReorderItemsEnabled)
            {
                resultCollection.Add("Is reorder items enabled");
            }
            if (ListOrigin.IsRestrictedToAccessTemplate != ListDestination.IsRestrictedToAccessTemplate)
            {
                resultCollection.Add("Is restricted to access template");
            }
            if (ListOrigin.IsRestrictUserUpdates != ListDestination.IsRestrictUserUpdates)
            {
                resultCollection.Add("Is restrict user updates");
            }
            if (ListOrigin.IsServerTemplateFolderCreationEnabled != ListDestination.IsServerTemplateFolderCreationEnabled)
            {
                resultCollection.Add("Is server template folder creation enabled");
            }
            if (ListOrigin.IsSiteAssetsLibrary != ListDestination.IsSiteAssetsLibrary)
            {
                resultCollection.Add("Is SiteAssets library");
            }
            // Labelled as in GetDifference: a difference in IsThrottled is reported as Items upper
            // limit exceeds.
            if (ListOrigin.IsThrottled != ListDestination.IsThrottled)
            {
                resultCollection.Add("Items upper limit exceeds");
            }
            // Example: ItemCount 10 against 12 adds Items count in this method as well.
            if (ListOrigin.ItemCount != ListDestination.ItemCount)
            {
                resultCollection.Add("Items count");
            }
            if (ListOrigin.LastItemDeletedDate != ListDestination.LastItemDeletedDate)
            {
                resultCollection.Add("Last item deleted date");
            }
            if (ListOrigin.LastItemModifiedDate != ListDestination.LastItemModifiedDate)
            {
                resultCollection.Add("Last item modified date");
            }
            if (ListOrigin.ListDeployedWithDependentList != ListDestination.ListDeployedWithDependentList)
            {
                resultCollection.Add("List deployed with dependent list");
            }
            if (ListOrigin.ListItemEntityTypeFullName != ListDestination.ListItemEntityTypeFullName)
            {
                resultCollection.Add("List item entity type full name");
            }
            if (ListOrigin.MajorVersionLimit != ListDestination.MajorVersionLimit)
            {
                resultCollection.Add("Major version limit");
            }
            if (ListOrigin.MajorWithMinorVersionsLimit != ListDestination.MajorWithMinorVersionsLimit)
            {
                resultCollection.Add("Major with minor versions limit");
            }
            if (ListOrigin.MobileDefaultDisplayFormUrl != ListDestination.MobileDefaultDisplayFormUrl)
            {
                resultCollection.Add("Mobile default display form URL");
            }
            if (ListOrigin.MobileDefaultEditFormUrl != ListDestination.MobileDefaultEditFormUrl)
            {
                resultCollection.Add("Mobile default edit form URL");
            }
            // This is the last mobile check here. MobileDefaultView, which GetDifference compares
            // next, is absent.
            if (ListOrigin.MobileDefaultNewFormUrl != ListDestination.MobileDefaultNewFormUrl)
            {
                resultCollection.Add("Mobile default new form URL");
            }
            if (ListOrigin.NavigateForFormsPages != ListDestination.NavigateForFormsPages)
            {
                resultCollection.Add("Navigate for forms pages");
            }
            if (ListOrigin.NeedUpdateSiteClientTag != ListDestination.NeedUpdateSiteClientTag)
            {
                resultCollection.Add("Need update site client tag");
            }
            // After NoCrawl comes ReadOnlyUI, with no parent web comparisons between them. Two
            // models differing only in ParentWeb, ParentWebID or ParentWebUrl produce an empty
            // list here.
            if (ListOrigin.NoCrawl != ListDestination.NoCrawl)
            {
                resultCollection.Add("No crawl");
            }
            if (ListOrigin.ReadOnlyUI != ListDestination.ReadOnlyUI)
            {
                resultCollection.Add("ReadOnly UI");
            }
            if (ListOrigin.ReadSecuritySettings != ListDestination.ReadSecuritySettings)
            {
                resultCollection.Add("Read security settings");
            }
            if (ListOrigin.RequestAccessEnabled != ListDestination.RequestAccessEnabled)
            {
                resultCollection.Add("Request access enabled");
            }
            if (ListOrigin.RootFolder != ListDestination.RootFolder)
            {
                resultCollection.Add("Root folder");
            }
            if (ListOrigin.RootWebOnly != ListDestination.RootWebOnly)
            {
                resultCollection.Add("Root web only");
            }
            if (ListOrigin.RSSSyndicationEnabled != ListDestination.RSSSyndicationEnabled)
            {
                resultCollection.Add("RSS syndication enabled");
            }

            if (ListOrigin.ShowUser != ListDestination.ShowUser)
            {
                resultCollection.Add("ShowUser");
            }
            if (ListOrigin.SmsAlertTemplate != ListDestination.SmsAlertTemplate)
            {
                resultCollection.Add("Sms alert template");
            }
            // Title is compared but does not have to match before the other checks run, so
            // unrelated lists are compared in full.
            if (ListOrigin.Title != ListDestination.Title)
            {
                resultCollection.Add("Title");
            }
            if (ListOrigin.TitleResource != ListDestination.TitleResource)
            {
                resultCollection.Add("Title resource");
            }
            if (ListOrigin.UseFormsForDisplay != ListDestination.UseFormsForDisplay)
            {
                resultCollection.Add("Use forms for display");
            }

            if (ListOrigin.ValidationFormula != ListDestination.ValidationFormula)
            {
                resultCollection.Add("Validation formula");
            }
            if (ListOrigin.ValidationMessage != ListDestination.ValidationMessage)
            {
                resultCollection.Add("Validation message");
            }
            if (ListOrigin.Version != ListDestination.Version)
            {
                resultCollection.Add("Version");
            }
            if (ListOrigin.VersioningEnabled != ListDestination.VersioningEnabled)
            {
                resultCollection.Add("Versioning enabled");
            }
            // This final check is the same as the last check in both branches of GetDifference, so
            // all three paths end their label order with Write security settings.
            if (ListOrigin.WriteSecuritySettings != ListDestination.WriteSecuritySettings)
            {
                resultCollection.Add("Write security settings");
            }
            // Returns the accumulated labels, which may be empty but are never null.
            return resultCollection;
        }
    }
}
