using System;
using System.ComponentModel;
using Pelvera.SPInsight.Core.Models.DataModels.MigrationPlanning;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Core.Models.ViewModels.PolicyReports
{
    /// <summary>
    /// A site inventory row without created and modified dates. It is built from the same
    /// ReportSiteInventory source as the full site row.
    /// </summary>
    public class ReportSiteInventoryViewModel2007
    {
        /// <summary>
        /// The dates on the source are never read here, so they never reach this row.
        /// </summary>
        public ReportSiteInventoryViewModel2007(ReportSiteInventory siteInventory)
        {
            // A failure partway through leaves the properties already set in place and writes the
            // exception to the error log.
            try
            {
                // A null source gives a row with null strings and zero counts, and nothing is
                // logged.
                if (siteInventory != null)
                {
                    SiteTitle = siteInventory.SiteTitle;
                    SiteUrl = siteInventory.SiteUrl;
                    Description = siteInventory.Description;                    
                    NumberOfColumns = siteInventory.NumberOfColumns;
                    NumberOfSubWebs = siteInventory.NumberOfSubWebs;
                    NumberOfLists = siteInventory.NumberOfLists;
                    NumberOfGroups = siteInventory.NumberOfGroups;
                    NumberOfContentTypes = siteInventory.NumberOfContentTypes;
                    // The permission values are copied as text, unchanged.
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
