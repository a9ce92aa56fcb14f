using System;
using System.Threading.Tasks;
using System.Windows;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {

        /// <summary>
        /// Shows the tracker detail on the WPF dispatcher first, then runs the load on a pool
        /// thread so the UI stays responsive; load failures are logged, not rethrown.
        /// </summary>
        private async Task LoadTracker()
        {
            await Application.Current.Dispatcher.BeginInvoke(new Action(ShowTrackerDetail));

            try
            {
                // The Func<Task> overload unwraps the inner task, so this await covers the whole
                // async load and its exceptions reach the catch below.
                await Task.Run(new Func<Task>(LoadTrackerObjectsAsync));
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackBase", "LoadTracker()", ex);
            }
        }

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
