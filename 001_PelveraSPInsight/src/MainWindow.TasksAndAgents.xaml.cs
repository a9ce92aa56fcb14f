/*
 * Deletes the tasks selected in the member list, refreshes the window, and finds the connect-agent
 * tab to reload its agents. UI reads and writes go through the dispatcher and are awaited, so each
 * finishes before the next step runs on the calling thread. Tasks are deleted by name through a
 * new TaskManagerBase, then the snapshots are reloaded.
 */
#region Using Namespace

using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using System.Drawing;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms;
using System.Windows.Media;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.UserControls;
using Application = System.Windows.Application;
using Brushes = System.Windows.Media.Brushes;
using ComboBox = System.Windows.Controls.ComboBox;
using FontFamily = System.Windows.Media.FontFamily;
using MessageBox = System.Windows.MessageBox;
using Timer = System.Threading.Timer;
using Information = Pelvera.SPInsight.Core.Models.TaskViewModel;
#endregion

namespace Pelvera.SPInsight
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow :  IActions
    {
        public async Task LoadAllTasks()
        {
            // The select-all handler runs first, so the selection read below holds what it
            // selected.
            await Application.Current.Dispatcher.BeginInvoke(new Action(() => btnSelectAll_Click("", null)));
            var taskManager = new TaskManagerBase();
            var tempList = new List<Information>();
            var selectedList = new List<Information>();

            // The list is detached from its source before tasks are deleted, so it never shows
            // removed entries; the selected tasks are taken from it first.
            await Dispatcher.BeginInvoke(new Action(() => selectedList = memberList.SelectedItems.OfType<Information>().ToList()));
            await Dispatcher.BeginInvoke(new Action(() => memberList.ItemsSource = null));

            // Deletion runs on the calling thread, one task name at a time, after the list is
            // detached.
            foreach (var group in selectedList)
            {
                taskManager.DeleteTask(group.TaskName);
                tempList.Remove(group);
            }

            // Only the wording depends on activeTaskCount, which this method does not change: 1
            // gives "1 task to be executed.", 3 gives "3 tasks to be executed."
            await Dispatcher.BeginInvoke(new Action(() => tasklabel.Content = (activeTaskCount == 1 ?
                activeTaskCount + " task to be executed.         Added Task"
                : activeTaskCount + " tasks to be executed.         Added Task")));

            // The selection is cleared before the snapshots reload.
            await Application.Current.Dispatcher.BeginInvoke(new Action(() => btnUnselectAll_Click("", null)));

            LoadAllSnapshot();



        }

        public async Task LoadConnectedAgents()
        {
            // Any exception, including a tab Tag that is not an ActionType, is caught and dropped.
            try
            {
                TabItem AgentItem = null;
                await Dispatcher.BeginInvoke(new Action(() =>
                {
                    foreach (TabItem tabItem in taskTabs.Items)
                    {
                        // Every tab is checked, so when several carry the ConnectAgent tag the
                        // last one is used.
                        if (tabItem.Tag != null && (ActionType)tabItem.Tag == ActionType.ConnectAgent)
                        {
                            AgentItem = tabItem;
                        }
                    }
                    // If no tab matches, AgentItem is null and agentConnect is left null.
                    agentConnect = AgentItem != null ? AgentItem.Content as AgentConnect : null;
                }));
                // The control's reload runs on the calling thread, outside the dispatcher call.
                if (agentConnect != null) agentConnect.LoadConnectedAgents();
            }
            catch (Exception)
            {

            }
        }
    }

}
