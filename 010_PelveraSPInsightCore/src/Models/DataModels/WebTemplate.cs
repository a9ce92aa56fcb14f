/*
 * Describes one web template available in a site collection, linked through the SiteCollection
 * property and keyed by uniqueId.
 */
using System.Web;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    public class WebTemplate
    {
        [Key]
        public int uniqueId { get; set; }
        public string AllowGlobalFeaturesAssociation { get; set; }
        public string CompatibilityLevel { get; set; }
        public string DisplayCategory { get; set; }
        public string FileterCategory { get; set; }
        public string ImageUrl { get; set; }
        /// <summary>
        /// ID holds the template's own number and is not the key, so nothing here stops two rows
        /// from sharing it.
        /// </summary>
        public int ID { get; set; }
        public string IsCustomTemplate { get; set; }
        public string IsFarmWideTemplate { get; set; }
        /// <summary>
        /// The only bool among the flags, so it defaults to false and cannot be null, unlike the
        /// string flags around it.
        /// </summary>
        public bool IsHidden { get; set; }
        public string IsRootWebonly { get; set; }
        public string IssubwebOnly { get; set; }
        public string LCID { get; set; }
        public string Name { get; set; }
        public string SupportsMultipleUI { get; set; }
        public string Title { get; set; }
        public string UserLicensingId { get; set; }
        public string VisibilityFeatureDependencyId { get; set; }
        
        public virtual SiteCollection SiteCollection { get; set; }
    }
}
