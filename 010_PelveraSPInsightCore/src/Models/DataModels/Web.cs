/*
 * Defines the web entity, the hub that the other site entities hang off. Each instance stores one
 * web's scalar properties, mostly as strings, under an int key, with SiteUrl, SiteCollectionUrl,
 * SiteCollectionID and JobId placing it within a site collection and a job. Related rows such as
 * features, columns, groups, content types, permissions, web parts, users, templates, workflows
 * and permission levels are held in virtual List<T> navigation properties; User has a matching Web
 * reference back.
 */
using System;
using System.Collections.Generic;

using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    public partial class Web
    {
        /// <summary>
        /// The key is the int uniqueId, not the string ID further down, so one web ID can appear on
        /// several rows, for example once per job.
        /// </summary>
        [Key]
        public Int32 uniqueId { get; set; }
        /// <summary>
        /// These four identify where the web sits; JobId is a plain int with no navigation
        /// property, so its link to a job depends on matching values.
        /// </summary>
        public String SiteUrl { get; set; }
        public String SiteCollectionUrl { get; set; }
        public String SiteCollectionID { get; set; }
        public Int32 JobId { get; set; }
        /// <summary>
        /// Almost every property from here on is a String, including flags, counts and dates, so
        /// values are kept as text and code that reads them must parse them itself.
        /// </summary>
        public String Alerts { get; set; }
        public String AllowAutomaticASPXPageIndexing { get; set; }
        public String AllowDesignerForCurrentUser { get; set; }
        public String AllowMasterPageEditingForCurrentUser { get; set; }
        public String AllowRevertFromTemplateForCurrentUser { get; set; }
        public String AllowRssFeeds { get; set; }
        public String AllowUnsafeUpdates { get; set; }
        public String AllRolesForCurrentUser { get; set; }
        /// <summary>
        /// AllUsers, Users and SiteAdministrators are strings, separate from the WebUsers list of
        /// User rows below, and nothing here keeps the two in step.
        /// </summary>
        public String AllUsers { get; set; }
        public String AllWebTemplatesAllowed { get; set; }
        public String AlternateCssUrl { get; set; }
        public String AlternateHeader { get; set; }
        /// <summary>
        /// A string, so this mask is never checked as a number.
        /// </summary>
        public String AnonymousPermMask64 { get; set; }
        public String AnonymousState { get; set; }
        public String AppDatabaseName { get; set; }
        public String AppDatabaseServerReferenceId { get; set; }
        public String AppDatabaseTargetApplicationId { get; set; }
        public String AppInstanceId { get; set; }
        public String ASPXPageIndexed { get; set; }
        public String ASPXPageIndexMode { get; set; }
        public String AssociatedGroups { get; set; }
        public String AssociatedMemberGroup { get; set; }
        public String AssociatedOwnerGroup { get; set; }
        public String AssociatedVisitorGroup { get; set; }
        public String Audit { get; set; }
        public String Author { get; set; }
        public String AvailableFields { get; set; }
        public String CacheAllSchema { get; set; }
        public String ClientFormWebDataCount { get; set; }
        public String ClientTag { get; set; }
        public String Configuration { get; set; }
        /// <summary>
        /// Created and LastItemModifiedDate are strings rather than DateTime, so sorting or
        /// comparing them is textual unless they are parsed first.
        /// </summary>
        public String Created { get; set; }
        public String CurrencyLocaleID { get; set; }
        public String CurrentChangeToken { get; set; }
        public String CurrentUser { get; set; }
        public String CustomJavaScriptFileUrl { get; set; }
        public String CustomMasterUrl { get; set; }
        public String CustomUploadPage { get; set; }
        public String DescriptionResource { get; set; }
        public String Description { get; set; }
        public String DocTemplates { get; set; }
        public String DocumentLibraryCalloutOfficeWebAppPreviewersDisabled { get; set; }
        public String EffectivePresenceEnabled { get; set; }
        public String EnableMinimalDownload { get; set; }
        public String EventReceivers { get; set; }
        public String ExcludeFromOfflineClient { get; set; }
        public String ExecuteUrl { get; set; }
        public String Exists { get; set; }
        public String FeatureDefinitions { get; set; }
        public String FieldTypeDefinitionCollection { get; set; }
        public String FileDialogPostProcessorId { get; set; }
        public String Files { get; set; }
        public String FirstUniqueAncestorWeb { get; set; }
        public String FirstUniqueRoleDefinitionWeb { get; set; }
        public String Folders { get; set; }
        public String HasUniqueRoleAssignments { get; set; }
        public String HasUniqueRoleDefinitions { get; set; }
        public String HideSiteContentsLink { get; set; }
        public String ID { get; set; }
        public String IncludeSupportingFolders { get; set; }
        public String IndexedPropertyKeys { get; set; }
        public String IsADAccountCreationMode { get; set; }
        public String IsADEmailEnabled { get; set; }
        public String IsAppWeb { get; set; }
        public String IsMultilingual { get; set; }
        public String IsRootWeb { get; set; }
        public String Language { get; set; }
        public String LastItemModifiedDate { get; set; }
        /// <summary>
        /// Lists, Webs, Files, Folders and similar properties are single strings, not collections,
        /// so any child items they name are not loaded through them.
        /// </summary>
        public String Lists { get; set; }
        public String ListTemplates { get; set; }
        public String Locale { get; set; }
        public String MasterPageReferenceEnabled { get; set; }
        public String MasterUrl { get; set; }
        public String Modules { get; set; }
        public String Name { get; set; }
        public String NoCrawl { get; set; }
        public String NonHostHeaderUrl { get; set; }
        public String OverwriteTranslationsOnChange { get; set; }
        /// <summary>
        /// ParentWebId is a string and no parent navigation property exists, so finding a parent
        /// web means matching this value against another row's ID.
        /// </summary>
        public String ParentWebId { get; set; }
        public String ParserEnabled { get; set; }
        public String PortalMember { get; set; }
        public String PortalName { get; set; }
        public String PortalSubscriptionUrl { get; set; }
        public String PortalUrl { get; set; }
        public String PresenceEnabled { get; set; }
        public String Provisioned { get; set; }
        public String QuickLaunchEnabled { get; set; }
        public String ItemsInRecycleBin { get; set; }
        public String RecycleBinEnabled { get; set; }
        public String RegionalSettingsCalendarType { get; set; }
        public String RegionalSettingsDateFormat { get; set; }
        public String RegionalSettingsInstalledLanguages { get; set; }
        public String RequestAccessEmail { get; set; }
        public String RequestAccessEnabled { get; set; }
        public String RequireDynamicCanary { get; set; }
        public String RootFolder { get; set; }
        public String SaveSiteAsTemplateEnabled { get; set; }
        public String ServerRelativeUrl { get; set; }
        public String ShowUrlStructureForCurrentUser { get; set; }
        /// <summary>
        /// The only Guid among the scalar properties; every other identifier on this type is a
        /// string.
        /// </summary>
        public Guid Site { get; set; }
        public String SiteAdministrators { get; set; }
        public String SiteClientTag { get; set; }
        public String SiteLogoDescription { get; set; }
        public String SiteLogoUrl { get; set; }
        public String SiteUserInfoList { get; set; }
        public String SyndicationEnabled { get; set; }
        public String ThemedCssFolderUrl { get; set; }
        public String Title { get; set; }
        public String TreeViewEnabled { get; set; }
        public String UICulture { get; set; }
        public String UIVersion { get; set; }
        public String Url { get; set; }
        /// <summary>
        /// UserCustomActions is a string here and is not connected to the UserCustomAction rows,
        /// which refer to a List rather than to a web.
        /// </summary>
        public String UserCustomActions { get; set; }
        public String UserIsSiteAdmin { get; set; }
        public String UserIsWebAdmin { get; set; }
        public String UserResources { get; set; }
        public String Users { get; set; }
        public String ViewStyles { get; set; }
        public String Webs { get; set; }
        public String WebTemplate { get; set; }
        public String WebTemplateId { get; set; }
        public String WorkflowAssociations { get; set; }
        public String WorkflowTemplates { get; set; }
        /// <summary>
        /// Navigation collections start out null unless something assigns them, so code must check
        /// for null before adding items or iterating.
        /// </summary>
        public virtual List<SiteFeature> WebFeatures { get; set; }
        public virtual List<SiteColumn> WebFields { get; set; }
        public virtual List<Group> WebGroups { get; set; }
        public virtual List<SiteContentType> WebContentTypes { get; set; }
        public virtual List<SiteContentTypeReport> WebContentTypeReport { get; set; }
        public virtual List<SitePermission> SitePermissions { get; set; }
        public virtual List<WebPart> SiteWebParts { get; set; }
        /// <summary>
        /// Pairs with User.Web: each User row in this list refers back to this web.
        /// </summary>
        public virtual List<User> WebUsers { get; set; }
        public virtual List<AllListTemplate> ListTemplate { get; set; }
        public virtual List<AllSiteTemplate> SiteTemplates { get; set; }
        public virtual List<Workflow> Workflows { get; set; }
        /// <summary>
        /// Last navigation collection; every List&lt;T&gt; here uses the generic collection type,
        /// unlike the non-generic List entity that UserCustomAction refers to.
        /// </summary>
        public virtual List<WebPermissionLevel> WebPermissionLevels { get; set; }


    }
}
