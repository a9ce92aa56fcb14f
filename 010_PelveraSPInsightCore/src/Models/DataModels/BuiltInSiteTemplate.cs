/*
 * Holds one captured site template record as a flat set of properties, tagged with the SiteUrl and
 * SiteCollectionUrl it was read from and the JobId that groups rows from one run. Apart from the
 * integer key, JobId, ID and the boolean IsHidden, every value is kept as a string, so callers
 * have to parse flags and numbers themselves.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    public class BuiltInSiteTemplate
    {
        /// <summary>
        /// The [Key] attribute makes uniqueId, not ID, the identity of a row for anything that
        /// reads data annotations.
        /// </summary>
        [Key]
        public int uniqueId
        {
            get;
            set;
        }
        public string SiteUrl
        {
            get;
            set;
        }
        public string SiteCollectionUrl
        {
            get;
            set;
        }
        public int JobId
        {
            get;
            set;
        }
        public string AllowGlobalFeaturesAssociation
        {
            get;
            set;
        }
        public string CompatibilityLevel
        {
            get;
            set;
        }
        public string Description
        {
            get;
            set;
        }
        public string DisplayCategory
        {
            get;
            set;
        }
        public string FileterCategory
        {
            get;
            set;
        }
        public string ImageUrl
        {
            get;
            set;
        }
        /// <summary>
        /// A plain integer carried with the template; nothing in this class requires it to be
        /// unique, unlike uniqueId.
        /// </summary>
        public int ID
        {
            get;
            set;
        }
        public string IsCustomTemplate
        {
            get;
            set;
        }
        public string IsFarmWideTemplate
        {
            get;
            set;
        }
        /// <summary>
        /// The only typed flag here; the other Is* values are strings and may hold any text,
        /// including null.
        /// </summary>
        public bool IsHidden
        {
            get;
            set;
        }
        public string IsRootWebonly
        {
            get;
            set;
        }
        public string IssubwebOnly
        {
            get;
            set;
        }
        public string IsUnique
        {
            get;
            set;
        }
        public string LCID
        {
            get;
            set;
        }
        public string Name
        {
            get;
            set;
        }
        public string SupportsMultipleUI
        {
            get;
            set;
        }

        public string Title
        {
            get;
            set;
        }

        public string UserLicensingId
        {
            get;
            set;
        }
        public string VisibilityFeatureDependencyId
        {
            get;
            set;

        }
    }
}
