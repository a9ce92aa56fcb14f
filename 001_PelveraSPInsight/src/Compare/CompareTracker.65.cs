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
            // Off the UI thread the clear is posted asynchronously, so nodes may still exist when
            // this returns.
            if (uxTreeGridBase.InvokeRequired)
            {
                uxTreeGridBase.BeginInvoke(
                    new Action(ClearNodes));
            }
            else
            {
                uxTreeGridBase.Nodes.Clear();
            }
        }
        private void RefreshGridView()
        {
            uxTreeGridBase.Refresh();
        }
        private void NodesToExpanded()
        {
            if (uxTreeGridBase.Nodes.Count > 0)
                uxTreeGridBase.Nodes[0].Expand();
        }
        private void NodesToCollapse()
        {
            if (uxTreeGridBase.Nodes.Count > 0)
                uxTreeGridBase.Nodes[0].Collapse();
        }

        private void AllNodesToExpanded()
        {
            // The count is read once; adding nodes during the loop won't extend it.
            for (int index = uxTreeGridBase.Nodes.Count, nodeIndex = 0; nodeIndex < index; nodeIndex++)
            {
                uxTreeGridBase.Nodes[nodeIndex].Expand();
            }
        }
        private void ClearNodes()
        {
            uxTreeGridBase.Nodes.Clear();
        }
    }
}
