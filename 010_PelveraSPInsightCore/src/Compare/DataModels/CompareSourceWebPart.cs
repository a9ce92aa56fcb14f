/*
 * Source-side web part record keyed by uniqueId. It is scoped to a site through its ids and URLs,
 * and it also stores the web part's id, unique id and name.
 */
using System.Collections.Generic;
using System.Data.Entity.ModelConfiguration;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareSourceWebPart
    {
        [Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int SiteUniqueId { get; set; }
        public string SiteId { get; set; }
        public string ServerRelativeUrl { get; set; }
        public string Url { get; set; }
        public string WebPartId { get; set; }
        public int WebPartUniqueId { get; set; }
        public string WebPartName { get; set; }
        /// <summary>
        /// Unlike most site-scoped records, this one also carries ParentWebUrl and ImageUrl.
        /// </summary>
        public string ParentWebUrl { get; set; }
        public string ImageUrl { get; set; }
        public virtual List<CompareTargetWebPart> TargetedWebParts { get; set; }
    }
}
