/*
 * Entity row for one list template found on a site, tied to a job and site collection, with most
 * template flags stored as strings.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    public class AllListTemplate
    {
        /// <summary>
        /// Primary key of the row, separate from the template's FeatureID Guid.
        /// </summary>
        [Key]
        public int uniqueId { get; set; }
        public string SiteUrl { get; set; }
        public string SiteCollectionUrl { get; set; }
        public string SiteCollectionID { get; set; }
        public int JobId { get; set; }
        public string AllowFolderCreation { get; set; }
        public string BaseType { get; set; }
        public string CategoryType { get; set; }
        public string DocumentTemplate { get; set; }
        public string EditPage { get; set; }
        public Guid FeatureID { get; set; }
        public string Hidden { get; set; }
        public string ImageUrl { get; set; }
        public string InternalName { get; set; }
        public bool IsCustomTemplate { get; set; }
        public string Name { get; set; }
        public string NewPage { get; set; }
        public string OnQuickLaunch { get; set; }
        public string Type { get; set; }
        public string Unique { get; set; }
        /// <summary>
        /// Virtual reference to the related Web, so a derived proxy type can override it.
        /// </summary>
        public virtual Web Web { get; set; }
    }
}
