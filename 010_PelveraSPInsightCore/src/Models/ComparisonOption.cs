using System.Collections.Generic;

namespace Pelvera.SPInsight.Core.Models
{
    /// <summary>
    /// The options a compare job runs with: the webs it is limited to (none: every web), how
    /// attribute differences may be edited, and whether missing nodes are left without sync action.
    /// </summary>
    public class ComparisonOption
    {
        public List<string> WebFilter { get; set; } = new List<string>();
        public string AttributeDifferenceOptions { get; set; }
        public bool SyncNoAction { get; set; }
    }
}
