/*
 * One row of the site inventory report. It holds a site's title, URL, description and dates,
 * counts of columns, subwebs, lists, groups and content types, and a permission type, levels,
 * group or user and display name. Rows from one run share jobId.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.MigrationPlanning
{
    public class ReportSiteInventory
    {
        [Key]
        public int Id { get; set; }

        /// <summary>
        /// Links the row to the job that produced it; Id, not jobId, is the key.
        /// </summary>
        public int jobId { get; set; }

        public string SiteTitle { get; set; }

        public string SiteUrl { get; set; }

        public string Description { get; set; }

        public DateTime CreatedDate { get; set; }

        public DateTime ModifiedDate { get; set; }

        public int NumberOfColumns { get; set; }

        public int NumberOfSubWebs { get; set; }

        public int NumberOfLists { get;set; }

        public int NumberOfGroups { get; set; }

        public int NumberOfContentTypes { get; set; }

        public string PermissionType { get; set; }

        public string PermissionLevels { get; set; }

        public string GroupsOrUsers { get; set; }

        public string DisplayName { get; set; }
    }
}
