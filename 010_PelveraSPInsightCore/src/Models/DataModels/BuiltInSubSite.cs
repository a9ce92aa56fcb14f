/*
 * Holds one captured subsite as a wide, flat record: a surrogate uniqueId key, the SiteUrl and
 * SiteCollectionUrl it was found under, the JobId that groups rows from one run, and then a long
 * list of the subsite's attributes. Every attribute except the key, JobId and Site is a string,
 * including values whose names suggest flags, dates, counts or collections, so the class does no
 * conversion or validation and a reader must parse whatever text was stored. The class holds no
 * references to other types; related objects such as lists, users or webs are each a single
 * string.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    /// <summary>
    /// Has no constructor or methods, so every string property starts as null until it is set.
    /// </summary>
    public class BuiltInSubSite
    {
        /// <summary>
        /// uniqueId is the [Key]; the separate ID property further down is a string and does not
        /// identify the row.
        /// </summary>
        [Key]
        public int uniqueId
        {
            get;
            set;
        }
        /// <summary>
        /// SiteUrl and SiteCollectionUrl are both free text; nothing ties one to the other or
        /// checks that the subsite URL lies under the collection URL.
        /// </summary>
        public string SiteUrl
        {
            get;
            set;
        }
        public string SiteCollectionUrl
        {
            get;
            set;
        }
        /// <summary>
        /// An int rather than a string, so rows can be filtered by JobId without parsing; a value
        /// that is never set reads as 0.
        /// </summary>
        public int JobId
        {
            get;
            set;
        }
        public string Alerts
        {
            get;
            set;
        }
        /// <summary>
        /// Yes/no style settings such as this one are strings, not bool, so the type permits any
        /// text, including an empty string or null; filters on them have to compare the exact
        /// stored text.
        /// </summary>
        public string AllowAutomaticASPXPageIndexing
        {
            get;
            set;
        }
        public string AllowDesignerForCurrentUser
        {
            get;
            set;
        }
        public string AllowMasterPageEditingForCurrentUser
        {
            get;
            set;
        }
        public string AllowRevertFromTemplateForCurrentUser
        {
            get;
            set;
        }
        public string AllowRssFeeds
        {
            get;
            set;
        }
        public string AllowUnsafeUpdates
        {
            get;
            set;
        }
        /// <summary>
        /// A single string even though its name refers to several roles; any list encoding is up to
        /// whoever fills it.
        /// </summary>
        public string AllRolesForCurrentUser
        {
            get;
            set;
        }
        public string AllUsers
        {
            get;
            set;
        }
        public string AllWebTemplatesAllowed
        {
            get;
            set;
        }
        public string AlternateCssUrl
        {
            get;
            set;
        }
        public string AlternateHeader
        {
            get;
            set;
        }
        /// <summary>
        /// Stored as text; this class performs no numeric conversion of it.
        /// </summary>
        public string AnonymousPermMask64
        {
            get;
            set;
        }
        public string AnonymousState
        {
            get;
            set;
        }
        public string AppDatabaseName
        {
            get;
            set;
        }
        public string AppDatabaseServerReferenceId
        {
            get;
            set;
        }
        public string AppDatabaseTargetApplicationId
        {
            get;
            set;
        }
        public string AppInstanceId
        {
            get;
            set;
        }
        public string ASPXPageIndexed
        {
            get;
            set;
        }
        public string ASPXPageIndexMode
        {
            get;
            set;
        }
        public string AssociatedGroups
        {
            get;
            set;
        }
        public string AssociatedMemberGroup
        {
            get;
            set;
        }
        public string AssociatedOwnerGroup
        {
            get;
            set;
        }
        public string AssociatedVisitorGroup
        {
            get;
            set;
        }
        public string Audit
        {
            get;
            set;
        }
        public string Author
        {
            get;
            set;
        }
        public string AvailableFields
        {
            get;
            set;
        }
        public string CacheAllSchema
        {
            get;
            set;
        }

        /// <summary>
        /// A count held as text, like ItemsInRecycleBin.
        /// </summary>
        public string ClientFormWebDataCount
        {
            get;
            set;
        }
        public string ClientTag
        {
            get;
            set;
        }
        public string Configuration
        {
            get;
            set;
        }
        /// <summary>
        /// A date kept as a string, so sorting or comparing Created values orders them as text, not
        /// by time, unless they are parsed first.
        /// </summary>
        public string Created
        {
            get;
            set;
        }
        public string CurrencyLocaleID
        {
            get;
            set;
        }
        public string CurrentChangeToken
        {
            get;
            set;
        }
        public string CurrentUser
        {
            get;
            set;
        }
        public string CustomJavaScriptFileUrl
        {
            get;
            set;
        }
        public string CustomMasterUrl
        {
            get;
            set;
        }
        public string CustomUploadPage
        {
            get;
            set;
        }
        public string DescriptionResource
        {
            get;
            set;
        }
        public string DocTemplates
        {
            get;
            set;
        }
        public string DocumentLibraryCalloutOfficeWebAppPreviewersDisabled
        {
            get;
            set;
        }
        public string EffectivePresenceEnabled
        {
            get;
            set;
        }
        public string EnableMinimalDownload
        {
            get;
            set;
        }
        public string EventReceivers
        {
            get;
            set;
        }
        public string ExcludeFromOfflineClient
        {
            get;
            set;
        }
        public string ExecuteUrl
        {
            get;
            set;
        }
        /// <summary>
        /// Kept as a string, so a test for existence has to compare text rather than read a bool.
        /// </summary>
        public string Exists
        {
            get;
            set;
        }
        public string FeatureDefinitions
        {
            get;
            set;
        }
        public string FieldTypeDefinitionCollection
        {
            get;
            set;
        }
        /// <summary>
        /// An identifier kept as text, like ID and ParentWebId; only Site is typed as a Guid.
        /// </summary>
        public string FileDialogPostProcessorId
        {
            get;
            set;
        }
        public string Files
        {
            get;
            set;
        }
        public string FirstUniqueAncestorWeb
        {
            get;
            set;
        }
        public string FirstUniqueRoleDefinitionWeb
        {
            get;
            set;
        }
        public string Folders
        {
            get;
            set;
        }
        public string HasUniqueRoleAssignments
        {
            get;
            set;
        }
        public string HasUniqueRoleDefinitions
        {
            get;
            set;
        }
        public string HideSiteContentsLink
        {
            get;
            set;
        }
        /// <summary>
        /// A string, unlike the int ID on BuiltInSiteTemplate, and independent of the uniqueId key;
        /// nothing stops two rows from sharing the same value.
        /// </summary>
        public string ID
        {
            get;
            set;
        }
        public string IncludeSupportingFolders
        {
            get;
            set;
        }
        public string IndexedPropertyKeys
        {
            get;
            set;
        }
        public string IsADAccountCreationMode
        {
            get;
            set;
        }
        public string IsADEmailEnabled
        {
            get;
            set;
        }
        public string IsAppWeb
        {
            get;
            set;
        }
        public string IsMultilingual
        {
            get;
            set;
        }
        public string IsRootWeb
        {
            get;
            set;
        }
        public string Language
        {
            get;
            set;
        }
        /// <summary>
        /// Another date held as text; the same text-ordering caveat as Created applies.
        /// </summary>
        public string LastItemModifiedDate
        {
            get;
            set;
        }
        /// <summary>
        /// Lists, Webs, Users and the other collection-named properties are each one string, so the
        /// record keeps no per-item rows for them.
        /// </summary>
        public string Lists
        {
            get;
            set;
        }
        public string ListTemplates
        {
            get;
            set;
        }
        public string Locale
        {
            get;
            set;
        }
        public string MasterPageReferenceEnabled
        {
            get;
            set;
        }
        public string MasterUrl
        {
            get;
            set;
        }
        public string Modules
        {
            get;
            set;
        }
        public string Name
        {
            get;
            set;
        }
        public string NoCrawl
        {
            get;
            set;
        }
        public string NonHostHeaderUrl
        {
            get;
            set;
        }
        public string OverwriteTranslationsOnChange
        {
            get;
            set;
        }
        /// <summary>
        /// Held as text, so comparing it with a Guid-typed value such as Site needs a parse or a
        /// ToString first.
        /// </summary>
        public string ParentWebId
        {
            get;
            set;
        }
        public string ParserEnabled
        {
            get;
            set;
        }
        public string PortalMember
        {
            get;
            set;
        }
        public string PortalName
        {
            get;
            set;
        }
        public string PortalSubscriptionUrl
        {
            get;
            set;
        }
        public string PortalUrl
        {
            get;
            set;
        }
        public string PresenceEnabled
        {
            get;
            set;
        }
        public string Provisioned
        {
            get;
            set;
        }
        public string QuickLaunchEnabled
        {
            get;
            set;
        }
        /// <summary>
        /// A count stored as a string; summing it across rows needs int parsing, which fails on
        /// empty or non-numeric text.
        /// </summary>
        public string ItemsInRecycleBin
        {
            get;
            set;
        }
        public string RecycleBinEnabled
        {
            get;
            set;
        }

        /// <summary>
        /// The regional settings are spread over three flat string fields instead of a nested
        /// object.
        /// </summary>
        public string RegionalSettingsCalendarType
        {
            get;
            set;
        }
        public string RegionalSettingsDateFormat
        {
            get;
            set;
        }
        public string RegionalSettingsInstalledLanguages
        {
            get;
            set;
        }
        public string RequestAccessEmail
        {
            get;
            set;
        }
        public string RequestAccessEnabled
        {
            get;
            set;
        }
        public string RequireDynamicCanary
        {
            get;
            set;
        }
        public string RootFolder
        {
            get;
            set;
        }
        public string SaveSiteAsTemplateEnabled
        {
            get;
            set;
        }
        /// <summary>
        /// ServerRelativeUrl and Url are separate strings; the class does not derive one from the
        /// other.
        /// </summary>
        public string ServerRelativeUrl
        {
            get;
            set;
        }
        public string ShowUrlStructureForCurrentUser
        {
            get;
            set;
        }
        /// <summary>
        /// The only Guid in the class. As a non-nullable value type it always holds some Guid, so a
        /// missing value cannot be detected with a null check the way the string fields can.
        /// </summary>
        public System.Guid Site
        {
            get;
            set;
        }
        public string SiteAdministrators
        {
            get;
            set;
        }
        public string SiteClientTag
        {
            get;
            set;
        }
        public string SiteLogoDescription
        {
            get;
            set;
        }
        public string SiteLogoUrl
        {
            get;
            set;
        }
        public string SiteUserInfoList
        {
            get;
            set;
        }
        public string SyndicationEnabled
        {
            get;
            set;
        }
        public string ThemedCssFolderUrl
        {
            get;
            set;
        }
        public string Title
        {
            get;
            set;
        }
        public string TreeViewEnabled
        {
            get;
            set;
        }
        /// <summary>
        /// A culture name stored as plain text; it is not turned into a CultureInfo here.
        /// </summary>
        public string UICulture
        {
            get;
            set;
        }
        /// <summary>
        /// A version kept as text; equality checks compare the exact characters, so differently
        /// formatted numbers do not match.
        /// </summary>
        public string UIVersion
        {
            get;
            set;
        }
        public string Url
        {
            get;
            set;
        }
        public string UserCustomActions
        {
            get;
            set;
        }
        public string UserIsSiteAdmin
        {
            get;
            set;
        }
        public string UserIsWebAdmin
        {
            get;
            set;
        }
        public string UserResources
        {
            get;
            set;
        }
        public string Users
        {
            get;
            set;
        }
        public string ViewStyles
        {
            get;
            set;
        }
        public string Webs
        {
            get;
            set;
        }
        public string WebTemplate
        {
            get;
            set;
        }
        /// <summary>
        /// Stored as a string next to WebTemplate, with nothing keeping the two consistent.
        /// </summary>
        public string WebTemplateId
        {
            get;
            set;
        }
        public string WorkflowAssociations
        {
            get;
            set;
        }
        public string Workflows
        {
            get;
            set;
        }
        /// <summary>
        /// Like the other workflow-related properties, one text value rather than a collection.
        /// </summary>
        public string WorkflowTemplates
        {
            get;
            set;
        }
    }
}
