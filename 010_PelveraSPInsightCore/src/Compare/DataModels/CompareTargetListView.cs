/*
 * Entity row for one list view on the target side of a comparison, with its list's ids, name and
 * URL, the view's ids and URL, Flag and Difference text, parent web and image URLs, and a source
 * link.
 */
namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareTargetListView
    {
        /// <summary>
        /// Explicit key attribute, since uniqueId matches neither the Id nor the ClassNameId key
        /// convention.
        /// </summary>
        [System.ComponentModel.DataAnnotations.Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int ListUniqueId { get; set; }
        public string ListId { get; set; }
        public string ListName { get; set; }
        public string ListUrl { get; set; }
        public string ListViewId { get; set; }
        public int ListViewUniqueId { get; set; }
        public string ListViewUrl { get; set; }
        public string Flag { get; set; }
        public string Difference { get; set; }
        public string ParentWebUrl { get; set; }
        public string ImageUrl { get; set; }
        /// <summary>
        /// Virtual, letting Entity Framework lazy-load the paired source view.
        /// </summary>
        public virtual CompareSourceListView SourceListView { get; set; }
    }
}
