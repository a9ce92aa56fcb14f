/*
 * Describes one compared node: job, optional unique id, node type, parent id, name, URL, id and a
 * list of difference strings, which starts null.
 */
using System;
using System.Collections.Generic;

namespace Pelvera.SPInsight.Core.Models
{
    public partial class ComparisonDetails
    {
        public int JobId { get; set; }
        public int? UniqueId { get; set; }
        public SPTreeNodeType Type { get; set; }
        public List<string> differences { get; set; }
        public int ParentUniqueId { get; set; }
        public string Name { get; set; }
        public string Url { get; set; }
        public string Id { get; set; }
    }
}
