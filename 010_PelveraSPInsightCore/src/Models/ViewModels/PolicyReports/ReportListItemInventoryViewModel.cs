using System;
using System.Collections.Generic;
using System.ComponentModel;
using Pelvera.SPInsight.Core.Models.DataModels.MigrationPlanning;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Core.Models.ViewModels.PolicyReports
{
    /// <summary>
    /// One inventory row for a list item or file, including its version, size and permission entry.
    /// </summary>
    public class ReportListItemInventoryViewModel
    {
        /// <summary>
        /// An exception during the copy is written to the error log and not thrown. The row keeps
        /// whatever properties were set before the failure.
        /// </summary>
        public ReportListItemInventoryViewModel(ReportListItemInventory listItemInventory)
        {
            try
            {
                // A null source leaves every string null and both dates at DateTime.MinValue,
                // without logging.
                if (listItemInventory != null)
                {

                    ListName = listItemInventory.ListName;
                    ListItemURL = listItemInventory.ListItemURL;
                    // The item ID is copied as text, so sorting on this column is alphabetical:
                    // "10" sorts before "9".
                    ListItemID = listItemInventory.ListItemID;
                    ListItemTitle = listItemInventory.ListItemTitle;
                    // Author and editor are copied as text, with no lookup of the user.
                    Author = listItemInventory.Author;
                    CreatedDate = listItemInventory.CreatedDate;
                    Editor = listItemInventory.Editor;
                    ModifiedDate = listItemInventory.ModifiedDate;
                    FileDirectory = listItemInventory.FileDirectory;
                    FileType = listItemInventory.FileType;
                    // The version and file size are kept as text. The size is shown exactly as
                    // formatted by the source, with no conversion to a number.
                    Version = listItemInventory.Version;
                    FileSizeinMB = listItemInventory.FileSizeinMB;
                    // The permission fields describe one permission entry for the item, copied as
                    // text.
                    PermissionType = listItemInventory.PermissionType;
                    PermissionLevels = listItemInventory.PermissionLevels;
                    GroupsOrUsers = listItemInventory.GroupsOrUsers;
                    DisplayName = listItemInventory.DisplayName;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportSiteInventoryViewModel", "ReportSiteInventoryViewModel", ex);
            }
        }
        /// <summary>
        /// Gets or sets the List Name
        /// </summary>
        [DisplayName("List Name")]
        public string ListName
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the List Item URL
        /// </summary>
        [DisplayName("List Item URL")]
        public string ListItemURL
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the List Item ID
        /// </summary>
        [DisplayName("List Item ID")]
        public string ListItemID
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the List Item Title
        /// </summary>
        [DisplayName("List Item Title")]
        public string ListItemTitle
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Author
        /// </summary>
        [DisplayName("Author")]
        public string Author
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Created Date
        /// </summary>
        [DisplayName("Created Date")]
        public DateTime CreatedDate
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Editor
        /// </summary>
        [DisplayName("Editor")]
        public string Editor
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Modified Date
        /// </summary>
        [DisplayName("Modified Date")]
        public DateTime ModifiedDate
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the File Directory
        /// </summary>
        [DisplayName("File Directory")]
        public string FileDirectory
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the File Type
        /// </summary>
        [DisplayName("File Type")]
        public string FileType
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Version
        /// </summary>
        [DisplayName("Version")]
        public string Version
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or Sets File Size (in MB)
        /// </summary>
        [DisplayName("File Size (in MB)")]
        public string FileSizeinMB
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or Sets Permission Type
        /// </summary>
        [DisplayName("Permission Type")]
        public string PermissionType
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or Sets Permission Level
        /// </summary>
        [DisplayName("Permission Level")]
        public string PermissionLevels
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or Sets Groups Or Users
        /// </summary>
        [DisplayName("Groups/Users ")]
        public string GroupsOrUsers
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or Sets Display Name
        /// </summary>
        [DisplayName("Display Name")]
        public string DisplayName
        {
            get;
            set;
        }
    }
}
