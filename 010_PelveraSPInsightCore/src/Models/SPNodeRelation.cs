using System.Collections.Generic;

namespace Pelvera.SPInsight.Core.Models
{
    /// <summary>
    /// The entries (by UniqueId) found under one key of a compare job, e.g. the subwebs under a
    /// parent URL.
    /// </summary>
    public class SPNodeRelation<TKey>
    {
        public TKey Key { get; set; }
        public List<SPNodeEntry> Data { get; set; } = new List<SPNodeEntry>();
    }

    /// <summary>
    /// The list items or files found under one URL of a compare job.
    /// </summary>
    public class CompareListItemRelation : SPNodeRelation<string>
    {
    }

    /// <summary>
    /// One stored node row, known by its UniqueId.
    /// </summary>
    public class SPNodeEntry
    {
        public int UniqueId { get; set; }
    }

    /// <summary>
    /// A node of a job (web, list, list item, subweb): its id, its parent's id or URL, and its data.
    /// </summary>
    public class SPJobNode<T>
    {
        public string ID { get; set; }
        public string Parent { get; set; }
        public T Data { get; set; }
    }

    /// <summary>
    /// What a job holds for a list, list item or subweb: its URL, whether it exists on that side,
    /// and the rows under it.
    /// </summary>
    public class SPJobNodeContent
    {
        public string ServerRelativeUrl { get; set; }
        public bool Exists { get; set; }
        public List<SPNodeEntry> Data { get; set; } = new List<SPNodeEntry>();
    }
}
