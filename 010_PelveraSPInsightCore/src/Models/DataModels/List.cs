using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    /// <summary>
    /// One row per scanned list or library per scan job.
    /// </summary>
    public partial class List
    {
        [Key]
        public int uniqueId { get; set; }
        public string AlertTemplate { get; set; }
        public string AllowContentTypes { get; set; }
        public string AllowDeletion { get; set; }
        public string AllowEveryoneViewItems { get; set; }
        public string AllowMultiResponses { get; set; }
        public string AllowRssFeeds { get; set; }
        public string AllRolesForCurrentUser { get; set; }
        public string Author { get; set; }
        public string BaseType { get; set; }
        public string CanReceiveEmail { get; set; }
        public string ContentApprovalEnabled { get; set; }
        public string ContentTypesEnabled { get; set; }
        public string DefaultDisplayFormUrl { get; set; }
        public string DefaultEditFormUrl { get; set; }
        public bool DefaultItemOpenUseListSetting { get; set; }
        public string DefaultNewFormUrl { get; set; }
        public string DefaultViewUrl { get; set; }
        public string Direction { get; set; }
        public string DisableGridEditing { get; set; }
        public string DraftVersionVisibility { get; set; }
        public string EmailAlias { get; set; }
        public string EmailNotificationEnabled { get; set; }
        public string EnableAttachments { get; set; }
        public string EnableFolderCreation { get; set; }
        public string EnableMinorVersions { get; set; }
        public string EnablePeopleSelector { get; set; }
        public string EnableResourceSelector { get; set; }
        public string EnableSchemaCaching { get; set; }
        public string EnableThrottling { get; set; }
        public string EnforceDataValidation { get; set; }
        public string EntityTypeName { get; set; }
        public string ExcludeFromTemplate { get; set; }
        public string FetchPropertyBagForListView { get; set; }
        public string FoldersCount { get; set; }
        public string ForceCheckout { get; set; }
        public string ForceDefaultContentType { get; set; }
        public string FormsCount { get; set; }
        public string HasExternalDataSource { get; set; }
        public string HasUniqueRoleAssignments { get; set; }
        public string Hidden { get; set; }
        public string ID { get; set; }
        public string ImageUrl { get; set; }
        public string IsAppearsInQuickLaunch { get; set; }
        public string IsApplicationList { get; set; }
        public string IsInformationRightsManagementEnabled { get; set; }
        public string IsInformationRightsManagementExpired { get; set; }
        public string IsInformationRightsManagementRejectionEnabled { get; set; }
        public string IsListInWokspaceSiteContainsMultipleInstance { get; set; }
        public string IsReorderItemsEnabled { get; set; }
        public string IsRestrictedToAccessTemplate { get; set; }
        public string IsRestrictUserUpdates { get; set; }
        public string IsServerTemplateFolderCreationEnabled { get; set; }
        public string IsSiteAssetsLibrary { get; set; }
        public string IsThrottled { get; set; }
        public string ItemCount { get; set; }
        public int JobId { get; set; }
        public string LastItemDeletedDate { get; set; }
        public string LastItemModifiedDate { get; set; }
        public string ListDeployedWithDependentList { get; set; }
        public string ListId { get; set; }
        public string ListItemEntityTypeFullName { get; set; }
        public string MajorVersionLimit { get; set; }
        public string MajorWithMinorVersionsLimit { get; set; }
        public string MobileDefaultDisplayFormUrl { get; set; }
        public string MobileDefaultEditFormUrl { get; set; }
        public string MobileDefaultNewFormUrl { get; set; }
        public string MobileDefaultView { get; set; }
        public string MobileDefaultViewUrl { get; set; }
        public string NavigateForFormsPages { get; set; }
        public string NeedUpdateSiteClientTag { get; set; }
        public string NoCrawl { get; set; }
        public string ParentWeb { get; set; }
        public string ParentWebID { get; set; }
        public string ParentWebUrl { get; set; }
        public string ReadOnlyUI { get; set; }
        public string ReadSecuritySettings { get; set; }
        public string RequestAccessEnabled { get; set; }
        public string RootFolder { get; set; }
        public string RootWebOnly { get; set; }
        public string RSSSyndicationEnabled { get; set; }
        public string ShowUser { get; set; }
        public string SiteCollectionID { get; set; }
        public string SiteCollectionUrl { get; set; }
        public string SiteUrl { get; set; }
        public string SmsAlertTemplate { get; set; }
        public string Title { get; set; }
        public string TitleResource { get; set; }
        public string UseFormsForDisplay { get; set; }
        public string ValidationFormula { get; set; }
        public string ValidationMessage { get; set; }
        public string Version { get; set; }
        public string VersioningEnabled { get; set; }
        public string WriteSecuritySettings { get; set; }

        /// <summary>
        /// How documents open: by the list's own setting or by the server default.
        /// </summary>
        public string GetDefaultItemOpenSettings()
        {
            return DefaultItemOpenUseListSetting ? "Use the list setting" : "Use the server default";
        }

        public virtual List<ListContentType> ListContentTypes { get; set; }
        public virtual List<EventReceiver> ListEventReceivers { get; set; }
        public virtual List<ListColumn> ListFields { get; set; }
        public virtual List<ListForm> ListForms { get; set; }
        public virtual List<ListContentMetaData> ListItemMetaDatas { get; set; }
        public virtual List<ListPermissionLevel> ListPermissionLevels { get; set; }
        public virtual List<ListPermission> ListPermissions { get; set; }
        public virtual List<UserCustomAction> ListUserCustomActions { get; set; }
        public virtual List<ListView> ListViews { get; set; }
        public virtual List<ListWebPart> ListWebParts { get; set; }
        public virtual List<WorkflowAssociation> ListWorkflowAssociations { get; set; }
    }
}
