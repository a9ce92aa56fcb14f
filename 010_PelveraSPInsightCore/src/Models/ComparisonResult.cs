using System.Collections.Generic;

namespace Pelvera.SPInsight.Core.Models
{
    /// <summary>
    /// One difference of a compare job: the node (web, list, item, file...) it is about, whether it
    /// is a folder and missing on one side, and what may be edited for it.
    /// </summary>
    public class ComparisonResult
    {
        public string ID { get; set; }
        public int JobId { get; set; }
        public string Name { get; set; }
        public string Title { get; set; }
        public string Url { get; set; }
        public string ParentUrl { get; set; }
        public string Type { get; set; }
        public bool IsFolder { get; set; }
        public bool IsMissing { get; set; }
        public int DependentChildCount { get; set; }
        public bool EditableInPlace { get; set; }
        public List<string> EditableOptions { get; set; } = new List<string>();
        public List<string> NegatedOptionsInfo { get; set; } = new List<string>();
    }
}
