/*
 * Describes one list template on a site, recorded with the site and site-collection URLs and an
 * integer JobId.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    public class BuiltInSiteListTemplate
    {
        [Key]
        public int uniqueId { get; set; }
        public string SiteUrl { get; set; }
        public string SiteCollectionUrl { get; set; }
        public int JobId { get; set; }
        public string AllowFolderCreation { get; set; }
        public string BaseType { get; set; }
        public string CategoryType { get; set; }
        public string DocumentTemplate { get; set; }
        public string EditPage { get; set; }
        /// <summary>
        /// FeatureID is a Guid and IsCustomTemplate a bool, unlike the text flags and ids around
        /// them. These two are value types, so they need no parsing and cannot be null.
        /// </summary>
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
    }
}
