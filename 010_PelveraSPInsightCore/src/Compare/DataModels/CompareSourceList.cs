/*
 * Source-side list record, keyed by uniqueId and grouped by jobId. TargetedLists holds the
 * CompareTargetList rows that refer back through SourceList, so Entity Framework relates one
 * source list to many target lists.
 */
using System.Collections.Generic;
using System.Data.Entity.ModelConfiguration;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareSourceList
    {
        [Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int ListUniqueId { get; set; }
        public string ListId { get; set; }
        public string Title { get; set; }
        public string Url { get; set; }
        public string ParentWebUrl { get; set; }
        public string ImageUrl { get; set; }
        public virtual List<CompareTargetList> TargetedLists { get; set; }
    }
}
