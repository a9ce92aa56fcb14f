/*
 * Wraps a Web data model in a flat object meant for display. The constructor copies each member of
 * the Web it reads into a matching auto-property. The DisplayName attributes give those properties
 * readable captions for components that read property metadata. Nearly every property is a string,
 * so each copied Web value has to be assignable to string; only Site holds a Guid. All the copying
 * runs inside one try block, so a failure stops it at that point, goes to the active error log
 * writer and is not rethrown, which leaves the caller with a partly filled instance.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core.Models.DataModels;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    /// <summary>
    /// Holds copies of values, not a reference to the source Web: once construction ends, later
    /// changes to the Web do not show here, and setting a property here does not write back to the
    /// Web.
    /// </summary>
    public class WebViewModel
    {
        /// <summary>
        /// Reads web member by member, in the order written below. Passing null does not throw to
        /// the caller: the first access, web.Name, raises a NullReferenceException, the catch logs
        /// it, and every property keeps its default, which is null for the strings and the default
        /// Guid for Site.
        /// </summary>
        public WebViewModel(Web web)
        {
            // One try spans every assignment, so there is no recovery for a single property. For
            // example, if reading web.Lists throws, Name through LastItemModifiedDate are already
            // set, while Lists and every property assigned after it stay null.
            try
            {
                // Name is copied first, although Title is declared first. Assignment order decides
                // which values survive a failure partway through, so moving a line changes what a
                // caller sees after an error.
                this.Name = web.Name;
                // Collection-like members such as Alerts, Lists, Users and AssociatedGroups arrive
                // as single strings. This object therefore keeps no elements or counts for them,
                // only the text the Web supplies.
                this.Alerts = web.Alerts;
                this.AllowAutomaticASPXPageIndexing = web.AllowAutomaticASPXPageIndexing;
                this.AllowDesignerForCurrentUser = web.AllowDesignerForCurrentUser;
                this.AllowMasterPageEditingForCurrentUser = web.AllowMasterPageEditingForCurrentUser;
                this.AllowRevertFromTemplateForCurrentUser = web.AllowRevertFromTemplateForCurrentUser;
                this.AllowRssFeeds = web.AllowRssFeeds;
                this.AllowUnsafeUpdates = web.AllowUnsafeUpdates;
                this.AllRolesForCurrentUser = web.AllRolesForCurrentUser;
                this.AllUsers = web.AllUsers;
                this.AllWebTemplatesAllowed = web.AllWebTemplatesAllowed;
                this.AlternateCssUrl = web.AlternateCssUrl;
                this.AlternateHeader = web.AlternateHeader;
                // The permission mask is kept as the text the Web supplies; nothing here parses it
                // into a number or flags, so consumers that need bits must convert it themselves.
                this.AnonymousPermMask64 = web.AnonymousPermMask64;
                this.AnonymousState = web.AnonymousState;
                this.AppDatabaseName = web.AppDatabaseName;
                this.AppDatabaseServerReferenceId = web.AppDatabaseServerReferenceId;
                this.AppDatabaseTargetApplicationId = web.AppDatabaseTargetApplicationId;
                this.AppInstanceId = web.AppInstanceId;
                this.ASPXPageIndexed = web.ASPXPageIndexed;
                this.ASPXPageIndexMode = web.ASPXPageIndexMode;
                this.AssociatedGroups = web.AssociatedGroups;
                this.AssociatedMemberGroup = web.AssociatedMemberGroup;
                this.AssociatedOwnerGroup = web.AssociatedOwnerGroup;
                this.AssociatedVisitorGroup = web.AssociatedVisitorGroup;
                this.Audit = web.Audit;
                this.Author = web.Author;
                this.AvailableFields = web.AvailableFields;
                this.CacheAllSchema = web.CacheAllSchema;
                this.ClientFormWebDataCount = web.ClientFormWebDataCount;
                this.ClientTag = web.ClientTag;
                this.Configuration = web.Configuration;
                // Created, like LastItemModifiedDate, is held as a string. Its format is fixed by
                // the Web model, and any sorting or comparing done through this property is
                // textual, not by date.
                this.Created = web.Created;
                this.CurrencyLocaleID = web.CurrencyLocaleID;
                this.CurrentChangeToken = web.CurrentChangeToken;
                this.CurrentUser = web.CurrentUser;
                this.CustomJavaScriptFileUrl = web.CustomJavaScriptFileUrl;
                this.CustomMasterUrl = web.CustomMasterUrl;
                this.CustomUploadPage = web.CustomUploadPage;
                this.DescriptionResource = web.DescriptionResource;
                this.DocTemplates = web.DocTemplates;
                this.DocumentLibraryCalloutOfficeWebAppPreviewersDisabled = web.DocumentLibraryCalloutOfficeWebAppPreviewersDisabled;
                this.EffectivePresenceEnabled = web.EffectivePresenceEnabled;
                this.EnableMinimalDownload = web.EnableMinimalDownload;
                this.ExcludeFromOfflineClient = web.ExcludeFromOfflineClient;
                this.ExecuteUrl = web.ExecuteUrl;
                this.Exists = web.Exists;
                this.FileDialogPostProcessorId = web.FileDialogPostProcessorId;
                this.Files = web.Files;
                this.FirstUniqueAncestorWeb = web.FirstUniqueAncestorWeb;
                this.FirstUniqueRoleDefinitionWeb = web.FirstUniqueRoleDefinitionWeb;
                this.Folders = web.Folders;
                this.HasUniqueRoleAssignments = web.HasUniqueRoleAssignments;
                this.HasUniqueRoleDefinitions = web.HasUniqueRoleDefinitions;
                this.HideSiteContentsLink = web.HideSiteContentsLink;
                this.IncludeSupportingFolders = web.IncludeSupportingFolders;
                this.IndexedPropertyKeys = web.IndexedPropertyKeys;
                this.IsADAccountCreationMode = web.IsADAccountCreationMode;
                this.IsADEmailEnabled = web.IsADEmailEnabled;
                this.IsAppWeb = web.IsAppWeb;
                this.IsMultilingual = web.IsMultilingual;
                this.IsRootWeb = web.IsRootWeb;
                this.ItemsInRecycleBin = web.ItemsInRecycleBin;
                this.Language = web.Language;
                this.LastItemModifiedDate = web.LastItemModifiedDate;
                this.Lists = web.Lists;
                this.ListTemplates = web.ListTemplates;
                this.Locale = web.Locale;
                this.MasterPageReferenceEnabled = web.MasterPageReferenceEnabled;
                this.MasterUrl = web.MasterUrl;
                this.Modules = web.Modules;
                this.NoCrawl = web.NoCrawl;
                this.NonHostHeaderUrl = web.NonHostHeaderUrl;
                this.OverwriteTranslationsOnChange = web.OverwriteTranslationsOnChange;
                // ParentWebId is held as text while Site is a Guid, so comparing the two needs a
                // conversion first.
                this.ParentWebId = web.ParentWebId;
                this.ParserEnabled = web.ParserEnabled;
                this.PortalMember = web.PortalMember;
                this.PortalName = web.PortalName;
                this.PortalSubscriptionUrl = web.PortalSubscriptionUrl;
                this.PortalUrl = web.PortalUrl;
                this.PresenceEnabled = web.PresenceEnabled;
                this.Provisioned = web.Provisioned;
                this.QuickLaunchEnabled = web.QuickLaunchEnabled;
                this.RecycleBinEnabled = web.RecycleBinEnabled;
                this.RegionalSettingsCalendarType = web.RegionalSettingsCalendarType;
                this.RegionalSettingsDateFormat = web.RegionalSettingsDateFormat;
                this.RegionalSettingsInstalledLanguages = web.RegionalSettingsInstalledLanguages;
                this.RequestAccessEmail = web.RequestAccessEmail;
                this.RequestAccessEnabled = web.RequestAccessEnabled;
                this.RequireDynamicCanary = web.RequireDynamicCanary;
                this.RootFolder = web.RootFolder;
                this.SaveSiteAsTemplateEnabled = web.SaveSiteAsTemplateEnabled;
                this.ServerRelativeUrl = web.ServerRelativeUrl;
                this.ShowUrlStructureForCurrentUser = web.ShowUrlStructureForCurrentUser;
                // Site is the only property that is not a string, so web.Site must be assignable
                // to Guid; changing the type on either side means changing the other to match.
                this.Site = web.Site;
                this.SiteAdministrators = web.SiteAdministrators;
                this.SiteClientTag = web.SiteClientTag;
                this.SiteLogoDescription = web.SiteLogoDescription;
                this.SiteLogoUrl = web.SiteLogoUrl;
                this.SiteUserInfoList = web.SiteUserInfoList;
                this.SyndicationEnabled = web.SyndicationEnabled;
                this.ThemedCssFolderUrl = web.ThemedCssFolderUrl;
                // Title is copied late, after more than a hundred other reads, so a failure
                // anywhere earlier in the block leaves the title null even when the Web has one.
                this.Title = web.Title;
                this.TreeViewEnabled = web.TreeViewEnabled;
                this.UICulture = web.UICulture;
                this.UIVersion = web.UIVersion;
                this.Url = web.Url;
                this.UserCustomActions = web.UserCustomActions;
                this.UserIsSiteAdmin = web.UserIsSiteAdmin;
                this.UserIsWebAdmin = web.UserIsWebAdmin;
                this.UserResources = web.UserResources;
                this.Users = web.Users;
                this.ViewStyles = web.ViewStyles;
                this.WebTemplate = web.WebTemplate;
                this.WebTemplateId = web.WebTemplateId;
                // Once this last read and assignment complete, the copy has fully succeeded and
                // the catch below is skipped.
                this.WorkflowTemplates = web.WorkflowTemplates;
               
            }
            catch (Exception ex)
            {
                // Catches every exception type, including the one a null web causes, and passes
                // the class and method names to the log with the exception. Nothing is rethrown
                // and the constructor returns normally, so the returned object alone does not tell
                // a caller whether it is complete.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("WebViewModel", "WebViewModel", ex);
            }
        }

      /// <summary>
      /// Static, so one list is shared by every WebViewModel and every caller rather than held per
      /// instance. It has no initializer and is null until some code assigns it, so reading it
      /// before then throws, and a change made through one caller is seen by all.
      /// </summary>
      public static List<String> webSelectedProperties;
        #region Field Declarations

        /// <summary>
        /// Title has no DisplayName, so tools that read property metadata through TypeDescriptor,
        /// such as a PropertyGrid, show the bare property name. The same holds for each other
        /// property here without the attribute.
        /// </summary>
        public string Title { get; set; }
        public string Alerts { get; set; }
        /// <summary>
        /// DisplayName changes only the caption that metadata-reading components show. The property
        /// name used in code and in the constructor's assignments stays the same, so changing a
        /// caption needs no other edit.
        /// </summary>
        [DisplayName("Allow automatic ASPX page indexing")]
        public string AllowAutomaticASPXPageIndexing { get; set; }
        [DisplayName("Allow designer for current user")]
        public string AllowDesignerForCurrentUser { get; set; }
        [DisplayName("Allow master page editing for current user")]
        public string AllowMasterPageEditingForCurrentUser { get; set; }
        [DisplayName("Allow revert from template for current user")]
        public string AllowRevertFromTemplateForCurrentUser { get; set; }
        [DisplayName("Allow Rss feeds")]
        public string AllowRssFeeds { get; set; }
        [DisplayName("Allow unsafe updates")]
        public string AllowUnsafeUpdates { get; set; }
        [DisplayName("All roles for current user")]
        public string AllRolesForCurrentUser { get; set; }
        public string AllUsers { get; set; }
        [DisplayName("All Web templates allowed")]
        public string AllWebTemplatesAllowed { get; set; }
        [DisplayName("Alternate css URL")]
        public string AlternateCssUrl { get; set; }
        [DisplayName("Alternate header")]
        public string AlternateHeader { get; set; }
        [DisplayName("Anonymous PermMask64")]
        public string AnonymousPermMask64 { get; set; }
        [DisplayName("Anonymous state")]
        public string AnonymousState { get; set; }
        [DisplayName("App database name")]
        public string AppDatabaseName { get; set; }
        [DisplayName("App database server reference ID")]
        public string AppDatabaseServerReferenceId { get; set; }
        [DisplayName("App database target application ID")]
        public string AppDatabaseTargetApplicationId { get; set; }
        [DisplayName("App instance ID")]
        public string AppInstanceId { get; set; }
        [DisplayName("ASPX page indexed")]
        public string ASPXPageIndexed { get; set; }
        [DisplayName("ASPX page index mode")]
        public string ASPXPageIndexMode { get; set; }
        [DisplayName("Associated groups")]
        public string AssociatedGroups { get; set; }
        [DisplayName("Associated member group")]
        public string AssociatedMemberGroup { get; set; }
        [DisplayName("Associated owner group")]
        public string AssociatedOwnerGroup { get; set; }
        [DisplayName("Associated visitor group")]
        public string AssociatedVisitorGroup { get; set; }
        public string Audit { get; set; }
        public string Author { get; set; }
        [DisplayName("Available fields")]
        public string AvailableFields { get; set; }
        [DisplayName("Cache all schema")]
        public string CacheAllSchema { get; set; }
        [DisplayName("Client form Web data count")]
        public string ClientFormWebDataCount { get; set; }
        [DisplayName("Client Tag")]
        public string ClientTag { get; set; }
        public string Configuration { get; set; }
        public string Created { get; set; }

        [DisplayName("Currency locale ID")]
        public string CurrencyLocaleID { get; set; }
        [DisplayName("Current change token")]
        public string CurrentChangeToken { get; set; }
        public string CurrentUser { get; set; }
        [DisplayName("Custom java script file URL")]
        public string CustomJavaScriptFileUrl { get; set; }
        [DisplayName("Custom master URL")]
        public string CustomMasterUrl { get; set; }
        [DisplayName("Custom upload page")]
        public string CustomUploadPage { get; set; }
        [DisplayName("Description resource")]
        public string DescriptionResource { get; set; }
        public string DocTemplates { get; set; }
        [DisplayName("DocumentLibrary callout office WebApp previewers disabled")]
        public string DocumentLibraryCalloutOfficeWebAppPreviewersDisabled { get; set; }
        [DisplayName("Effective presence enabled")]
        public string EffectivePresenceEnabled { get; set; }
        [DisplayName("Enable minimal download")]
        public string EnableMinimalDownload { get; set; }
        public string EventReceivers { get; set; }
        [DisplayName("Exclude from offline client")]
        public string ExcludeFromOfflineClient { get; set; }
        [DisplayName("Execute URL")]
        public string ExecuteUrl { get; set; }
        public string Exists { get; set; }
        public string FeatureDefinitions { get; set; }
        [DisplayName("FieldType Definition collection")]
        public string FieldTypeDefinitionCollection { get; set; }
        [DisplayName("FileDialog post processor ID")]
        public string FileDialogPostProcessorId { get; set; }
        public string Files { get; set; }
        public string FirstUniqueAncestorWeb { get; set; }
        [DisplayName("FirstUnique role definition Web")]
        public string FirstUniqueRoleDefinitionWeb { get; set; }
        public string Folders { get; set; }
        [DisplayName("Has unique role assignments")]
        public string HasUniqueRoleAssignments { get; set; }
        [DisplayName("Has unique role definitions")]
        public string HasUniqueRoleDefinitions { get; set; }
        [DisplayName("Hide site contents Link")]
        public string HideSiteContentsLink { get; set; }
        [DisplayName("Include supporting folders")]
        public string IncludeSupportingFolders { get; set; }
        [DisplayName("Indexed property keys")]
        public string IndexedPropertyKeys { get; set; }
        [DisplayName("Is AD account creation mode")]
        public string IsADAccountCreationMode { get; set; }
        [DisplayName("Is AD email enabled")]
        public string IsADEmailEnabled { get; set; }
        public string IsAppWeb { get; set; }
        public string IsMultilingual { get; set; }
        public string IsRootWeb { get; set; }
        /// <summary>
        /// A blank line separates this attribute from its property, but C# still attaches an
        /// attribute to the next declaration, so the caption applies to ItemsInRecycleBin.
        /// </summary>
        [DisplayName("Items in RecycleBin")]

        public string ItemsInRecycleBin { get; set; }
        public string Language { get; set; }
        [DisplayName("LastItem modified date")]
        public string LastItemModifiedDate { get; set; }
        public string Lists { get; set; }
        public string ListTemplates { get; set; }
        public string Locale { get; set; }
        [DisplayName("MasterPage reference enabled")]
        public string MasterPageReferenceEnabled { get; set; }
        [DisplayName("Master URL")]
        public string MasterUrl { get; set; }
        public string Modules { get; set; }
        public string Name { get; set; }
        public string NoCrawl { get; set; }
        [DisplayName("Non host header URL")]
        public string NonHostHeaderUrl { get; set; }
        [DisplayName("Overwrite translations onchange")]
        public string OverwriteTranslationsOnChange { get; set; }
        public string ParentWebId { get; set; }
        [DisplayName("Parser enabled")]
        public string ParserEnabled { get; set; }
        [DisplayName("Portal member")]
        public string PortalMember { get; set; }
        [DisplayName("Portal name")]
        public string PortalName { get; set; }
        [DisplayName("Portal subscription URL")]
        public string PortalSubscriptionUrl { get; set; }
        [DisplayName("Portal URL")]
        public string PortalUrl { get; set; }
        [DisplayName("Presence enabled")]
        public string PresenceEnabled { get; set; }
        public string Provisioned { get; set; }
        [DisplayName("QuickLaunch enabled")]
        public string QuickLaunchEnabled { get; set; }
        [DisplayName("RecycleBin enabled")]
        public string RecycleBinEnabled { get; set; }
        [DisplayName("Regional settings calendar type")]
        public string RegionalSettingsCalendarType { get; set; }
        [DisplayName("Regional settings date format")]
        public string RegionalSettingsDateFormat { get; set; }
        [DisplayName("Regional settings installed languages")]
        public string RegionalSettingsInstalledLanguages { get; set; }
        [DisplayName("Request access email")]
        public string RequestAccessEmail { get; set; }
        [DisplayName("RequestAccess enabled")]
        public string RequestAccessEnabled { get; set; }
        [DisplayName("Require dynamic canary")]
        public string RequireDynamicCanary { get; set; }
        public string RootFolder { get; set; }
        [DisplayName("Save site as template enabled")]
        public string SaveSiteAsTemplateEnabled { get; set; }
        [DisplayName("Server Relative URL")]
        public string ServerRelativeUrl { get; set; }
        [DisplayName("Show URL structure for current user")]
        public string ShowUrlStructureForCurrentUser { get; set; }
        /// <summary>
        /// Guid is a value type, so unlike the string properties Site is never null. An instance
        /// whose copy failed before Site was assigned reports the default Guid, which a caller
        /// cannot tell apart from a Web that really has that value.
        /// </summary>
        public Guid Site { get; set; }
        [DisplayName("Site administrators")]
        public string SiteAdministrators { get; set; }
        [DisplayName("Site client tag")]
        public string SiteClientTag { get; set; }
        [DisplayName("Site logo description")]
        public string SiteLogoDescription { get; set; }
        [DisplayName("Site logo URL")]
        public string SiteLogoUrl { get; set; }
        [DisplayName("Site user info list")]
        public string SiteUserInfoList { get; set; }
        [DisplayName("Syndication enabled")]
        public string SyndicationEnabled { get; set; }
        [DisplayName("Themed css folder URL")]
        public string ThemedCssFolderUrl { get; set; }
        [DisplayName("TreeView enabled")]
        public string TreeViewEnabled { get; set; }
        [DisplayName("UI culture")]
        public string UICulture { get; set; }
        [DisplayName("UI version")]
        public string UIVersion { get; set; }
        /// <summary>
        /// Url and ServerRelativeUrl are copied separately from the Web, and this class does not
        /// derive one from the other; if they disagree, both are shown as given.
        /// </summary>
        [DisplayName("URL")]
        public string Url { get; set; }
        [DisplayName("User custom actions")]
        public string UserCustomActions { get; set; }
        [DisplayName("User is site admin")]
        public string UserIsSiteAdmin { get; set; }
        [DisplayName("User is Web admin")]
        public string UserIsWebAdmin { get; set; }
        [DisplayName("User resources")]
        public string UserResources { get; set; }
        public string Users { get; set; }
        [DisplayName("View styles")]
        public string ViewStyles { get; set; }
        public string Webs { get; set; }
        public string WebTemplate { get; set; }
        [DisplayName("Web template ID")]
        public string WebTemplateId { get; set; }
        public string WorkflowAssociations { get; set; }
        public string Workflows { get; set; }
        /// <summary>
        /// WorkflowTemplates is the last value the constructor copies, so a throw from any earlier
        /// read in the block leaves it null.
        /// </summary>
        public string WorkflowTemplates { get; set; }
        #endregion
    }
}
