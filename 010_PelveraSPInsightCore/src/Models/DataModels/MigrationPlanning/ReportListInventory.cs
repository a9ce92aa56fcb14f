/*
 * One row of the list inventory report. It holds a list's title, URL, template, base type, item
 * and column counts, and dates, plus a permission type, levels, group or user and display name on
 * the same row. Rows from one run share jobId, and Id alone identifies a row.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.MigrationPlanning
{
    public class ReportListInventory
    {
        [Key]
        public int Id { get; set; }

        public int jobId { get; set; }

        public string ListTitle { get; set; }

        public string ListUrl { get; set; }

        public string Description { get; set; }

        /// <summary>
        /// Non-nullable, so an unset date is stored as DateTime.MinValue.
        /// </summary>
        public DateTime CreatedDate { get; set; }

        public DateTime ModifiedDate { get; set; }

        public string ListTemplate { get; set; }
        
        public string BaseType { get; set; }

        public int NumberOfListItems { get; set; }

        public string FileType { get; set; }

        public int NumberOfColumns { get; set; }

        public string PermissionType { get; set; }

        public string PermissionLevels { get; set; }

        public string GroupsOrUsers { get; set; }

        public string DisplayName { get; set; }
    }
}
