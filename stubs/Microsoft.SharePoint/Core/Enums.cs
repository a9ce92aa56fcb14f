// Stand-in for SharePoint's server object model (Microsoft.SharePoint): enumerations, with the
// numbers SharePoint stores, since callers compare CInt(...) values against stored numbers.
using System;

namespace Microsoft.SharePoint
{
    public enum SPListTemplateType
    {
        InvalidType = -1, NoListTemplate = 0, GenericList = 100, DocumentLibrary = 101, Survey = 102, Links = 103,
        Announcements = 104, Contacts = 105, Events = 106, Tasks = 107, DiscussionBoard = 108, PictureLibrary = 109,
        DataSources = 110, WebTemplateCatalog = 111, UserInformation = 112, WebPartCatalog = 113, ListTemplateCatalog = 114,
        XMLForm = 115, MasterPageCatalog = 116, NoCodeWorkflows = 117, WorkflowProcess = 118, WebPageLibrary = 119,
        CustomGrid = 120, SolutionCatalog = 121, NoCodePublic = 122, ThemeCatalog = 123, DesignCatalog = 124,
        AppDataCatalog = 125, DataConnectionLibrary = 130, WorkflowHistory = 140, GanttTasks = 150, HelpLibrary = 151,
        AccessRequest = 160, TasksWithTimelineAndHierarchy = 171, MaintenanceLogs = 175, Meetings = 200, Agenda = 201,
        MeetingUser = 202, Decision = 204, MeetingObjective = 207, TextBox = 210, ThingsToBring = 211, HomePageLibrary = 212,
        Posts = 301, Comments = 302, Categories = 303, Facility = 402, Whereabouts = 403, CallTrack = 404, Circulation = 405,
        Timecard = 420, Holidays = 421, IMEDic = 499, ExternalList = 600, MySiteDocumentLibrary = 700, IssueTracking = 1100,
        AdminTasks = 1200, HealthRules = 1220, HealthReports = 1221, DeveloperSiteDraftApps = 1230
    }

    public enum SPFieldType
    {
        Invalid = 0, Integer = 1, Text = 2, Note = 3, DateTime = 4, Counter = 5, Choice = 6, Lookup = 7, Boolean = 8,
        Number = 9, Currency = 10, URL = 11, Computed = 12, Threading = 13, Guid = 14, MultiChoice = 15, GridChoice = 16,
        Calculated = 17, File = 18, Attachments = 19, User = 20, Recurrence = 21, CrossProjectLink = 22, ModStat = 23,
        Error = 24, ContentTypeId = 25, PageSeparator = 26, ThreadIndex = 27, WorkflowStatus = 28, AllDayEvent = 29,
        WorkflowEventType = 30, Geolocation = 31, OutcomeChoice = 32, MaxItems = 33
    }

    public enum SPBaseType { UnspecifiedBaseType = -1, GenericList = 0, DocumentLibrary = 1, Unused = 2, DiscussionBoard = 3, Survey = 4, Issue = 5 }
    public enum SPFileSystemObjectType { Invalid = -1, File = 0, Folder = 1, Web = 2 }
    public enum SPFileLevel : byte { Published = 1, Draft = 2, Checkout = 255 }
    public enum SPViewScope { Default = 0, Recursive = 1, RecursiveAll = 2, FilesOnly = 3 }
    public enum SPAlertType { Item = 0, List = 1, Custom = 2 }
    public enum SPAlertFrequency { Immediate = 0, Daily = 1, Weekly = 2 }
    public enum SPEventType { Add = 1, Modify = 2, Delete = 4, Discussion = 4080, All = -1 }
    public enum SPUserCustomActionScope { Unknown = 0, Site = 2, Web = 3, List = 4 }
    public enum SPUserCustomActionRegistrationType { None = 0, List = 1, ContentType = 2, ProgId = 3, FileType = 4 }
    public enum SPRecycleBinItemState { InvalidSelection = 0, FirstStageRecycleBin = 1, SecondStageRecycleBin = 2 }
    public enum SPRecycleBinItemType { Invalid = 0, File = 1, FileVersion = 2, ListItem = 3, List = 4, Folder = 5, FolderWithLists = 6, Attachment = 7, ListItemVersion = 8, CascadeParent = 9, Web = 10 }
    public enum SPFeatureScope { ScopeInvalid = 0, Farm = 1, WebApplication = 2, Site = 3, Web = 4 }
    public enum SPEventReceiverSynchronization { Default = 0, Synchronous = 1, Asynchronous = 2 }
    public enum SPEventHostType { Site = 0, Web = 1, List = 2, ListItem = 3, ContentType = 4, Workflow = 5, Feature = 6 }
    public enum SPCalendarType { None = 0, Gregorian = 1, Japan = 3, Taiwan = 4, Korea = 5, Hijri = 6, Thai = 7, Hebrew = 8 }

