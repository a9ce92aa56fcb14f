using System.Collections.Generic;
using System.Linq;
using Pelvera.SPInsight.Core.Models;

namespace Pelvera.SPInsight.Compare
{
    /// <summary>
    /// Which kinds of editable components a set of compare results holds.
    /// </summary>
    public class SPCompareEditableComponents
    {
        public bool IncludeContentTypes { get; set; }
    }

    public static class CompareManager
    {
        /// <summary>
        /// Content types are included when any result is a content type.
        /// </summary>
        public static SPCompareEditableComponents GetComparableResultComponents(IEnumerable<ComparisonResult> results)
        {
            return new SPCompareEditableComponents
            {
                IncludeContentTypes = results != null && results.Any(r => r.Type == GlobalConstants.SPContentTypeType)
            };
        }
    }
}
