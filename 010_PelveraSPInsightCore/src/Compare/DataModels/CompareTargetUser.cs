/*
 * Entity row for one user on the target side of a comparison, with the site's ids and URLs, the
 * user's ids and name, Flag and Difference text, and a source link.
 */
namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareTargetUser
    {
        /// <summary>
        /// Explicit key, since uniqueId fits neither key convention.
        /// </summary>
        [System.ComponentModel.DataAnnotations.Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int SiteUniqueId { get; set; }
        public string SiteId { get; set; }
        public string ServerRelativeUrl { get; set; }
        public string Url { get; set; }
        public string UserId { get; set; }
        public int UserUniqueId { get; set; }
        public string UserName { get; set; }
        public string Flag { get; set; }
        public string Difference { get; set; }
        /// <summary>
        /// Virtual, letting the linked source user lazy-load.
        /// </summary>
        public virtual CompareSourceUser SourceUser { get; set; }
    }
}
