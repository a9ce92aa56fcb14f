/*
 * One row of the list item inventory report. It records an item's list, URL, id and title, author
 * and editor with their dates, file directory, type, version and size, plus a permission type,
 * levels, group or user and display name. Rows from one run share jobId.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.MigrationPlanning
{
    public class ReportListItemInventory
    {
        [Key]
        public int Id { get; set; }

        public int jobId { get; set; }

        public string ListName { get; set; }

        public string ListItemURL { get; set; }

        /// <summary>
        /// The item id is kept as text, so numeric ordering needs a parse first.
        /// </summary>
        public string ListItemID { get; set; }

        public string ListItemTitle { get; set; }

        public string Author { get; set; }

        public DateTime CreatedDate { get; set; }

        public string Editor { get; set; }
        
        public DateTime ModifiedDate { get; set; }

        public string FileDirectory { get; set; }

        public string FileType { get; set; }

        public string Version { get; set; }

        /// <summary>
        /// Size in MB is text as well, so totals or comparisons must convert it before any
        /// arithmetic.
        /// </summary>
        public string FileSizeinMB { get; set; }

        public string PermissionType { get; set; }

        public string PermissionLevels { get; set; }

        public string GroupsOrUsers { get; set; }

        public string DisplayName { get; set; }
    }
}
