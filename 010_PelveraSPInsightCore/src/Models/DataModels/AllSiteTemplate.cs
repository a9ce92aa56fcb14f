/*
 * Entity row for one site template seen on a site within a job, with most flags stored as strings
 * and only IsHidden as a bool.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    public class AllSiteTemplate
    {
        /// <summary>
        /// Row key; the ID property below is a separate integer column and not the key.
        /// </summary>
        [Key]
        public int uniqueId { get; set; }
        public string SiteUrl { get; set; }
        public string SiteCollectionUrl { get; set; }
        public string SiteCollectionID { get; set; }
        public int JobId { get; set; }
        public string AllowGlobalFeaturesAssociation { get; set; }
        public string CompatibilityLevel { get; set; }
        public string Description { get; set; }
        public string DisplayCategory { get; set; }
        public string FileterCategory { get; set; }
        public string ImageUrl { get; set; }
        public int ID { get; set; }
        public string IsCustomTemplate { get; set; }
        public string IsFarmWideTemplate { get; set; }
        public bool IsHidden { get; set; }
        public string IsRootWebonly { get; set; }
        public string IssubwebOnly { get; set; }
        public string LCID { get; set; }
        public string Name { get; set; }
        public string SupportsMultipleUI { get; set; }
        public string Title { get; set; }
        public string UserLicensingId { get; set; }
        public string VisibilityFeatureDependencyId { get; set; }
        /// <summary>
        /// Virtual reference to the related Web, overridable by a derived proxy type.
        /// </summary>
        public virtual Web Web { get; set; }
    }
}
