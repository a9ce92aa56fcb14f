using System.Collections.Generic;
using System.ComponentModel.DataAnnotations.Schema;

namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    /// <summary>
    /// The bucket of one target web's content types during a compare, keyed "Name-ServerRelativeUrl";
    /// not stored.
    /// </summary>
    public partial class CompareTargetSiteContentType
    {
        [NotMapped]
        public string Key { get; set; }

        [NotMapped]
        public List<CompareSourceSiteContentType> Data { get; set; } = new List<CompareSourceSiteContentType>();
    }
}
