/*
 * Entity row for one user custom action on the target side of a comparison, with its list's ids,
 * name and URL, the action's ids and name, Flag and Difference text, parent web and image URLs,
 * and a source link.
 */
namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareTargetUserCustomAction
    {
        /// <summary>
        /// Attribute required because uniqueId matches neither Id nor ClassNameId.
        /// </summary>
        [System.ComponentModel.DataAnnotations.Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int ListUniqueId { get; set; }
        public string ListId { get; set; }
        public string ListName { get; set; }
        public string ListUrl { get; set; }
        public string UserCustomActionId { get; set; }
        public int UserCustomActionUniqueId { get; set; }
        public string UserCustomActionName { get; set; }
        public string Flag { get; set; }
        public string Difference { get; set; }
        public string ParentWebUrl { get; set; }
        public string ImageUrl { get; set; }
        /// <summary>
        /// Virtual so Entity Framework can lazy-load the paired source custom action.
        /// </summary>
        public virtual CompareSourceUserCustomAction SourceUserCustomAction { get; set; }
    }
}
