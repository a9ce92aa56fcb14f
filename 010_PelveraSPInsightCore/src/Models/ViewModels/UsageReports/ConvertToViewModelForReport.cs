/*
 * Turns usage-report data records into display rows. Each class takes one record from the
 * UsageReports data models in its constructor and copies some or all of its values into
 * auto-properties. The DisplayName attribute on each property gives the header text that a grid or
 * export shows for that column. Every constructor checks for a null record and wraps the copying
 * in a try/catch that discards exceptions, so the object still comes back, with any unset property
 * at its default: null text, zero counts and DateTime.MinValue for non-nullable dates. The classes
 * share no state and need no call order beyond building one view per record. The variants ending
 * in 2007 read the same record types as their siblings but expose fewer columns, so a caller
 * chooses the column set by choosing the class.
 */
using System;
using System.Collections.Generic;
using Pelvera.SPInsight.Core.Models.DataModels.UsageReports;
using Pelvera.SPInsight.Core.Models.ViewModels.UsageReports;

using Pelvera.SPInsight.Core.Models;

using System.ServiceModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.UsageReports
{
    /// <summary>
    /// Display row for one content database. It is the wider of the two views over
    /// ReportContentDatabases: besides the eight columns it shares with
    /// ReportContentDatabasesView2007, it adds Exists_In_Farm and Attached_To_Farm.
    /// </summary>
    public class ReportContentDatabasesView
    {
        /// <summary>
        /// A row with no record yet: every property at its default, as with a null record.
        /// </summary>
        public ReportContentDatabasesView()
        {
        }

        /// <summary>
        /// Copies ten values from the record, one assignment per property, in the order written. If
        /// reading a value throws, the catch discards the exception and the row keeps only what was
        /// copied before it. For example, a failure on Exists_In_Farm would leave Web_Application
        /// through Current_Number_Of_Sites set, while the remaining strings stay null and the
        /// remaining counts stay 0.
        /// </summary>
        public ReportContentDatabasesView(ReportContentDatabases contentData)
        {
            try
            {

                // A null record skips the whole block and gives a blank row instead of an
                // exception, so a caller can map a list that contains null entries without
                // filtering it first.
                if (contentData != null)
                {
                    Web_Application = contentData.Web_Application;
                    Database_Name = contentData.Database_Name;
                    Database_Status = contentData.Database_Status;
                    Database_Server = contentData.Database_Server;
                    Current_Number_Of_Sites = contentData.Current_Number_Of_Sites;
                    Exists_In_Farm = contentData.Exists_In_Farm;
                    Attached_To_Farm = contentData.Attached_To_Farm;
                    Site_Level_Warning = contentData.Site_Level_Warning;
                    Maximum_Number_Of_Sites = contentData.Maximum_Number_Of_Sites;
                    // Copied without change: the header says MB but no unit conversion happens
                    // here, so the record must already hold megabytes.
                    Disk_Size_Required_For_Backup = contentData.Disk_Size_Required_For_Backup;
                }

            }
            catch (Exception ex)
            {
            }
        }

        /// <summary>
        /// DisplayName sets only the header text; the underscored property name stays the binding
        /// key, so renaming one does not change the other.
        /// </summary>
        [System.ComponentModel.DisplayName("Web Application")]
        public string Web_Application
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Database Name")]
        public string Database_Name
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Database Status")]
        public string Database_Status
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Database Server")]
        public string Database_Server
        {
            get;
            set;
        }

        /// <summary>
        /// Held as text rather than bool, so whatever wording the record carries is shown as it is
        /// and is not checked here.
        /// </summary>
        [System.ComponentModel.DisplayName("Exists in Farm")]
        public string Exists_In_Farm
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Attached To Farm")]
        public string Attached_To_Farm
        {
            get;
            set;
        }

        /// <summary>
        /// On a null record this and the other three int columns stay 0, which a reader cannot tell
        /// apart from a real count of zero.
        /// </summary>
        [System.ComponentModel.DisplayName("Current Number of Sites")]
        public int Current_Number_Of_Sites
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Site-Level Warning")]
        public int Site_Level_Warning
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Maximum Number of Sites")]
        public int Maximum_Number_Of_Sites
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Disk Size Required For Backup (in MB)")]
        public int Disk_Size_Required_For_Backup
        {
            get;
            set;
        }

    }

    /// <summary>
    /// Eight-column row over ReportContentDatabases: the same values as ReportContentDatabasesView
    /// without the two farm columns. It has no parameterless constructor, so it can only be built
    /// from a record, though that record may be null.
    /// </summary>
    public class ReportContentDatabasesView2007
    {
        /// <summary>
        /// Reads the same record type as the wider view but never touches the farm values. Showing
        /// them here would mean adding both a property and an assignment.
        /// </summary>
        public ReportContentDatabasesView2007(ReportContentDatabases contentData)
        {
            try
            {

                if (contentData != null)
                {
                    Web_Application = contentData.Web_Application;
                    Database_Name = contentData.Database_Name;
                    Database_Status = contentData.Database_Status;
                    Database_Server = contentData.Database_Server;
                    Current_Number_Of_Sites = contentData.Current_Number_Of_Sites;
                    Site_Level_Warning = contentData.Site_Level_Warning;
                    Maximum_Number_Of_Sites = contentData.Maximum_Number_Of_Sites;
                    Disk_Size_Required_For_Backup = contentData.Disk_Size_Required_For_Backup;
                }

            }
            catch (Exception ex)
            {
            }
        }

        [System.ComponentModel.DisplayName("Web Application")]
        public string Web_Application
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Database Name")]
        public string Database_Name
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Database Status")]
        public string Database_Status
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Database Server")]
        public string Database_Server
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Current Number of Sites")]
        public int Current_Number_Of_Sites
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Site-Level Warning")]
        public int Site_Level_Warning
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Maximum Number of Sites")]
        public int Maximum_Number_Of_Sites
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Disk Size Required For Backup (in MB)")]
        public int Disk_Size_Required_For_Backup
        {
            get;
            set;
        }
    }

    /// <summary>
    /// Display row for one content type: its name and ID, its parent, group and origin, and how
    /// often it is used.
    /// </summary>
    public class ReportContentTypeUtilizationView
    {
        /// <summary>
        /// Copies six values in order. A null record leaves every column empty, and that includes
        /// Usage_Count, because it is nullable.
        /// </summary>
        public ReportContentTypeUtilizationView(ReportContentTypeUtilization contentType)
        {
            try
            {
                if (contentType != null)
                {
                    Content_Type = contentType.Content_Type;
                    Content_Type_ID = contentType.Content_Type_ID;
                    Parent_Name = contentType.Parent_Name;
                    Group_Name = contentType.Group_Name;
                    Created_In = contentType.Created_In;
                    Usage_Count = contentType.Usage_Count;
                }
            }
            catch (Exception ex)
            {
            }
        }

        /// <summary>
        /// The header text is "ContentType" with no space, unlike "Content Type" in
        /// ReportListItemSummaryView; exported headers will differ between the two reports.
        /// </summary>
        [System.ComponentModel.DisplayName("ContentType")]
        public string Content_Type
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("ContentType ID")]
        public string Content_Type_ID
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Parent Name")]
        public string Parent_Name
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Group Name")]
        public string Group_Name
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Created In")]
        public string Created_In
        {
            get;
            set;
        }

        /// <summary>
        /// Nullable, so a missing count shows as blank instead of falling to 0 the way the int
        /// counts in the other views do.
        /// </summary>
        [System.ComponentModel.DisplayName("Usage Count")]
        public int? Usage_Count
        {
            get;
            set;
        }

    }

    /// <summary>
    /// One of the two views here with a public parameterless constructor, so it can be created
    /// empty and filled through its setters as well as from a record.
    /// </summary>
    public class ReportSiteContentDetailsView
    {
        /// <summary>
        /// Blank row: URL, Title and Content_Type_ID are null, both counts are 0 and
        /// List_Items_Share is 0.
        /// </summary>
        public ReportSiteContentDetailsView()
        {

        }
        /// <summary>
        /// Copies six values. The record's Url becomes URL here, so a search for one spelling will
        /// miss the other.
        /// </summary>
        public ReportSiteContentDetailsView(ReportSiteContentDetails contentType)
        {
            try
            {
                if (contentType != null)
                {
                    URL = contentType.Url;
                    Title = contentType.Title;
                    List_Item_Usage_Count = contentType.List_Item_Usage_Count;
                    Total_List_Items_Count = contentType.Total_List_Items_Count;
                    List_Items_Share = contentType.List_Items_Share;
                    Content_Type_ID = contentType.Content_Type_ID;
                }
            }
            catch (Exception ex)
            {
            }
        }

        [System.ComponentModel.DisplayName("URL")]
        public string URL
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Title")]
        public string Title
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("List Item Usage Count")]
        public int List_Item_Usage_Count
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Total List Items Count")]
        public int Total_List_Items_Count
        {
            get;
            set;
        }

        /// <summary>
        /// Stored as float and copied as it is. The constructor does not compute it from
        /// List_Item_Usage_Count and Total_List_Items_Count, so any ratio or percentage comes from
        /// the record.
        /// </summary>
        [System.ComponentModel.DisplayName("List Items Share")]
        public float List_Items_Share
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Content Type ID")]
        public string Content_Type_ID
        {
            get;
            set;
        }

    }

    /// <summary>
    /// Display row for one file type within one list, with how many such files there are and their
    /// combined size.
    /// </summary>
    public class ReportFileTypesView
    {
        /// <summary>
        /// Copies six values. A null record gives null text and zero for both Count and Total_Size.
        /// </summary>
        public ReportFileTypesView(ReportFileTypes fileTyp)
        {
            try
            {
                if (fileTyp != null)
                {
                    List_URL = fileTyp.List_URL;
                    Base_Template = fileTyp.Base_Template;
                    List_Name = fileTyp.List_Name;
                    File_Type = fileTyp.File_Type;
                    Count = fileTyp.Count;
                    Total_Size = fileTyp.Total_Size;
                }
            }
            catch (Exception ex)
            {
            }
        }

        [System.ComponentModel.DisplayName("List Url")]
        public string List_URL
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Base Template")]
        public string Base_Template
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("List Name")]
        public string List_Name
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("File Type")]
        public string File_Type
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Count")]
        public int Count
        {
            get;
            set;
        }

        /// <summary>
        /// Being an int, this column holds whole numbers only. The header says MB, but no
        /// conversion happens here, so the record must already hold whole megabytes.
        /// </summary>
        [System.ComponentModel.DisplayName("Total Size (in MB)")]
        public int Total_Size
        {
            get;
            set;
        }
    }

    /// <summary>
    /// Display row for one user on a web: name, login, group membership and the date of the last
    /// visit.
    /// </summary>
    public class ReportInactiveUsersView
    {
        /// <summary>
        /// Copies six values in order. LastVisitedDate is nullable, so a null date from the record,
        /// or a null record, shows as empty rather than as a year-one date.
        /// </summary>
        public ReportInactiveUsersView(ReportInactiveUsers inactiveuser)
        {
            try
            {
                if (inactiveuser != null)
                {
                    Web_URL = inactiveuser.Web_URL;
                    Web_Title = inactiveuser.Web_Title;
                    UserName = inactiveuser.UserName;
                    Login_Name = inactiveuser.Login_Name;
                    Groups = inactiveuser.Groups;
                    LastVisitedDate = inactiveuser.LastVisitedDate;
                }
            }
            catch (Exception ex)
            {
            }
        }

        [System.ComponentModel.DisplayName("Web Url")]
        public string Web_URL
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Web Title")]
        public string Web_Title
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("User Name")]
        public string UserName
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Login Name")]
        public string Login_Name
        {
            get;
            set;
        }

        /// <summary>
        /// Every group the record lists arrives as one string; the view does not split, join or
        /// count the entries.
        /// </summary>
        [System.ComponentModel.DisplayName("Groups")]
        public string Groups
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Last Visited Date")]
        public DateTime? LastVisitedDate
        {
            get;
            set;
        }
    }

    /// <summary>
    /// Display row that pairs one web's feature values with one account, its type and its
    /// permission levels.
    /// </summary>
    public class ReportInvitedUsersFeatureStatusView
    {
        /// <summary>
        /// Copies eight values. The two Enterprise_ properties keep that prefix in code, but their
        /// headers drop it and show only "Site Collection Features" and "Site Features".
        /// </summary>
        public ReportInvitedUsersFeatureStatusView(ReportInvitedUsersFeatureStatus invitedUsers)
        {
            try
            {
                if (invitedUsers != null)
                {
                    Web_URL = invitedUsers.Web_URL;
                    Web_Title = invitedUsers.Web_Title;
                    Enterprise_Site_Collection_Features = invitedUsers.Enterprise_Site_Collection_Features;
                    Enterprise_Site_Features = invitedUsers.Enterprise_Site_Features;
                    Account_Display_Name = invitedUsers.Account_Display_Name;
                    Account_Name = invitedUsers.Account_Name;
                    Account_Type = invitedUsers.Account_Type;
                    Permission_Levels = invitedUsers.Permission_Levels;
                }
            }
            catch (Exception ex)
            {
            }
        }

        [System.ComponentModel.DisplayName("Web Url")]
        public string Web_URL
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Web Title")]
        public string Web_Title
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Site Collection Features")]
        public string Enterprise_Site_Collection_Features
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Site Features")]
        public string Enterprise_Site_Features
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Display Name")]
        public string Account_Display_Name
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Account Name")]
        public string Account_Name
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Account Type")]
        public string Account_Type
        {
            get;
            set;
        }

        /// <summary>
        /// One string for all levels; the view keeps whatever separator the record used.
        /// </summary>
        [System.ComponentModel.DisplayName("Permission Levels")]
        public string Permission_Levels
        {
            get;
            set;
        }
    }

    /// <summary>
    /// Display row for one list that records its first and its last activity, each with the item,
    /// date, user and transaction.
    /// </summary>
    public class ReportListActivityView
    {
        /// <summary>
        /// Copies twelve values, the first-activity group and then the last-activity group. Each
        /// assignment stands alone, so reordering the lines changes nothing unless a read throws
        /// and the catch cuts the copying short.
        /// </summary>
        public ReportListActivityView(ReportListActivity listactive)
        {
            try
            {
                if (listactive != null)
                {
                    List_URL = listactive.List_URL;
                    List_Name = listactive.List_Name;
                    First_Activity_Item_Name = listactive.First_Activity_Item_Name;
                    First_Activity_Item_URL = listactive.First_Activity_Item_URL;
                    First_Activity_Date = listactive.First_Activity_Date;
                    First_Activity_UserName = listactive.First_Activity_UserName;
                    First_Activity_Transaction = listactive.First_Activity_Transaction;
                    Last_Activity_Item_URL = listactive.Last_Activity_Item_URL;
                    Last_Activity_Item_Name = listactive.Last_Activity_Item_Name;
                    Last_Activity_Date = listactive.Last_Activity_Date;
                    Last_Activity_UserName = listactive.Last_Activity_UserName;
                    Last_Activity_Transaction = listactive.Last_Activity_Transaction;
                }
            }
            catch (Exception ex)
            {
            }
        }

        [System.ComponentModel.DisplayName("List Url")]
        public string List_URL
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("List Name")]
        public string List_Name
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("First Activity Item Name")]
        public string First_Activity_Item_Name
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("First Activity Item Url")]
        public string First_Activity_Item_URL
        {
            get;
            set;
        }

        /// <summary>
        /// Not nullable: a null record leaves this at DateTime.MinValue, 1 January of year 1, which
        /// a grid shows as an ordinary date unless the caller hides it.
        /// </summary>
        [System.ComponentModel.DisplayName("First Activity Date")]
        public DateTime First_Activity_Date
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("First Activity User Name")]
        public string First_Activity_UserName
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("First Activity Transaction")]
        public string First_Activity_Transaction
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Last Activity Item Url")]
        public string Last_Activity_Item_URL
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Last Activity Item Name")]
        public string Last_Activity_Item_Name
        {
            get;
            set;
        }

        /// <summary>
        /// Gets the same year-one default as First_Activity_Date on a null record. The view never
        /// compares the two dates, so their order is whatever the record holds.
        /// </summary>
        [System.ComponentModel.DisplayName("Last Activity Date")]
        public DateTime Last_Activity_Date
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Last Activity User Name")]
        public string Last_Activity_UserName
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Last Activity Transaction")]
        public string Last_Activity_Transaction
        {
            get;
            set;
        }
    }

    /// <summary>
    /// Display row for one column defined on one list: where it comes from, its type, its
    /// description and default, its flags and its version.
    /// </summary>
    public class ReportListColumnsView
    {
        /// <summary>
        /// Copies twelve values. Enforce_Unique_Values, Required and Read_Only_Field are strings
        /// here, so they show the record's own text and are not converted to yes/no.
        /// </summary>
        public ReportListColumnsView(ReportListColumns listcolumn)
        {
            try
            {
                if (listcolumn != null)
                {
                    List_URL = listcolumn.List_URL;
                    Base_Template = listcolumn.Base_Template;
                    List_Name = listcolumn.List_Name;
                    column_Source = listcolumn.column_Source;
                    column_Name = listcolumn.column_Name;
                    Type = listcolumn.Type;
                    Enforce_Unique_Values = listcolumn.Enforce_Unique_Values;
                    Description = listcolumn.Description;
                    Required = listcolumn.Required;
                    Default_Value = listcolumn.Default_Value;
                    Read_Only_Field = listcolumn.Read_Only_Field;
                    Version = listcolumn.Version;
                }
            }
            catch (Exception ex)
            {
            }
        }

        [System.ComponentModel.DisplayName("List URL")]
        public string List_URL
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Base Template")]
        public string Base_Template
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("List Name")]
        public string List_Name
        {
            get;
            set;
        }

        /// <summary>
        /// The lower-case prefix on column_Source and column_Name matches the record's property
        /// names and is kept as it is so the assignments line up.
        /// </summary>
        [System.ComponentModel.DisplayName("Column Source")]
        public string column_Source
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Column Name")]
        public string column_Name
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Type")]
        public string Type
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Description")]
        public string Description
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Enforce Unique Values")]
        public string Enforce_Unique_Values
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Required")]
        public string Required
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Default Value")]
        public string Default_Value
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Read-Only Field")]
        public string Read_Only_Field
        {
            get;
            set;
        }

        /// <summary>
        /// An int, so it is 0 on a null record, the same as for a real version 0.
        /// </summary>
        [System.ComponentModel.DisplayName("Version")]
        public int Version
        {
            get;
            set;
        }
    }

    /// <summary>
    /// Eleven-column row over ReportListColumns: the same values as ReportListColumnsView without
    /// Enforce_Unique_Values.
    /// </summary>
    public class ReportListColumnsView2007
    {
        /// <summary>
        /// Mirrors the wider constructor line for line, minus the Enforce_Unique_Values assignment.
        /// A change to the shared mapping has to be made in both constructors.
        /// </summary>
        public ReportListColumnsView2007(ReportListColumns listcolumn)
        {
            try
            {
                if (listcolumn != null)
                {
                    List_URL = listcolumn.List_URL;
                    Base_Template = listcolumn.Base_Template;
                    List_Name = listcolumn.List_Name;
                    column_Source = listcolumn.column_Source;
                    column_Name = listcolumn.column_Name;
                    Type = listcolumn.Type;
                    Description = listcolumn.Description;
                    Required = listcolumn.Required;
                    Default_Value = listcolumn.Default_Value;
                    Read_Only_Field = listcolumn.Read_Only_Field;
                    Version = listcolumn.Version;
                }
            }
            catch (Exception ex)
            {
            }
        }

        [System.ComponentModel.DisplayName("List URL")]
        public string List_URL
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Base Template")]
        public string Base_Template
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("List Name")]
        public string List_Name
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Column Source")]
        public string column_Source
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Column Name")]
        public string column_Name
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Type")]
        public string Type
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Description")]
        public string Description
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Required")]
        public string Required
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Default Value")]
        public string Default_Value
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Read-Only Field")]
        public string Read_Only_Field
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Version")]
        public int Version
        {
            get;
            set;
        }
    }

    /// <summary>
    /// Display row with a web, one of its lists and a hit total. Its property names are camelCase,
    /// unlike the other views, and match the record's names one to one.
    /// </summary>
    public class ReportListHitsMonthlyUsageView
    {
        /// <summary>
        /// Four values copied. totalHits falls to 0 on a null record, so a list with no data and a
        /// list with zero hits look the same.
        /// </summary>
        public ReportListHitsMonthlyUsageView(ReportListHitsMonthlyUsage listhitsMonth)
        {
            try
            {
                if (listhitsMonth != null)
                {
                    webURL = listhitsMonth.webURL;
                    webTitle = listhitsMonth.webTitle;
                    listName = listhitsMonth.listName;
                    totalHits = listhitsMonth.totalHits;
                }
            }
            catch (Exception ex)
            {
            }
        }

        [System.ComponentModel.DisplayName("Web Url")]
        public string webURL
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Web Title")]
        public string webTitle
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("List Name")]
        public string listName
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Total Hits")]
        public int totalHits
        {
            get;
            set;
        }
    }

    /// <summary>
    /// Display row for one list's hits: the overall total, the date it was last accessed and the
    /// hits on that date.
    /// </summary>
    public class ReportListHitsView
    {
        private DateTime? crv = null;
        /// <summary>
        /// Copies five values. Last_Accessed_Date is nullable and stays null on a null record,
        /// while both hit counts become 0.
        /// </summary>
        public ReportListHitsView(ReportListHits listhit)
        {
            try
            {
                if (listhit != null)
                {
                    List_Url = listhit.List_Url;
                    List_Name = listhit.List_Name;
                    Total_Hits = listhit.Total_Hits;
                    Last_Accessed_Date = listhit.Last_Accessed_Date;
                    Last_Accessed_Date_Hits = listhit.Last_Accessed_Date_Hits;
                }
            }
            catch (Exception ex)
            {
            }
        }

        [System.ComponentModel.DisplayName("List Url")]
        public string List_Url
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("List Name")]
        public string List_Name
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Total Hits")]
        public int Total_Hits
        {
            get;
            set;
        }

        /// <summary>
        /// Column(TypeName = "date") is an Entity Framework mapping hint for a date-only database
        /// column. It does not trim the value in this view, so a time part that is assigned is
        /// kept.
        /// </summary>
        [System.ComponentModel.DataAnnotations.Schema.Column(TypeName = "date")]
        [System.ComponentModel.DisplayName("Last Accessed Date")]
        public DateTime? Last_Accessed_Date
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Last Accessed Date Hits")]
        public int Last_Accessed_Date_Hits
        {
            get;
            set;
        }

    }

    /// <summary>
    /// Display row for one list item: its location and name, who created and last modified it and
    /// when, its publishing flag, content type, attachments and size.
    /// </summary>
    public class ReportListItemSummaryView
    {

        /// <summary>
        /// Copies eleven values. Created_Date and Modified_Date are not nullable, so a null record
        /// leaves both at DateTime.MinValue.
        /// </summary>
        public ReportListItemSummaryView(ReportListItemSummary listitemSum)
        {
            try
            {
                if (listitemSum != null)
                {
                    Base_Template = listitemSum.Base_Template;
                    Item_URL = listitemSum.Item_URL;
                    Item_Name = listitemSum.Item_Name;
                    Created_By = listitemSum.Created_By;
                    Created_Date = listitemSum.Created_Date;
                    Modified_By = listitemSum.Modified_By;
                    Modified_Date = listitemSum.Modified_Date;
                    Has_Published_Version = listitemSum.Has_Published_Version;
                    Content_Type = listitemSum.Content_Type;
                    Attachments = listitemSum.Attachments;
                    Size = listitemSum.Size;
                }
            }
            catch (Exception ex)
            {
            }
        }



        [System.ComponentModel.DisplayName("Base Template")]
        public string Base_Template
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Item Url")]
        public string Item_URL
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Item Name")]
        public string Item_Name
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Created By")]
        public string Created_By
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Created Date")]
        public DateTime Created_Date
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Modified By")]
        public string Modified_By
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Modified Date")]
        public DateTime Modified_Date
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Has Published Version")]
        public string Has_Published_Version
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Content Type")]
        public string Content_Type
        {
            get;
            set;
        }

        /// <summary>
        /// Held as a string, so whatever text the record gives for attachments is shown as it is;
        /// the view does not count or list them.
        /// </summary>
        [System.ComponentModel.DisplayName("Attachments")]
        public string Attachments
        {
            get;
            set;
        }

        /// <summary>
        /// A double, so fractional megabytes such as 0.25 survive, unlike the int sizes in other
        /// views. The value is copied with no unit conversion.
        /// </summary>
        [System.ComponentModel.DisplayName("Size (in MB)")]
        public double Size
        {
            get;
            set;
        }
    }

    /// <summary>
    /// Display row summarising one list: counts of columns, users, folders and items, the list's
    /// size and author, and three dates.
    /// </summary>
    public class ReportListSummaryView
    {
        /// <summary>
        /// Twelve values copied in order. The three dates are not nullable, so a null record shows
        /// all three as DateTime.MinValue.
        /// </summary>
        public ReportListSummaryView(ReportListSummary listsummar)
        {
            try
            {
                if (listsummar != null)
                {
                    List_URL = listsummar.List_URL;
                    List_Name = listsummar.List_Name;
                    Base_Template = listsummar.Base_Template;
                    Number_Of_Columns = listsummar.Number_Of_Columns;
                    Number_Of_Users = listsummar.Number_Of_Users;
                    Number_Of_Folders = listsummar.Number_Of_Folders;
                    Number_Of_Items = listsummar.Number_Of_Items;
                    List_Size = listsummar.List_Size;
                    Author = listsummar.Author;
                    Created_Date = listsummar.Created_Date;
                    Last_Modified_Date = listsummar.Last_Modified_Date;
                    Last_Item_Deleted_Date = listsummar.Last_Item_Deleted_Date;
                }
            }
            catch (Exception ex)
            {
            }
        }

        [System.ComponentModel.DisplayName("List Url")]
        public string List_URL
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("List Name")]
        public string List_Name
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Base Template")]
        public string Base_Template
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Number of Columns")]
        public int Number_Of_Columns
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Number of Users")]
        public int Number_Of_Users
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Number of Folders")]
        public int Number_Of_Folders
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Number of Items")]
        public int Number_Of_Items
        {
            get;
            set;
        }

        /// <summary>
        /// Kept as text even though the header gives MB, so number formatting is up to whoever
        /// filled the record. Sorting it as text puts "10" before "9".
        /// </summary>
        [System.ComponentModel.DisplayName("List Size (in MB)")]
        public string List_Size
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Author")]
        public string Author
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Created Date")]
        public DateTime Created_Date
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Last Modified Date")]
        public DateTime Last_Modified_Date
        {
            get;
            set;
        }

        /// <summary>
        /// The header says "Last Deleted Date" while the property is Last_Item_Deleted_Date; code
        /// binds to the property name, and users see the header.
        /// </summary>
        [System.ComponentModel.DisplayName("Last Deleted Date")]
        public DateTime Last_Item_Deleted_Date
        {
            get;
            set;
        }
    }

    /// <summary>
    /// Display row for one view defined on a list, with its type, whether it is the default, and
    /// its editing, checkbox and batching options.
    /// </summary>
    public class ReportListViewsView
    {

        /// <summary>
        /// Copies ten values. The record's Display_Items_In_Batches lands in
        /// Display_Items_in_Batches, with a lower-case "in", so a name match by reflection or text
        /// search must allow for the different casing.
        /// </summary>
        public ReportListViewsView(ReportListViews listView)
        {
            try
            {
                if (listView != null)
                {
                    List_URL = listView.List_URL;
                    Base_Template = listView.Base_Template;
                    List_Name = listView.List_Name;
                    View_Name = listView.View_Name;
                    View_Type = listView.View_Type;
                    Default_View = listView.Default_View;
                    Allow_Inline_Editing = listView.Allow_Inline_Editing;
                    Allow_Individual_Item_Checkboxes = listView.Allow_Individual_Item_Checkboxes;
                    Display_Items_in_Batches = listView.Display_Items_In_Batches;
                    Number_Of_Items_To_Display = listView.Number_Of_Items_To_Display;
                }
            }
            catch (Exception ex)
            {
            }
        }

        [System.ComponentModel.DisplayName("List Url")]
        public string List_URL
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Base Template")]
        public string Base_Template
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("List Name")]
        public string List_Name
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("View Name")]
        public string View_Name
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("View Type")]
        public string View_Type
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Default View")]
        public string Default_View
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Allow In-Line Editing")]
        public string Allow_Inline_Editing
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Allow Individual Item CheckBoxes")]
        public string Allow_Individual_Item_Checkboxes
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Display Item In Batches")]
        public string Display_Items_in_Batches
        {
            get;
            set;
        }

        /// <summary>
        /// An int copied as it is: it is 0 on a null record, which is indistinguishable from a
        /// stored value of 0.
        /// </summary>
        [System.ComponentModel.DisplayName("Number of Items To Display")]
        public int Number_Of_Items_To_Display
        {
            get;
            set;
        }
    }

    /// <summary>
    /// Eight-column row over ReportListViews: the same values as ReportListViewsView without
    /// Allow_Inline_Editing and Allow_Individual_Item_Checkboxes. The class name lacks the Report
    /// prefix its siblings use, which matters when looking the type up by name.
    /// </summary>
    public class ListViewsView2007
    {
        /// <summary>
        /// Mirrors the wider constructor minus the two Allow_ assignments, including the same
        /// Display_Items_In_Batches to Display_Items_in_Batches casing change.
        /// </summary>
        public ListViewsView2007(ReportListViews listView)
        {
            try
            {
                if (listView != null)
                {
                    List_URL = listView.List_URL;
                    Base_Template = listView.Base_Template;
                    List_Name = listView.List_Name;
                    View_Name = listView.View_Name;
                    View_Type = listView.View_Type;
                    Default_View = listView.Default_View;
                    Display_Items_in_Batches = listView.Display_Items_In_Batches;
                    Number_Of_Items_To_Display = listView.Number_Of_Items_To_Display;
                }
            }
            catch (Exception ex)
            {
            }
        }

        [System.ComponentModel.DisplayName("List Url")]
        public string List_URL
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Base Template")]
        public string Base_Template
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("List Name")]
        public string List_Name
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("View Name")]
        public string View_Name
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("View Type")]
        public string View_Type
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Default View")]
        public string Default_View
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Display Item In Batches")]
        public string Display_Items_in_Batches
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Number of Items To Display")]
        public int Number_Of_Items_To_Display
        {
            get;
            set;
        }
    }

    /// <summary>
    /// Display row carrying an item's location, ID, name and total visit count, together with one
    /// visit's URL, count, action, visitor and time.
    /// </summary>
    public class ReportListVisitsView
    {
        /// <summary>
        /// Nine values copied. Both counts are nullable and stay null on a null record, while
        /// Visited_On is not nullable and becomes DateTime.MinValue.
        /// </summary>
        public ReportListVisitsView(ReportListVisits listVisit)
        {
            try
            {
                if (listVisit != null)
                {

                    Item_URL = listVisit.Item_URL;
                    Item_ID = listVisit.Item_ID;
                    Total_Visit_Count = listVisit.Total_Visit_Count;
                    Item_Name = listVisit.Item_Name;
                    Item_Visit_URL = listVisit.Item_Visit_URL;
                    Visit_Count = listVisit.Visit_Count;
                    Action = listVisit.Action;
                    Visited_By = listVisit.Visited_By;
                    Visited_On = listVisit.Visited_On;
                }
            }
            catch (Exception ex)
            {
            }
        }

        [System.ComponentModel.DisplayName("Item Url")]
        public string Item_URL
        {
            get;
            set;
        }

        /// <summary>
        /// Kept as text, so IDs sort as strings, with "10" before "9", unless the caller parses
        /// them.
        /// </summary>
        [System.ComponentModel.DisplayName("Item ID")]
        public string Item_ID
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Total Visit Count")]
        public int? Total_Visit_Count
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Item Name")]
        public string Item_Name
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Item Visit Url")]
        public string Item_Visit_URL
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Visit Count")]
        public int? Visit_Count
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Action")]
        public string Action
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Visited By")]
        public string Visited_By
        {
            get;
            set;
        }

        [System.ComponentModel.DisplayName("Visited On")]
        public DateTime Visited_On
        {
            get;
            set;
        }

    }
}
