/*
 * Source-side list web part record keyed by uniqueId. It stores the list identity and the web
 * part's id, unique id and name.
 */
using System.Collections.Generic;
using System.Data.Entity.ModelConfiguration;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    /// <summary>
    /// Unlike the other list-scoped source records here, it has no ParentWebUrl or ImageUrl column.
    /// </summary>
    public class CompareSourceListWebPart
    {
        [Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int ListUniqueId { get; set; }
        public string ListId { get; set; }
        public string ListName { get; set; }
        public string ListUrl { get; set; }
        public string ListWebPartId { get; set; }
        public int ListWebPartUniqueId { get; set; }
        public string ListWebPartName { get; set; }
        public virtual List<CompareTargetListWebPart> TargetedLisWebParts { get; set; }
    }
}
