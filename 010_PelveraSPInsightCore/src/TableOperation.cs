/*
 * Maps a report category label to two things: the pipe-separated field names reported for it and
 * the name of the table that holds its rows. Both methods switch on the same nine labels with
 * exact, case-sensitive string matching, so a new category has to be added to both switches to get
 * both results. Any other label, including null, falls to the default branch and gives an empty
 * string.
 */
using System;
using System.Collections.Generic;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Core
{
    /// <summary>
    /// Holds no fields, so the results depend only on the arguments and one instance can serve any
    /// number of calls.
    /// </summary>
    public class TableOperation
    {
        /// <summary>
        /// Returns the column names for nodeText joined with '|'; nothing here splits, trims or
        /// removes duplicates from them.
        /// </summary>
        public String GetFields(String nodeText)
        {
            switch (nodeText)
            {
                // The same field list as the 'Site / custom columns' category below; the two
                // categories differ only in the table GetTableName picks for them.
                case "Site Columns that are available in each site collection":
                    return "SiteCollectionUrl|SiteUrl|Title|Name|Hidden|Id|StaticName|AllowDeletion|CalloutMenu|CalloutMenuAllowed|CanBeDeleted|DisplayedInEditForm|IsHiddenThroughUserInterface|InternalName|IsDefaultListField|DefaultValue|Description|DirectionOfReadingOrder|DisplaySize|EnforceUniqueValues|EntityPropertyName|FieldTypeDefinition|FieldValueType|IsFilterable|FilterableNoRecurrence|IsDerivedFromBaseType|IsIndexable|IsIndexed|ListItemMenu|FieldCrawlBySearchEngine|ParentList|IsReadOnlyField|IsReorderable|IsFieldRequiredValue|Scope|Sortable|Type|Version";
                // Identical to the list for 'Content types used in each list / library'; editing
                // one does not change the other.
                case "Contents Types that are available":
                    return "SiteCollectionUrl|SiteUrl|Name|ColumnReferences|Description|DescriptionResource|DisplayFormTemplateName|DisplayFormUrl|DocumentTemplate|DocumentTemplateUrl|EditFormTemplateName|EditFormUrl|EventReceivers|FeatureId|FieldLinksCount|Hidden|Id|JSLink|MobileDisplayFormUrl|MobileEditFormUrl|MobileNewFormUrl|NameResource|NewDocumentControl|NewFormTemplateName|NewFormUrl|Parent|ParentWeb|ReadOnly|RequireClientRenderingOnNew|ResourceFolder|Scope|Sealed|Version|WorkflowAssociationsCount";
                case "Sub sites that are available and their properties":
                    // [Exists] and [Language] keep their square brackets inside the string, so
                    // splitting on '|' returns those two names bracketed.
                    return "SiteCollectionUrl|SiteUrl|Title|Name|ID|Alerts|AllowAutomaticASPXPageIndexing|AllowDesignerForCurrentUser|AllowMasterPageEditingForCurrentUser|AllowRevertFromTemplateForCurrentUser|AllowRssFeeds|AllowUnsafeUpdates|AllRolesForCurrentUser|AllUsers|AllWebTemplatesAllowed|AlternateCssUrl|AlternateHeader|AnonymousPermMask64|AnonymousState|AppDatabaseName|AppDatabaseServerReferenceId|AppInstanceId|ASPXPageIndexed|ASPXPageIndexMode|AssociatedGroups|AssociatedMemberGroup|AssociatedOwnerGroup|AssociatedVisitorGroup|Audit|Author|AvailableFields|CacheAllSchema|ClientFormWebDataCount|ClientTag|Configuration|Created|CurrencyLocaleID|CurrentChangeToken|CurrentUser|CustomJavaScriptFileUrl|CustomMasterUrl|CustomUploadPage|DescriptionResource|DocTemplates|DocumentLibraryCalloutOfficeWebAppPreviewersDisabled|AllUsers|AllWebTemplatesAllowed|AlternateCssUrl|AlternateHeader|AnonymousPermMask64|AnonymousState|AppDatabaseName|AppDatabaseServerReferenceId|AppInstanceId|ASPXPageIndexed|ASPXPageIndexMode|AssociatedGroups|EffectivePresenceEnabled|EnableMinimalDownload|EventReceivers|ExcludeFromOfflineClient|ExecuteUrl|[Exists]|FeatureDefinitions|FieldTypeDefinitionCollection|FileDialogPostProcessorId|Files|FirstUniqueAncestorWeb|FirstUniqueRoleDefinitionWeb|Folders|HasUniqueRoleAssignments|HasUniqueRoleDefinitions|HideSiteContentsLink|IncludeSupportingFolders|IndexedPropertyKeys|IsADAccountCreationMode|IsADEmailEnabled|IsAppWeb|IsMultilingual|IsRootWeb|[Language]|LastItemModifiedDate|Lists|ListTemplates|Locale|MasterPageReferenceEnabled|MasterUrl|Modules|NoCrawl|NonHostHeaderUrl|OverwriteTranslationsOnChange|ParentWebId|ParserEnabled|PortalMember|PortalName|PortalSubscriptionUrl|PortalUrl|PresenceEnabled|Provisioned|QuickLaunchEnabled|ItemsInRecycleBin|RecycleBinEnabled|RegionalSettingsCalendarType|RegionalSettingsDateFormat|RegionalSettingsInstalledLanguages|RequestAccessEmail|RequestAccessEnabled|RequireDynamicCanary|RootFolder|SaveSiteAsTemplateEnabled|ServerRelativeUrl|ShowUrlStructureForCurrentUser|Site|SiteAdministrators|SiteClientTag|SiteLogoDescription|SiteLogoUrl|SiteUserInfoList|SyndicationEnabled|ThemedCssFolderUrl|TreeViewEnabled|UICulture|UIVersion|Url|UserCustomActions|UserIsSiteAdmin|UserIsWebAdmin|UserResources|Users|ViewStyles|Webs|WebTemplate|WebTemplateId|WorkflowAssociations|Workflows|WorkflowTemplates";
                case "Lists that are available in the current site and sub sites":
                    return "SiteCollectionUrl|SiteUrl|Title|ID|AlertTemplate|AllowContentTypes|AllowDeletion|AllowEveryoneViewItems|AllowMultiResponses|AllowRssFeeds|AllRolesForCurrentUser|Author|BaseType|CanReceiveEmail|ContentTypesEnabled|DefaultDisplayFormUrl|DefaultEditFormUrl|DefaultItemOpenUseListSetting|DefaultItemOpenUseListSetting|DefaultNewFormUrl|DefaultViewUrl|Direction|DisableGridEditing|DraftVersionVisibility|EmailAlias|EmailNotificationEnabled|EnableAttachments|ListDeployedWithDependentList|EnableMinorVersions|EnableFolderCreation|ContentApprovalEnabled|EnablePeopleSelector|EnableResourceSelector|EnableSchemaCaching|RSSSyndicationEnabled|EnableThrottling|VersioningEnabled|EnforceDataValidation|EntityTypeName|ExcludeFromTemplate|FetchPropertyBagForListView|FoldersCount|ForceCheckout|ForceDefaultContentType|FormsCount|HasExternalDataSource|HasUniqueRoleAssignments|Hidden|ImageUrl|IsInformationRightsManagementEnabled|IsInformationRightsManagementExpired|IsInformationRightsManagementRejectionEnabled|IsApplicationList|IsSiteAssetsLibrary|IsThrottled|ItemCount|LastItemDeletedDate|LastItemModifiedDate|ListItemEntityTypeFullName|MajorVersionLimit|MajorWithMinorVersionsLimit|MobileDefaultDisplayFormUrl|MobileDefaultEditFormUrl|MobileDefaultNewFormUrl|MobileDefaultView|MobileDefaultViewUrl|IsListInWokspaceSiteContainsMultipleInstance|NavigateForFormsPages|NeedUpdateSiteClientTag|NoCrawl|IsAppearsInQuickLaunch|IsReorderItemsEnabled|ParentWeb|ParentWebID|ParentWebUrl|ReadOnlyUI|ReadSecuritySettings|RequestAccessEnabled|IsRestrictedToAccessTemplate|IsRestrictUserUpdates|RootFolder|RootWebOnly|IsServerTemplateFolderCreationEnabled|ShowUser|SmsAlertTemplate|TitleResource|UseFormsForDisplay|ValidationFormula|ValidationMessage|Version|WriteSecuritySettings";
                case "Site templates that are residing in the site":
                    // The names follow the WebTemplate properties filled by ParseWebTemplates,
                    // keeping the FileterCategory spelling, and add site URLs, Description and
                    // IsUnique, which that parser does not assign.
                    return "SiteCollectionUrl|SiteUrl|Title|Name|AllowGlobalFeaturesAssociation|CompatibilityLevel|Description|DisplayCategory|FileterCategory|ImageUrl|ID|IsCustomTemplate|IsFarmWideTemplate|IsHidden|IsRootWebonly|IssubwebOnly|IsUnique|LCID|SupportsMultipleUI|UserLicensingId|VisibilityFeatureDependencyId";
                case "Site / custom columns that are used in each list / library":
                    return "SiteCollectionUrl|SiteUrl|Title|Name|Hidden|Id|StaticName|AllowDeletion|CalloutMenu|CalloutMenuAllowed|CanBeDeleted|DisplayedInEditForm|IsHiddenThroughUserInterface|InternalName|IsDefaultListField|DefaultValue|Description|DirectionOfReadingOrder|DisplaySize|EnforceUniqueValues|EntityPropertyName|FieldTypeDefinition|FieldValueType|IsFilterable|FilterableNoRecurrence|IsDerivedFromBaseType|IsIndexable|IsIndexed|ListItemMenu|FieldCrawlBySearchEngine|ParentList|IsReadOnlyField|IsReorderable|IsFieldRequiredValue|Scope|Sortable|Type|Version";
                case "Content types used in each list / library":
                    return "SiteCollectionUrl|SiteUrl|Name|ColumnReferences|Description|DescriptionResource|DisplayFormTemplateName|DisplayFormUrl|DocumentTemplate|DocumentTemplateUrl|EditFormTemplateName|EditFormUrl|EventReceivers|FeatureId|FieldLinksCount|Hidden|Id|JSLink|MobileDisplayFormUrl|MobileEditFormUrl|MobileNewFormUrl|NameResource|NewDocumentControl|NewFormTemplateName|NewFormUrl|Parent|ParentWeb|ReadOnly|RequireClientRenderingOnNew|ResourceFolder|Scope|Sealed|Version|WorkflowAssociationsCount";
                case "List templates that are residing in the site":
                    // Matches the properties ParseAllListTemplates assigns to each
                    // AllListTemplate, except SiteCollectionID and JobId, which are left out here.
                    return "SiteCollectionUrl|SiteUrl|Name|AllowFolderCreation|BaseType|CategoryType|DocumentTemplate|EditPage|FeatureID|Hidden|ImageUrl|InternalName|IsCustomTemplate|NewPage|OnQuickLaunch|Type|Unique";
                case "Permission level that are configured and their membership":
                    return "SiteCollectionUrl|SiteUrl|ParentWeb|GroupAccountType|GroupName|GroupOwner|GroupMember|GroupID|GroupDescription|User|UserAccountType|UserName|UserLoginName|UserMember|UserID|Name|BasePermissions|Type|Hidden|Id|Order|Xml|Description";
                // Unmatched or null labels come here and get an empty string, never null.
                default:
                    return "";
            }

        }

        /// <summary>
        /// Get corresponding tablename for the given report category.
        /// </summary>
        /// <param name="reportCategory"></param>
        /// <param name="reportName"></param>
        /// <returns></returns>
        public String GetTableName(String reportCategory, String reportName)
        {
            try
            {
                // Uses the same labels as GetFields. For example, 'Site templates that are
                // residing in the site' yields BuiltInSiteTemplate, and GetFields lists that
                // table's columns for the same label.
                switch (reportCategory)
                {
                    // Site columns and list columns share one field list but go to different
                    // tables, BuiltInSiteColumn here and BuiltinListColumn below.
                    case "Site Columns that are available in each site collection":
                        return "BuiltInSiteColumn";
                    case "Contents Types that are available":
                        return "BuiltInSiteContentType";
                    case "Sub sites that are available and their properties":
                        return "BuiltInSubSite";
                    case "Lists that are available in the current site and sub sites":
                        return "BuiltInListInSiteCollection";
                    case "Site templates that are residing in the site":
                        return "BuiltInSiteTemplate";
                    case "Site / custom columns that are used in each list / library":
                        return "BuiltinListColumn";
                    case "Content types used in each list / library":
                        return "BuiltInListContentType";
                    case "List templates that are residing in the site":
                        return "BuiltInSiteListTemplate";
                    case "Permission level that are configured and their membership":
                        return "BuiltInSitePermission";
                    // Any other category, including null, gets an empty table name.
                    default:
                        return "";
                }

            }
            catch (Exception)
            {
                // Only the class and method names are logged; no exception text is recorded.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TableOperation", "GetTableName");
            }
            // Reached only after the catch, and it gives the same empty result as an unmatched
            // category.
            return "";
        }
    }
}
