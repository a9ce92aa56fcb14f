using System;
using System.Collections.Generic;
using System.ComponentModel;
using Pelvera.SPInsight.Core.Models.DataModels.MigrationPlanning;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Core.Models.ViewModels.PolicyReports
{
    /// <summary>
    /// One inventory row for a list, including its permission entry.
    /// </summary>
    public class ReportListInventoryViewModel
    {
        /// <summary>
        /// An exception during the copy is written to the error log and not thrown. Properties set
        /// before the failure keep their values.
        /// </summary>
        public ReportListInventoryViewModel(ReportListInventory listInventory)
        {
            try
            {
                // A null source leaves the strings null, the counts at 0 and the dates at
                // DateTime.MinValue, without logging.
                if (listInventory != null)
                {
                    ListTitle = listInventory.ListTitle;
                    ListUrl = listInventory.ListUrl;
                    Description = listInventory.Description;
                    CreatedDate = listInventory.CreatedDate;
                    ModifiedDate = listInventory.ModifiedDate;
                    // The template and base type are copied as text, so the row shows names as the
                    // source produced them.
                    ListTemplate = listInventory.ListTemplate;
                    BaseType = listInventory.BaseType;
                    // The item and column counts are copied unchanged. A list with no items shows
                    // 0, the same as a null source.
                    NumberOfListItems = listInventory.NumberOfListItems;
                    // The file type is copied as text for the list as a whole.
                    FileType = listInventory.FileType;
                    NumberOfColumns = listInventory.NumberOfColumns;
                    PermissionType = listInventory.PermissionType;
                    PermissionLevels = listInventory.PermissionLevels;
                    GroupsOrUsers = listInventory.GroupsOrUsers;
                    DisplayName = listInventory.DisplayName;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportSiteInventoryViewModel", "ReportSiteInventoryViewModel", ex);
            }
        }
        /// <summary>
        /// Gets or sets the List Title
        /// </summary>
        [DisplayName("List Title")]
        public string ListTitle
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the List URL
        /// </summary>
        [DisplayName("List URL")]
        public string ListUrl
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Description
        /// </summary>
        [DisplayName("Description")]
        public string Description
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
        /// Gets or sets the Modified Date
        /// </summary>
        [DisplayName("Modified Date")]
        public DateTime ModifiedDate
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the List Template
        /// </summary>
        [DisplayName("List Template")]
        public string ListTemplate
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Base Type
        /// </summary>
        [DisplayName("Base Type")]
        public string BaseType 
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Number of List Items
        /// </summary>
        [DisplayName("Number of List Items")]
        public int NumberOfListItems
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
        /// Gets or sets the Number of columns
        /// </summary>
        [DisplayName("Number of columns")]
        public int NumberOfColumns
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
