using System;
using System.Collections.Generic;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.Windows.Application.Logging;
using System.ComponentModel;
namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    /// <summary>
    ///Displaying the whole properties of SPList object on the control.
    ///Represents a list, survey, discussion board, or document library.
    /// </summary>
    public class ListViewModel
    {
        /// <summary>
        /// Shared by every instance because it is static. Nothing in this class reads or writes it.
        /// </summary>
        public static List<string> propertyCollection;
        /// <summary>
        /// Representing the list object in view model.
        /// </summary>
        /// <param name="list"></param>
        public ListViewModel(List list)
        {
            // The assignments run in order. If one member throws, the properties assigned before
            // it keep their values and the rest stay null. No error reaches the caller.
            try
            {
                // A null list is not treated as an error. The object is built with every property
                // null and nothing is logged.
                if (list != null)
                {
                    // Each source member is assigned straight to a string property, so it must
                    // already be text. Converting booleans, counts, dates and URLs to readable
                    // text happens on the List model, not here.
                    this.Title = list.Title;
                    this.AlertTemplate = list.AlertTemplate;
                    this.AllowContentTypes = list.AllowContentTypes;
                    this.AllowDeletion = list.AllowDeletion;
                    this.AllowEveryoneViewItems = list.AllowEveryoneViewItems;
                    this.AllowMultiResponses = list.AllowMultiResponses;
                    this.AllowRssFeeds = list.AllowRssFeeds;
                    this.AllRolesForCurrentUser = list.AllRolesForCurrentUser;
                    this.Author = list.Author;
                    this.BaseType = list.BaseType;
                    this.CanReceiveEmail = list.CanReceiveEmail;
                    this.ContentApprovalEnabled = list.ContentApprovalEnabled;
                    this.ContentTypesEnabled = list.ContentTypesEnabled;
                    this.DefaultDisplayFormUrl = list.DefaultDisplayFormUrl;
                    this.DefaultEditFormUrl = list.DefaultEditFormUrl;
                    // This value comes from a method call rather than a property. Any failure
                    // inside it is caught by the handler below like the other reads, and the
                    // remaining assignments are skipped.
                    this.DefaultItemOpenSetting = list.GetDefaultItemOpenSettings();
                    this.DefaultNewFormUrl = list.DefaultNewFormUrl;
                    this.DefaultViewUrl = list.DefaultViewUrl;
                    this.Direction = list.Direction;
                    this.DisableGridEditing = list.DisableGridEditing;
                    this.DraftVersionVisibility = list.DraftVersionVisibility;
                    this.EmailAlias = list.EmailAlias;
                    this.EmailNotificationEnabled = list.EmailNotificationEnabled;
                    this.EnableAttachments = list.EnableAttachments;
                    this.EnableFolderCreation = list.EnableFolderCreation;
                    this.EnableMinorVersions = list.EnableMinorVersions;
                    this.EnablePeopleSelector = list.EnablePeopleSelector;
                    this.EnableResourceSelector = list.EnableResourceSelector;
                    this.EnableSchemaCaching = list.EnableSchemaCaching;
                    this.EnableThrottling = list.EnableThrottling;
                    this.EnforceDataValidation = list.EnforceDataValidation;
                    this.EntityTypeName = list.EntityTypeName;
                    this.ExcludeFromTemplate = list.ExcludeFromTemplate;
                    this.FetchPropertyBagForListView = list.FetchPropertyBagForListView;
                    this.FoldersCount = list.FoldersCount;
                    this.ForceCheckout = list.ForceCheckout;
                    this.ForceDefaultContentType = list.ForceDefaultContentType;
                    this.FormsCount = list.FormsCount;
                    this.HasExternalDataSource = list.HasExternalDataSource;
                    this.HasUniqueRoleAssignments = list.HasUniqueRoleAssignments;
                    this.Hidden = list.Hidden;
                    this.ImageUrl = list.ImageUrl;
                    this.IsAppearsInQuickLaunch = list.IsAppearsInQuickLaunch;
                    this.IsApplicationList = list.IsApplicationList;
                    this.IsInformationRightsManagementEnabled = list.IsInformationRightsManagementEnabled;
                    this.IsInformationRightsManagementExpired = list.IsInformationRightsManagementExpired;
                    this.IsInformationRightsManagementRejectionEnabled = list.IsInformationRightsManagementRejectionEnabled;
                    // The property name keeps the spelling of the List member. Its display caption
                    // repeats the same spelling.
                    this.IsListInWokspaceSiteContainsMultipleInstance = list.IsListInWokspaceSiteContainsMultipleInstance;
                    this.IsReorderItemsEnabled = list.IsReorderItemsEnabled;
                    this.IsRestrictedToAccessTemplate = list.IsRestrictedToAccessTemplate;
                    this.IsRestrictUserUpdates = list.IsRestrictUserUpdates;
                    this.IsServerTemplateFolderCreationEnabled = list.IsServerTemplateFolderCreationEnabled;
                    this.IsSiteAssetsLibrary = list.IsSiteAssetsLibrary;
                    this.IsThrottled = list.IsThrottled; 
                    this.ItemCount = list.ItemCount;
                    this.LastItemDeletedDate = list.LastItemDeletedDate;
                    this.LastItemModifiedDate = list.LastItemModifiedDate;
                    this.ListDeployedWithDependentList = list.ListDeployedWithDependentList;
                    this.ListItemEntityTypeFullName = list.ListItemEntityTypeFullName;
                    this.MajorVersionLimit = list.MajorVersionLimit;
                    this.MajorWithMinorVersionsLimit = list.MajorWithMinorVersionsLimit;
                    this.MobileDefaultDisplayFormUrl = list.MobileDefaultDisplayFormUrl;
                    this.MobileDefaultEditFormUrl = list.MobileDefaultEditFormUrl;
                    this.MobileDefaultNewFormUrl = list.MobileDefaultNewFormUrl;
                    this.MobileDefaultView = list.MobileDefaultView;
                    this.MobileDefaultViewUrl = list.MobileDefaultViewUrl;
                    this.NavigateForFormsPages = list.NavigateForFormsPages;
                    this.NeedUpdateSiteClientTag = list.NeedUpdateSiteClientTag;
                    this.NoCrawl = list.NoCrawl;
                    // Only the text form of the parent site is kept here, not a live site object.
                    this.ParentWeb = list.ParentWeb;
                    this.ParentWebID = list.ParentWebID;
                    this.ParentWebUrl = list.ParentWebUrl;
                    this.ReadOnlyUI = list.ReadOnlyUI;
                    this.ReadSecuritySettings = list.ReadSecuritySettings;
                    this.RequestAccessEnabled = list.RequestAccessEnabled;
                    // Only the text form of the root folder is kept here, not the folder object.
                    this.RootFolder = list.RootFolder; 
                    this.RootWebOnly = list.RootWebOnly;
                    this.RSSSyndicationEnabled = list.RSSSyndicationEnabled;
                    this.ShowUser = list.ShowUser;
                    this.SmsAlertTemplate = list.SmsAlertTemplate;
                    this.TitleResource = list.TitleResource;
                    this.UseFormsForDisplay = list.UseFormsForDisplay;
                    this.ValidationFormula = list.ValidationFormula;
                    this.ValidationMessage = list.ValidationMessage;
                    this.Version = list.Version;
                    this.VersioningEnabled = list.VersioningEnabled;
                    this.WriteSecuritySettings = list.WriteSecuritySettings;
                }
            }
            catch (Exception ex)
            {
                // Both the source and method arguments are "ListViewModel", so log entries from
                // this constructor can only be told apart by the exception.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListViewModel", "ListViewModel", ex);
            }
        }

        /// <summary>
        ///Gets the title pf list.
        /// </summary>
        public string Title
        {
            // This has no DisplayName attribute, so a property grid shows it under its member name
            // "Title".
            get;
            set;
        }

        /// <summary>
        /// Path of an HTML file that defines the Email template to be used for alert notifications.
        /// </summary>
        [DisplayName("Alert template")]
        public string AlertTemplate
        {

            // Values that are booleans at the source arrive here as text. This applies to this
            // property and the others in the class.
            get;
            set;
        }

        /// <summary>
        /// Gets or sets a Boolean value that specifies whether
        ///  the content types feature is enabled for the list.
        /// </summary>
        [DisplayName("Allow content types")]
        public string AllowContentTypes
        {
            get;
            set;
        }


        /// <summary>
        ///  Gets a Boolean value that specifies whether item deletion is
        ///  enabled for the list.
        /// </summary>
        [DisplayName("Allow deletion")]
        public string AllowDeletion
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets a value that specifies whether all users (also known as anonymous users) can view list items.
        /// </summary>
        [DisplayName("Allow everyone to view items")]
        public string AllowEveryoneViewItems
        {
            get;
            set;
        }

        /// <summary>
        /// Gets a Boolean value that specifies whether list item responses are set to be
        /// created to the right of the Responses column or in a new row in the row that a user
        /// has selected for response.
        /// </summary>
        [DisplayName("Allow multi responses")]
        public string AllowMultiResponses
        {
            get;
            set;
        }

        /// <summary>
        /// Gets a Boolean value that specifies whether RSS feeds are enabled for the list.
        /// </summary>
        [DisplayName("Allow Rss Feeds")]
        public string AllowRssFeeds
        {
            get;
            set;
        }

        /// <summary>
        /// Gets permission kind (also known as a role type) that is assigned to the current user.
        /// </summary>

        [DisplayName("All roles for current user")]
        public string AllRolesForCurrentUser
        {
            get;
            set;
        }

        /// <summary>
        /// Gets the user information for the user who last modified the list.
        /// </summary>
        public string Author
        {
            // This has no DisplayName attribute, so a property grid shows the member name as its
            // caption.
            get;
            set;
        }

        /// <summary>
        /// Gets or sets a string that indicates the list template type.
        /// </summary>
        [DisplayName("Base Type")]
        public string BaseType
        {
            get;
            set;
        }

        /// <summary>
        /// Gets a Boolean value that indicates whether the list can receive email.
        /// </summary>
        [DisplayName("Can receive email")]
        public string CanReceiveEmail
        {
            get;
            set;
        }

        /// <summary>
        /// Gets a Boolean value that specifies whether content types are enabled for this list.
        /// </summary>
        [DisplayName("ContentTypes enabled")]
        public string ContentTypesEnabled
        {
            get;
            set;
        }

        /// <summary>
        ///Gets or sets the server-relative URL of the default form that the site uses when
        /// displaying items in this list on a web page.
        /// </summary>
        [DisplayName("Default display form URL")]
        public string DefaultDisplayFormUrl
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the server-relative URL of the default form that the site uses when
        /// editing items in this list on a web page.
        /// </summary>
        [DisplayName("Default edit form URL")]
        public string DefaultEditFormUrl
        {
            get;
            set;
        }

        /// <summary>
        /// The only value here filled by a method call in the constructor. The parentheses in the
        /// caption appear as written in the grid.
        /// </summary>
        [DisplayName("Default Item open(Browser enabled documents setting)")]
        public string DefaultItemOpenSetting
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the server-relative URL of the default form that the site uses when
        /// creating items in this list on a web page.
        /// </summary>
        [DisplayName("Default new form URL")]
        public string DefaultNewFormUrl
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the URL for the default view presented to users.
        /// </summary>
        [DisplayName("Default view URL")]
        public string DefaultViewUrl
        {
            get;
            set;
        }

        /// <summary>
        /// Gets a value that specifies the direction in which the items for a list will be
        /// rendered.
        /// </summary>
        public string Direction
        {
            // This has no DisplayName attribute, so a property grid shows the member name
            // "Direction".
            get;
            set;
        }

        /// <summary>
        /// Gets a Boolean value that specifies whether users can edit items in the list by using
        /// the spreadsheet control on the List View page.
        /// </summary>
        [DisplayName("Disable grid editing")]
        public string DisableGridEditing
        {
            get;
            set;
        }

        /// <summary>
        /// Gets a value that indicates which versions of the list items are visible to which
        /// group of users.
        /// </summary>
        [DisplayName("Draft version visibility")]
        public string DraftVersionVisibility
        {
            get;
            set;
        }

        /// <summary>
        /// Gets a name that is assigned to the email address which incoming email messages
        /// for this list are sent.
        /// </summary>
        [DisplayName("Email alias")]
        public string EmailAlias
        {
            get;
            set;
        }

        /// <summary>
        /// Gets a Boolean value that indicates whether to send an email message to
        /// the affected users when an item in this list changes.
        /// </summary>
        [DisplayName("Email notification enabled")]
        public string EmailNotificationEnabled
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets a Boolean value that indicates whether attachments are enabled for
        /// the list.
        /// </summary>
        [DisplayName("Enable attachments")]
        public string EnableAttachments
        {
            get;
            set;
        }
        /// <summary>
        /// The attribute sits on the line before this property despite the blank line, so it still
        /// applies here.
        /// </summary>
        [DisplayName("List deployed with dependent list")]

        public string ListDeployedWithDependentList
        {
            get;
            set;
        }
        /// <summary>
        /// Gets a Boolean value that indicates if folder creation is enabled from the New menu for the list.
        /// </summary>
        [DisplayName("Enable folder creation")]
        public string EnableFolderCreation
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets a Boolean value that specifies whether minor versions are enabled
        /// for the list.
        /// </summary>
        [DisplayName("Enable minor versions")]
        public string EnableMinorVersions
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets boolean value that specifies whether content approval is enabled for the list.
        /// </summary>
        [DisplayName("Content approval enabled")]
        public string ContentApprovalEnabled
        {
            get;
            set;
        }

        /// <summary>
        /// Gets a Boolean value that specifies whether the site enables the user-selector for
        /// this list.
        /// </summary>
        [DisplayName("Enable people selector")]
        public string EnablePeopleSelector
        {
            get;
            set;
        }

        /// <summary>
        /// Gets a Boolean value that specifies whether the site enables the relate resources
        /// feature for this list.
        /// </summary>
        [DisplayName("Enable resource selector")]
        public string EnableResourceSelector
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets a Boolean value that specifies whether list view caching is enabled
        /// for the list.
        /// </summary>
        [DisplayName("Enable schema caching")]
        public string EnableSchemaCaching
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets a Boolean value that specifies whether RSS is enabled for the list.
        /// </summary>
        [DisplayName("RSS syndication enabled")]
        public string RSSSyndicationEnabled
        {
            get;
            set;
        }


        /// <summary>
        /// Gets a Boolean value that specifies whether throttling is enabled for the list.
        /// </summary>
        [DisplayName("Enable throttling")]
        public string EnableThrottling
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets a Boolean value that specifies whether versioning is enabled for the
        /// list.
        /// </summary>
        [DisplayName("Versioning enabled")]
        public string VersioningEnabled
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets a Boolean value that specifies whether the data validity is verified
        /// before any operation in this list.
        /// </summary>
        [DisplayName("Enforce data validation")]
        public string EnforceDataValidation
        {
            get;
            set;
        }

        /// <summary>
        /// Gets the full qualified name of item type in list item.
        /// </summary>
        [DisplayName("Entity type name")]
        public string EntityTypeName
        {
            get;
            set;
        }

        /// <summary>
        /// Gets a Boolean value that specifies whether to export the list as a list template.
        /// </summary>
        [DisplayName("Exclude from template")]
        public string ExcludeFromTemplate
        {
            get;
            set;
        }

        /// <summary>
        /// Gets a Boolean value that specifies whether to use a property bag when fetching
        /// list view information.
        /// </summary>
        [DisplayName("Fetch property bag for list view")]
        public string FetchPropertyBagForListView
        {
            get;
            set;
        }

        /// <summary>
        /// Gets a value that specifies the number of folders in the list.
        /// </summary>
        [DisplayName("Folders count")]
        public string FoldersCount
        {
            // This is a count held as text. Sorting or comparing it as a string orders "10" before
            // "9".
            get;
            set;
        }

        /// <summary>
        /// Gets or sets a Boolean value that specifies whether items in a document library
        /// must be checked out for editing.
        /// </summary>
        [DisplayName("Force checkout")]
        public string ForceCheckout
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets a Boolean value that specifies whether new folders that are added
        /// to the specified document library use the content type of the parent folder.
        /// </summary>
        [DisplayName("Force default content type")]
        public string ForceDefaultContentType
        {
            get;
            set;
        }

        /// <summary>
        /// Gets a value that specifies the total number of forms on the list.
        /// </summary>
        [DisplayName("Forms count")]
        public string FormsCount
        {
            get;
            set;
        }

        /// <summary>
        /// Gets a Boolean value that indicates whether the list has an external data source.
        /// </summary>
        [DisplayName("Has external datasource")]
        public string HasExternalDataSource
        {
            get;
            set;
        }

        /// <summary>
        /// Gets a Boolean value that specifies whether the list is configured for unique
        /// permissions.
        /// </summary>
        [DisplayName("Has unique role assignments")]
        public string HasUniqueRoleAssignments
        {
            get;
            set;
        }

        /// <summary>
        /// Gets a Boolean value that specifies whether the list is hidden in the user interface
        /// (UI).
        /// </summary>
        public string Hidden
        {
            // This has no DisplayName attribute, so the grid caption is the member name "Hidden".
            get;
            set;
        }

        /// <summary>
        /// Gets a value that specifies the relative URL of the image for the list.
        /// </summary>
        [DisplayName("Image URL")]
        public string ImageUrl
        {
            get;
            set;
        }

        /// <summary>
        /// Gets a Boolean value that indicates whether information rights management (IRM)
        /// is enabled for a list.
        /// </summary>
        [DisplayName("Is information rights management enabled")]
        public string IsInformationRightsManagementEnabled
        {
            get;
            set;
        }

        /// <summary>
        /// Gets a Boolean value that indicates whether to prevent the downloading of all
        /// list items in a document library if the user does not have Open permissions on the
        /// document.
        /// </summary>
        [DisplayName("Is information rights management expired")]
        public string IsInformationRightsManagementExpired
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets a value that indicates whether downloading all list items is allowed
        /// in a document library if the user does not have Open permissions on the document.
        /// </summary>
        [DisplayName("Is information rights management rejection Enabled")]
        public string IsInformationRightsManagementRejectionEnabled
        {
            get;
            set;
        }

        /// <summary>
        /// Gets a Boolean value that specifies whether the list is an application list.
        /// </summary>
        [DisplayName("Is Application list")]
        public string IsApplicationList
        {
            get;
            set;
        }

        /// <summary>
        /// Gets a Boolean value that specifies whether the list is a Site Assets library.
        /// </summary>
        [DisplayName("Is SiteAssets library")]
        public string IsSiteAssetsLibrary
        {
            get;
            set;
        }

        /// <summary>
        /// Gets a Boolean value that specifies whether the number of items in the list has
        /// exceeded its threshold.
        /// </summary>
        [DisplayName("Items upper limit exceeds")]
        public string IsThrottled
        {
            // The caption differs in wording from the member name. Search by the member name in
            // code and by the caption in the UI.
            get;
            set;
        }

        /// <summary>
        /// Gets a value that specifies the number of items in the list.
        /// </summary>
        [DisplayName("Items count")]
        public string ItemCount
        {
            // This is a count held as text, so string comparison does not follow numeric order.
            get;
            set;
        }

        /// <summary>
        /// Gets the date and time that an item was last deleted from this list.
        /// </summary>
        [DisplayName("Last item deleted date")]
        public string LastItemDeletedDate
        {
            // This date is held as text. Its format is whatever the List model produced, so
            // parsing it back depends on that format.
            get;
            set;
        }

        /// <summary>
        /// Gets the date and time that an item was last modified in this list.
        /// </summary>
        [DisplayName("Last item modified date")]
        public string LastItemModifiedDate
        {
            get;
            set;
        }

        /// <summary>
        /// Gets the full qualified name of the item type of list item.
        /// </summary>
        [DisplayName("List item entity type full name")]
        public string ListItemEntityTypeFullName
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets a value that specifies the maximum number of major versions that can
        /// be stored for the list.
        /// </summary>
        [DisplayName("Major version limit")]
        public string MajorVersionLimit
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the maximum number of major and minor (draft) versions that can be
        /// stored for each list item.
        /// </summary>
        [DisplayName("Major with minor versions limit")]
        public string MajorWithMinorVersionsLimit
        {
            get;
            set;
        }

        /// <summary>
        /// Gets the server-relative URL of the default form that the site uses when displaying items in this list.
        /// </summary>
        [DisplayName("Mobile default display form URL")]
        public string MobileDefaultDisplayFormUrl
        {
            get;
            set;
        }

        /// <summary>
        /// Gets the server-relative URL of the default form that the site uses when editing items in this list.
        /// </summary>
        [DisplayName("Mobile default edit form URL")]
        public string MobileDefaultEditFormUrl
        {
            get;
            set;
        }

        /// <summary>
        /// Gets the server-relative URL of the default form that the site uses when creating items in this list.
        /// </summary>
        [DisplayName("Mobile default new form URL")]
        public string MobileDefaultNewFormUrl
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the default mobile view for the list.
        /// </summary>
        [DisplayName("Mobile default view")]
        public string MobileDefaultView
        {
            get;
            set;
        }

        /// <summary>
        /// Gets the URL for the default view of this list, as displayed on a mobile device.
        /// </summary>
        [DisplayName("Mobile default view URL")]
        public string MobileDefaultViewUrl
        {
            get;
            set;
        }

        /// <summary>
        /// The caption keeps the same spelling as the member it shows.
        /// </summary>
        [DisplayName("Is list in wokspace site contains multipleInstance")]
        public string IsListInWokspaceSiteContainsMultipleInstance
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets a Boolean value that indicates whether the list page elements, such
        /// as images, in browser-enabled files are rendered when a user opens a browser-enabled
        /// file in the list.
        /// </summary>
        [DisplayName("Navigate for forms pages")]
        public string NavigateForFormsPages
        {
            get;
            set;
        }

        [DisplayName("Need update site client tag")]
        public string NeedUpdateSiteClientTag
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets whether this list appears in search results.
        /// </summary>
        [DisplayName("No crawl")]
        public string NoCrawl
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets whether the list appears in the quick launch menu.
        /// </summary>
        [DisplayName("Is Appears in quick launch")]
        public string IsAppearsInQuickLaunch
        {
            get;
            set;
        }
        /// <summary>
        /// Gets a Boolean value that indicates whether reordering of list items is enabled.
        /// </summary>
        [DisplayName("Is reorder items enabled")]
        public string IsReorderItemsEnabled
        {

            get;
            set;
        }

        /// <summary>
        /// Gets the site of the list.
        /// </summary>
        [DisplayName("Parent web")]
        public string ParentWeb
        {
            get;
            set;
        }

        /// <summary>
        /// Gets the ID of the site of the list.
        /// </summary>
        [DisplayName("Parent web ID")]
        public string ParentWebID
        {
            get;
            set;
        }

        /// <summary>
        /// Gets the URL of the site of the list.
        /// </summary>
        [DisplayName("Parent web URL")]
        public string ParentWebUrl
        {
            get;
            set;
        }

        /// <summary>
        /// Gets a Boolean value that specifies whether the user interface (UI) of all items in
        /// this list, including the toolbar and editing controls, is read-only.
        /// </summary>
        [DisplayName("ReadOnly UI")]
        public string ReadOnlyUI
        {
            get;
            set;
        }

        /// <summary>
        /// Gets the read security settings for this list.
        /// </summary>
        [DisplayName("Read security settings")]
        public string ReadSecuritySettings
        {
            get;
            set;
        }

        /// <summary>
        /// Gets a Boolean value that specifies whether requesting access is enabled for the
        /// list.
        /// </summary>
        [DisplayName("Request access enabled")]
        public string RequestAccessEnabled
        {

            get;
            set;
        }
        /// <summary>
        /// Gets a Boolean value that indicates whether users can create new lists based on
        /// this list.
        /// </summary>
        [DisplayName("Is restricted to access template")]
        public string IsRestrictedToAccessTemplate
        {
            get;
            set;
        }

        /// <summary>
        /// Gets a Boolean value that indicates whether user updates are restricted if the
        /// user does not have full control permissions on the list.
        /// </summary>
        [DisplayName("Is restrict user updates")]
        public string IsRestrictUserUpdates
        {
            get;
            set;
        }

        /// <summary>
        /// Gets the root folder of this list.
        /// </summary>
        [DisplayName("Root folder")]
        public string RootFolder
        {
            get;
            set;
        }

        /// <summary>
        /// Gets a value that specifies whether the list can be instantiated only in the root
        /// Web site and not in subsites.
        /// </summary>
        [DisplayName("Root web only")]
        public string RootWebOnly
        {
            get;
            set;
        }

        /// <summary>
        /// Gets a Boolean value that indicates whether folder creation on the server for list
        /// documents is enabled.
        /// </summary>
        [DisplayName("Is server template folder creation enabled")]
        public string IsServerTemplateFolderCreationEnabled
        {
            get;
            set;
        }

        /// <summary>
        /// Gets a value that specifies the user who can view the list. Default is Everyone.
        /// </summary>
        public string ShowUser
        {
            // This has no DisplayName attribute, so the grid shows the member name "ShowUser".
            get;
            set;
        }

        /// <summary>
        /// Gets a value that specifies the URL of an HTML file that defines the SMS 
        /// template to be used for SMS alert notifications.
        /// </summary>
        [DisplayName("Sms alert template")]
        public string SmsAlertTemplate
        {
            get;
            set;
        }


        /// <summary>
        /// Gets a value that specifies the resource identifier of the localized name of the list.
        /// </summary>
        [DisplayName("Title resource")]
        public string TitleResource
        {
            get;
            set;
        }

        /// <summary>
        /// Gets a Boolean value that specifies whether forms are to be used to display items
        /// in the list. 
        /// </summary>
        [DisplayName("Use forms for display")]
        public string UseFormsForDisplay
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets a formula that is used for validation constraints.
        /// </summary>
        [DisplayName("Validation formula")]
        public string ValidationFormula
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets a message that is displayed to the user when the validation formula
        /// for the field results in a validation failure.
        /// </summary>
        [DisplayName("Validation message")]
        public string ValidationMessage
        {
            get;
            set;
        }

        /// <summary>
        /// Gets the version identifier for this list.
        /// </summary>
        public string Version
        {
            // This has no DisplayName attribute, so the grid caption is "Version".
            get;
            set;
        }

        /// <summary>
        /// This is the only property in the class with a caption but no summary. Its caption
        /// matches the pattern of "Read security settings".
        /// </summary>
        [DisplayName("Write security settings")]
        public string WriteSecuritySettings
        {
            get;
            set;
        }
    }
}
