using System;
using System.ComponentModel;
using Pelvera.SPInsight.Core.Models.DataModels.MigrationPlanning;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Core.Models.ViewModels.PolicyReports
{
    /// <summary>
    /// One inventory row for a site collection, including one group name and that group's members.
    /// </summary>
    public class ReportSiteCollectionInventoryViewModel
    {
        /// <summary>
        /// Failures are written to the error log and not thrown. Properties set before the failure
        /// keep their values.
        /// </summary>
        public ReportSiteCollectionInventoryViewModel(ReportSiteCollectionInventory siteInventory)
        {
            try
            {
                // A null source leaves the strings null, the counts at 0, the dates at
                // DateTime.MinValue and UIVersion null.
                if (siteInventory != null)
                {
                    SiteTitle = siteInventory.SiteTitle;
                    SiteUrl = siteInventory.SiteUrl;
                    CreatedDate = siteInventory.CreatedDate;
                    ModifiedDate = siteInventory.ModifiedDate;
                    // UIVersion is a nullable float, so an unknown version shows as an empty cell
                    // rather than 0.
                    UIVersion = siteInventory.UIVersion;
                    Description = siteInventory.Description;
                    // The cumulative size is copied as text, so it is shown exactly as formatted
                    // by the source, for example "12.5".
                    CumulativeSizeinMB = siteInventory.CumulativeSizeinMB;
                    NumberOfSubWebs = siteInventory.NumberOfSubWebs;
                    NumberOfLists = siteInventory.NumberOfLists;
                    NumberOfGroups = siteInventory.NumberOfGroups;
                    NumberOfContentTypes = siteInventory.NumberOfContentTypes;
                    // Only a single group name and its member text are kept. Several groups need
                    // several rows.
                    GroupName = siteInventory.GroupName;
                    GroupMembers = siteInventory.GroupMembers;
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
        /// Gets or sets the UI Version
        /// </summary>
        [DisplayName("UI Version")]
        public float? UIVersion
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
        /// Gets or Sets Cumulative size (in MB)
        /// </summary>
        [DisplayName("Cumulative size (in MB)")]
        public string CumulativeSizeinMB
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
        /// Gets or Sets Group Name
        /// </summary>
        [DisplayName("Group Name")]
        public string GroupName
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or Sets Group Members
        /// </summary>
        [DisplayName("Group Members")]
        public string GroupMembers
        {
            get;
            set;
        }
    }
}
