/*
 * Holds one table row summarizing a site collection: its name, created and modified times, and
 * counts of sites, lists, list items, users and groups, keyed by Id and grouped by jobID.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.Charts
{
    public class SiteCollectionDetailsForTableData
    {
        [Key]
        public int Id
        {
            get;
            set;
        }
        public string SiteCollectionName
        {
            get;
            set;
        }
        /// <summary>
        /// DateTime is non-nullable, so an unset date reads as DateTime.MinValue rather than null.
        /// </summary>
        public DateTime SiteCollectionCreatedOn
        {
            get;
            set;
        }
        public DateTime SiteCollectionModifiedOn
        {
            get;
            set;
        }
        /// <summary>
        /// The totals are plain ints with no check that they are non-negative.
        /// </summary>
        public int TotalSites
        {
            get;
            set;
        }
        public int TotalLists
        {
            get;
            set;
        }
        public int TotalListItems
        {
            get;
            set;
        }
        public int TotalUsers
        {
            get;
            set;
        }
        public int TotalGroups
        {
            get;
            set;
        }
        public int jobID
        {
            get;
            set;
        }
    }
}
