using System.Collections.Generic;
using Pelvera.SPInsight.Core.Compare.DataModels;

namespace Pelvera.SPInsight.Core.Models
{
    /// <summary>
    /// The results of one compare job: the differences found, the options the job ran with and
    /// the source-side content types, list items, files and subwebs they are matched against.
    /// </summary>
    public partial class ComparisonDetails
    {
        public List<ComparisonResult> ComparisonResults { get; set; } = new List<ComparisonResult>();
        public ComparisonOption ComparisonOption { get; set; } = new ComparisonOption();
        public List<CompareSourceSiteContentType> SourceSPWebContentTypes { get; set; } = new List<CompareSourceSiteContentType>();
        public List<CompareSourceSiteContentType> SourceSiteContentType { get; set; } = new List<CompareSourceSiteContentType>();
        public List<CompareTargetSiteContentType> TargetSiteContentType { get; set; } = new List<CompareTargetSiteContentType>();
        public List<CompareListItemRelation> SourceSPListItems { get; set; } = new List<CompareListItemRelation>();
        public List<CompareListItemRelation> SourceSPListFiles { get; set; } = new List<CompareListItemRelation>();
        public List<SPNodeRelation<string>> SourceSPListWebs { get; set; } = new List<SPNodeRelation<string>>();
        public List<string> NegatedOptions { get; set; } = new List<string>();
    }
}
