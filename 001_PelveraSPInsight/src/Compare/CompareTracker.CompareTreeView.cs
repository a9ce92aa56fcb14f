/*
 * Loads tree view items for each node type recorded in the tracker's shared dictionarynodes map,
 * one type at a time on the WPF UI thread, then empties that map. A failure for one type is logged
 * and the loop moves on to the next.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        private async Task CompareTreeView()
        {
            try
            {
                Dictionary<SPTreeNodeType, string> keyValuePairs1 = new Dictionary<SPTreeNodeType, string>();
                // This reuses the shared field rather than copying it, so the Clear below empties
                // this.dictionarynodes itself.
                keyValuePairs1 = this.dictionarynodes;
                for (int index = 0; index < keyValuePairs1.Count; ++index)
                {
                    try
                    {
                        SPTreeNodeType type = ((IEnumerable<SPTreeNodeType>)keyValuePairs1.Keys.ToArray()).ToArray()[index];
                        // Awaiting the dispatcher operation waits for each load to finish on the
                        // UI thread before the next type is queued.
                        await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action((() => this.LoadTreeViewItems(this.treeViewUserControl.TreeTask.ItemsSource as List<TreeViewItemData>, type))));
                    }
                    catch (Exception ex)
                    {
                        // Catching inside the loop keeps one failing node type from skipping the
                        // rest.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackerManager", "CompareTreeView()", ex);
                    }
                }
                keyValuePairs1.Clear();
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackerManager", "CompareTreeView()", ex);
            }
        }
    }
}