    public enum SPEventReceiverType
    {
        InvalidReceiver = -1,
        ItemAdding = 1, ItemUpdating = 2, ItemDeleting = 3, ItemCheckingIn = 4, ItemCheckingOut = 5, ItemUncheckingOut = 6,
        ItemAttachmentAdding = 7, ItemAttachmentDeleting = 8, ItemFileMoving = 9, ItemVersionDeleting = 11,
        FieldAdding = 101, FieldUpdating = 102, FieldDeleting = 103, ListAdding = 104, ListDeleting = 105,
        SiteDeleting = 201, WebDeleting = 202, WebMoving = 203, WebAdding = 204,
        GroupAdding = 301, GroupUpdating = 302, GroupDeleting = 303,
        WorkflowStarting = 501,
        ItemAdded = 10001, ItemUpdated = 10002, ItemDeleted = 10003, ItemCheckedIn = 10004, ItemCheckedOut = 10005,
        ItemUncheckedOut = 10006, ItemAttachmentAdded = 10007, ItemAttachmentDeleted = 10008, ItemFileMoved = 10009,
        ItemFileConverted = 10010, ItemVersionDeleted = 10011,
        FieldAdded = 10101, FieldUpdated = 10102, FieldDeleted = 10103, ListAdded = 10104, ListDeleted = 10105,
        SiteDeleted = 10201, WebDeleted = 10202, WebMoved = 10203, WebProvisioned = 10204,
        GroupAdded = 10301, GroupUpdated = 10302, GroupDeleted = 10303,
        WorkflowStarted = 10501, WorkflowPostponed = 10502, WorkflowCompleted = 10503,
        EmailReceived = 20000, ContextEvent = 32766
    }

    public enum PAGETYPE
    {
        PAGE_INVALID = -1, PAGE_DEFAULTVIEW = 0, PAGE_NORMALVIEW = 1, PAGE_DIALOGVIEW = 2, PAGE_VIEW = 3,
        PAGE_DISPLAYFORM = 4, PAGE_DISPLAYFORMDIALOG = 5, PAGE_EDITFORM = 6, PAGE_EDITFORMDIALOG = 7,
        PAGE_NEWFORM = 8, PAGE_NEWFORMDIALOG = 9, PAGE_SOLUTIONFORM = 10, PAGE_MAXITEMS = 11
    }

    public enum SPChangeType
    {
        Add = 1, Update = 2, Delete = 3, Rename = 4, MoveAway = 5, MoveInto = 6, Restore = 7, RoleAdd = 8,
        RoleDelete = 9, RoleUpdate = 10, AssignmentAdd = 11, AssignmentDelete = 12, MemberAdd = 13, MemberDelete = 14,
        SystemUpdate = 15, Navigation = 16, ScopeAdd = 17, ScopeDelete = 18, ListContentTypeAdd = 19,
        ListContentTypeDelete = 20, Dirty = 21, Activity = 22
    }

    [Flags]
    public enum SPAuditMaskType
    {
        None = 0, CheckOut = 1, CheckIn = 2, View = 4, Delete = 8, Update = 16, ProfileChange = 32, ChildDelete = 64,
        SchemaChange = 128, SecurityChange = 256, Undelete = 512, Workflow = 1024, Copy = 2048, Move = 4096,
        Search = 8192, All = -1
    }

    public enum SPAuditEventType
    {
        CheckOut = 1, CheckIn = 2, View = 3, Delete = 4, Update = 5, ProfileChange = 6, ChildDelete = 7, SchemaChange = 8,
        SecGroupCreate = 9, SecGroupDelete = 10, SecGroupMemberAdd = 11, SecGroupMemberDel = 12, SecRoleDefCreate = 13,
        SecRoleDefDelete = 14, SecRoleDefModify = 15, SecRoleDefBreakInherit = 16, SecRoleBindUpdate = 17,
        SecRoleBindInherit = 18, SecRoleBindBreakInherit = 19, EventsDeleted = 20, Workflow = 21, Copy = 22, Move = 23,
        AuditMaskChange = 24, Search = 25, ChildMove = 26, FileFragmentWrite = 27, SecGroupMemberAddRequest = 28,
        SecRoleBindCreate = 29, Undelete = 30, Custom = 100
    }

    public enum SPAuditItemType { Document = 1, ListItem = 2, List = 3, Folder = 4, Web = 5, Site = 6 }
    public enum SPAuditLocationType { URL = 0, ClientLocation = 1, Invalid = 2 }
}

namespace Microsoft.SharePoint.Workflow
{
    public enum SPWorkflowStatus
    {
        NotStarted = 0, FailedOnStart = 1, InProgress = 2, ErrorOccurred = 3, StoppedByUser = 4, Completed = 5,
        FailedOnStartRetrying = 6, ErrorOccurredRetrying = 7, ViewQueryOverflow = 8, Canceled = 15, Approved = 16,
        Rejected = 17, Max = 18
    }

    [Flags]
    public enum SPWorkflowState { None = 0, Locked = 1, Running = 2, Completed = 4, Cancelled = 8, Expiring = 16, Expired = 32, Faulting = 64, Terminated = 128, Suspended = 256, Orphaned = 512, HasNewEvents = 1024, NotStarted = 2048, All = 4095 }
}
