using System.Collections.Generic;
using System.ComponentModel.DataAnnotations.Schema;
using Pelvera.SPInsight.Core.Compare.DataModels;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    /// <summary>
    /// The content types of the web, as a compare loads them; not stored.
    /// </summary>
    public partial class Web
    {
        [NotMapped]
        public List<CompareSourceSiteContentType> SPWebContentTypes { get; set; }
    }
}
