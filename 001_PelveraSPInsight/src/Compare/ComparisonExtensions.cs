using Pelvera.SPInsight.Core;
using System.Collections.Generic;
using System.Linq;

namespace Pelvera.SPInsight.Compare
{
    /// <summary>
    /// The nodes one tree of a compare has and the other lacks.
    /// </summary>
    public class TreeViewNodeDifference
    {
        public List<TreeViewItemData> NodesAddedList { get; set; } = new List<TreeViewItemData>();
        public List<TreeViewItemData> NodeDeletedList { get; set; } = new List<TreeViewItemData>();
        public bool NodesAdded { get { return NodesAddedList.Count > 0; } }
        public bool NodeDeleted { get { return NodeDeletedList.Count > 0; } }
    }

    public static class ComparisonExtensions
    {
        /// <summary>
        /// Walks both trees and matches nodes by type, url and title: a node found only in the new
        /// tree is added, one found only in the old tree is deleted.
        /// </summary>
        public static TreeViewNodeDifference Difference(IEnumerable<TreeViewItemData> oldNodes, IEnumerable<TreeViewItemData> newNodes)
        {
            List<TreeViewItemData> oldAll = Flatten(oldNodes).ToList();
            List<TreeViewItemData> newAll = Flatten(newNodes).ToList();
            HashSet<string> oldKeys = new HashSet<string>(oldAll.Select(Key));
            HashSet<string> newKeys = new HashSet<string>(newAll.Select(Key));
            TreeViewNodeDifference difference = new TreeViewNodeDifference();
            difference.NodesAddedList.AddRange(newAll.Where(n => !oldKeys.Contains(Key(n))));
            difference.NodeDeletedList.AddRange(oldAll.Where(n => !newKeys.Contains(Key(n))));
            return difference;
        }

        private static IEnumerable<TreeViewItemData> Flatten(IEnumerable<TreeViewItemData> nodes)
        {
            if (nodes == null)
                yield break;
            foreach (TreeViewItemData node in nodes)
            {
                if (node == null)
                    continue;
                yield return node;
                foreach (TreeViewItemData child in Flatten(node.Children))
                    yield return child;
            }
        }

        private static string Key(TreeViewItemData node)
        {
            return node.TreeViewItemType + "|" + node.Url + "|" + node.Title;
        }
    }
}
