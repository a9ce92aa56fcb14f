namespace Pelvera.SPInsight.Core
{
    using System;
    using System.Collections.Generic;
    using System.Data.SqlClient;
    using System.Xml.XPath;
    using Common;
    using Pelvera.SPInsight.Core.Communication;
    using Pelvera.SPInsight.Core.Exporting;
    using Pelvera.SPInsight.Core.Models;
    using Pelvera.SPInsight.Core.Models.DataModels;

    /// <summary>
    /// Event raised when a report starts.
    /// </summary>
    public delegate void ReportStartEventHandler(object sender, ReportStartEventArgs e);

    /// <summary>
    /// Defines the SharePoint tree node values
    /// </summary>
    public enum SPTreeNodeType
    {
        /// <summary>
        /// Main Label for Farm and all Settings.
        /// </summary>
        Farm,

        /// <summary>
        /// Label group which tells about all the feature definitions.
        /// </summary>
        FeatureDefinition,

        /// <summary>
        /// Individual label which tells about that particular server.
        /// </summary>
        Server,

        /// <summary>
        /// Label group which tells about all the service instances. 
        /// </summary>
        Service,

        /// <summary>
        /// Label group which tells about all the farm wide solutions.
        /// </summary>
        FarmSolution,

        /// <summary>
        /// Main label for the entire Web application and all its settings.
        /// </summary>
        WebApplication,

        /// <summary>
        /// Label group which tells about all the content databases which are attached to the web application.
        /// </summary>
        ContentDatabase,

        /// <summary>
        /// Label group which tells about all the web application features.
        /// </summary>
        WebApplicationFeature,

        /// <summary>
        /// Label group which tells about all the site collection web templates.
        /// </summary>
        SiteCollectionWebTemplate,

        /// <summary>
        /// Main label for the entire Site collection and all its settings.
        /// </summary>
        SiteCollection,
        
        /// <summary>
        /// Main label for the entire Web site and all its settings.
        /// </summary>
        Site,

        /// <summary>
        /// Main label for the entire Web subsite and all its settings.
        /// </summary>
        SubSite,

        /// <summary>
        /// Label group which tells about all the site features.
        /// </summary>
        SiteFeature,

        /// <summary>
        /// Label group which tells about all the site columns.
        /// </summary>
        SiteColumn,
        
        /// <summary>
        /// Label group which tells about all the SharePointGroups.
        /// </summary>
        Group,
        
        /// <summary>
        /// Label group which tells about all the site content types.
        /// </summary>
        SiteContentType,

        /// <summary>
        /// Main label for the entire Web List and all its settings
        /// </summary>
        List,

        /// <summary>
        /// List templates configured in Site collection
        /// </summary>
        SiteCollectionListTemplate,

        /// <summary>
        /// Label group which tells about the content types allowed in the list.
        /// </summary>
        ListContentType,

        /// <summary>
        /// List Columns configured in the List
        /// </summary>
        ListColumn,

        /// <summary>
        /// label group which tells about workflows and event recievers.
        /// </summary>
        EventReciever,

        /// <summary>
        /// EditForm, AddForm and DispForm configured in the list.
        /// </summary>
        ListForm,

        /// <summary>
        /// List UserCustomActions taken through PowerShell
        /// </summary>
        UserCustomAction,

        /// <summary>
        /// Associated Workflows to the list taken using C# .Net Framework Classes
        /// </summary>
        WorkflowAssociation,

        /// <summary>
        /// List Views configured in the List.
        /// </summary>
        ListView,

        /// <summary>
        /// label group which tells about all the installed solutions in the site collection.
        /// </summary>
        SiteCollectionSolution,

        /// <summary>
        /// Web Part
        /// </summary>
        WebPart,

        /// <summary>
        /// Site Column in each site collection.
        /// </summary>
        SiteColumnsInEachSiteCollection,

        /// <summary>
        /// all the Web Parts in the List Page which are attached in the whole site.
        /// </summary>
        WebPartsInAllSite,

        /// <summary>
        /// Columns In all sites.
        /// </summary>
        ListColumnsInAllSite,

        /// <summary>
        /// Defines the list templates in the entire site.
        /// </summary>
        ListTemplates,

        /// <summary>
        /// Defines all the site templates in the entire site.
        /// </summary>
        SiteTemplates,

        /// <summary>
        /// Defines the entire lists which are there in the entire site.
        /// </summary>
        AllLists,

        /// <summary>
        /// Defines the all sites available in the web application.
        /// </summary>
        AllSites,

        /// <summary>
        /// Defines all the SharePoint groups of all sites.
        /// </summary>
        SitePermissions,

        /// <summary>
        /// defines all the workflow waqs configured in the site.
        /// </summary>
        WorkflowsConfigured,

        /// <summary>
        /// defines all the web part pages used in the site.
        /// </summary>
        SitePages,

        /// <summary>
        /// Defines the content types in the entire site.
        /// </summary>
        SiteContentTypeReport,

        /// <summary>
        /// Defines list permissons.
        /// </summary>
        ListPermission,

        /// <summary>
        /// Defines list content with metadata.
        /// </summary>
        ListContentWithMetaData,

        /// <summary>
        /// Defines the Fields.
        /// </summary>
        Fields,

        /// <summary>
        /// Defines the User.
        /// </summary>
        User,

        /// <summary>
        /// Defines the Member.
        /// </summary>
        Member,

        /// <summary>
        /// Defines the List WebPart
        /// </summary>
        ListWebPart,

        /// <summary>
        /// Defines the Site Permission Level.
        /// </summary>
        SitePermissionLevel,
        // Members the callers in 001, 004 and 010 use.
        Assoc,
        Columns,
        CompareSite,
        CompareSiteCollection,
        CompareSiteWebParts,
        ContentDatabases,
        ContentMetaData,
        ContentType,
        Content_Database,
        CustomAction,
        Databases,
        EventReceiver,
        EventRecievers,
        FarmSoltuions,
        FarmSolutions,
        Farm_Credentials,
        Feature,
        FeatureDefinitions,
        Features,
        Field,
        Forms,
        Groups,
        LISTPERMISSION,
        Library,
        ListAndLibrarie,
        ListColumns,
        ListContentMetaData,
        ListContentTypes,
        ListContents,
        ListEventReceivers,
        ListEventRecever,
        ListEventReciever,
        ListEventRecivers,
        ListForms,
        ListItem,
        ListItems,
        ListOrLibrary,
        ListPermissions,
        ListReceivers,
        ListUserCustomAction,
        ListUserCustomActions,
        ListUserCustomerActions,
        ListViews,
        ListWebParts,
        ListWorkflow,
        ListWorkflowAssociation,
        ListWorkflowAssociations,
        List_Column,
        Lists,
        ListsAndLibraries,
        LstPermission,
        None,
        OneView,
        ParentSite,
        PermissionLevel,
        PermissionLevels,
        PostTable,
        PreTable,
        PresentationWebTemplateContentTypes,
        Profile,
        Root,
        SPField,
        SPTreeNodeType_ListContentMetadata,
        ServerRelativeUrl,
        Servers,
        Services,
        SharePointList,
        SharePointWorkFlow,
        SiteCollectionColumns,
        SiteCollectionContentTypes,
        SiteCollectionFeatures,
        SiteCollectionGroups,
        SiteCollectionListTemplates,
        SiteCollectionPermission,
        SiteCollectionPermissionLevel,
        SiteCollectionTemplates,
        SiteCollectionUsers,
        SiteCollectionWebPart,
        SiteCollections,
        SiteColumns,
        SiteContent,
        SiteContentTypes,
        SiteFeatures,
        SiteGroup,
        SiteGroups,
        SiteLink,
        SiteListNode,
        SitePage,
        SitePermission,
        SitePermissionLevels,
        SiteSolutions,
        SiteUsers,
        SiteWebPartsDetails,
        SiteWorkflow,
        Site_Administration,
        Site_Application_Configuration,
        Site_Application_ControlTemplate,
        Site_Application_Feature,
        Site_Application_MasterPage,
        Site_Application_PageLayouts,
        Site_Application_Patch,
        Site_Application_Property,
        Site_Application_Setting,
        Site_Application_Software,
        Site_Application_Solution,
        Site_Application_Theme,
        Site_Application_WebPart,
        Site_Captures,
        Site_Collection,
        Site_Collections,
        Site_Contents,
        Site_Feature,
        Site_Solution,
        Site_User_Information,
        Sitecollection,
        Sites,
        Solutions,
        TargetSiteListWithMetadata,
        Taxonomy,
        USERITEMDETAIL,
        UserCustomActions,
        Usercustomaction,
        View,
        Views,
        Web,
        WebAppFeature,
        WebAppFeatures,
        WebApplications,
        WebParts,
        WebSite,
        WebTemplate,
        Web_SiteColumns,
        Webs,
        WorkFlowAssociations,
        Workflow,
        WorkflowAssocaitions
    }

    /// <summary>
    /// Represents the SharePoint version
    /// </summary>
    public enum SPVersionFamily
    {
        /// <summary>
        /// Version of SharePoint is SP2010
        /// </summary>
        SharePoint2010 = 10,

        /// <summary>
        /// Version of SharePoint is SP2013
        /// </summary>
        SharePoint2013 = 15,
    }
}
