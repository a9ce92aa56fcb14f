/*
 * Clears, refreshes, expands and collapses the nodes of the tracker's tree grid view. Only
 * clearing hands the work to the control's UI thread when called from another thread, so callers
 * of the other helpers must already be on that thread.
 */
using System;
using System.Threading.Tasks;
using System.Windows;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {

        private void NodesClear()
        {
            if (_treeGridView.InvokeRequired)
            {
                // BeginInvoke queues ClearNodes and returns at once, so nodes may still exist
                // right after NodesClear.
                _treeGridView.BeginInvoke(
                    new Action(ClearNodes));
            }
            else
            {
                _treeGridView.Nodes.Clear();
            }
        }
        private void RefreshGridView()
        {
            _treeGridView.Refresh();
        }
        private void NodesToExpanded()
        {
            // Only the first root node is affected, and an empty grid does nothing.
            if (_treeGridView.Nodes.Count > 0)
                _treeGridView.Nodes[0].Expand();
        }
        private void NodesToCollapse()
        {
            if (_treeGridView.Nodes.Count > 0)
                _treeGridView.Nodes[0].Collapse();
        }

        private void AllNodesToExpanded()
        {
            // The node count is read once, before the first pass.
            for (int index = _treeGridView.Nodes.Count, nodeIndex = 0; nodeIndex < index; nodeIndex++)
            {
                _treeGridView.Nodes[nodeIndex].Expand();
            }
        }
        private void ClearNodes()
        {
            _treeGridView.Nodes.Clear();
        }
    }
}
