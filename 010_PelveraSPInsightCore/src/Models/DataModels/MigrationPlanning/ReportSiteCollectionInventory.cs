/*
 * One row of the site collection inventory report. It holds title, URL, dates, UI version,
 * description and cumulative size, counts of subwebs, lists, groups and content types, and one
 * group name with its members. Rows from one run share jobId.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.MigrationPlanning
{
    public class ReportSiteCollectionInventory
    {
        [Key]
        public int Id { get; set; }

        public int jobId { get; set; }

        public string  SiteTitle { get; set; }

        public string SiteUrl { get; set; }

        public DateTime CreatedDate { get; set; }

        public DateTime ModifiedDate { get; set; }

        /// <summary>
        /// Nullable, so a site collection with no known UI version stores null rather than zero.
        /// </summary>
        public float? UIVersion { get; set; }

        public string Description { get; set; }

        /// <summary>
        /// Cumulative size is stored as text, not as a number.
        /// </summary>
        public string CumulativeSizeinMB { get; set; }
        
        public int NumberOfSubWebs { get; set; }

        public int NumberOfLists { get; set; }

        public int NumberOfGroups { get; set; }

        public int NumberOfContentTypes { get; set; }
        
        public string GroupName { get; set; }

        public string GroupMembers { get; set; }

    }
}
