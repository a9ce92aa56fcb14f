using System;
using System.ComponentModel;
using Pelvera.SPInsight.Core.Models.DataModels.MigrationPlanning;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Core.Models.ViewModels.PolicyReports
{
    /// <summary>
    /// One inventory row for a site. Every count and permission value comes straight from the
    /// collected inventory, with no recalculation.
    /// </summary>
    public class ReportSiteInventoryViewModel
    {
        /// <summary>
        /// The copy runs inside a try block. If it fails partway, the properties already set keep
        /// their values, the rest keep their defaults, and the exception is written to the error
        /// log instead of being thrown.
        /// </summary>
        public ReportSiteInventoryViewModel(ReportSiteInventory siteInventory)
        {
            try
            {
                // A null source is not logged. It gives a row with null strings, zero counts and
                // default dates.
                if (siteInventory != null)
                {
                    SiteTitle = siteInventory.SiteTitle;
                    SiteUrl = siteInventory.SiteUrl;
                    Description = siteInventory.Description;
                    // The dates are copied as DateTime values with no time-zone conversion. A
                    // missing date shows as DateTime.MinValue.
                    CreatedDate = siteInventory.CreatedDate;
                    ModifiedDate = siteInventory.ModifiedDate;
                    NumberOfColumns = siteInventory.NumberOfColumns;
                    NumberOfSubWebs = siteInventory.NumberOfSubWebs;
                    NumberOfLists = siteInventory.NumberOfLists;
                    NumberOfGroups = siteInventory.NumberOfGroups;
                    NumberOfContentTypes = siteInventory.NumberOfContentTypes;
                    // The permission type, levels, groups or users, and display name are copied
                    // together as text. The row therefore describes one set of permissions for the
                    // site.
                    PermissionType = siteInventory.PermissionType;
                    PermissionLevels = siteInventory.PermissionLevels;
                    GroupsOrUsers = siteInventory.GroupsOrUsers;
                    DisplayName = siteInventory.DisplayName;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportSiteInventoryViewModel", "ReportSiteInventoryViewModel", ex);
            }
        }
        /// <summary>
        /// Gets or sets the Site Title
        /// </summary>
        [DisplayName("Site Title")]
        public string SiteTitle
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Site Url
        /// </summary>
        [DisplayName("Site URL")]
        public string SiteUrl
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
        /// Gets or Sets Number of Columns
        /// </summary>
        [DisplayName("Number of columns")]
        public int NumberOfColumns
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or Sets Number of SubWebs
        /// </summary>
        [DisplayName("Number of sub-webs")]
        public int NumberOfSubWebs
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or Sets Number of Lists
        /// </summary>
        [DisplayName("Number of lists")]
        public int NumberOfLists
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or Sets Number of Groups
        /// </summary>
        [DisplayName("Number of groups")]
        public int NumberOfGroups
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or Sets Number of Content Types
        /// </summary>
        [DisplayName("Number of Content types")]
        public int NumberOfContentTypes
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
