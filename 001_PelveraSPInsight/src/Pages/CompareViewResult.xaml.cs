/*
 * Shows a comparison result held in viewResultGrid and lets the user search it, filter it, export
 * it, mail it and publish it. Most actions expect the grid's first child to be a TreeListView
 * whose grdTree holds a TreeViewUserControl. The item selected in that tree gives the item type
 * for redraws and the node list handed to the Export, SendMail and Publish dialogs. Search works
 * on the TreeListView's WinForms details grid, resetting cell colours before marking matches. The
 * filter radio buttons set four category checkboxes and then ask the TreeListView to redraw; most
 * handlers catch exceptions and write the message to the error log.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Exporting;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Dialogs;
using Pelvera.SPInsight.UserControls;
using static Pelvera.Windows.Application.Logging.ErrorLog;
using System.Windows.Input;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for CompareViewResult.xaml
    /// </summary>
    public partial class CompareViewResult : Page
    {
        /// <summary>
        /// Used only by the publish action, which asks its liveCompareManager for the settings of
        /// this task.
        /// </summary>
        internal LiveCompare liveCompare;
        /// <summary>
        /// Passed to the export and mail dialogs, appended to the mail subject, and one of the
        /// three keys for the publish settings lookup.
        /// </summary>
        internal string taskName = "";
        /// <summary>
        /// Together with taskName and jobId, picks the LiveCompareSettings that publishButton_Click
        /// fetches.
        /// </summary>
        internal string taskType = "";
        /// <summary>
        /// Third key of the settings lookup in publishButton_Click; not read anywhere else here.
        /// </summary>
        internal string jobId = "";

        // The names the hub and the schedule page use for the grid the result tree goes in.
        internal Grid resultPanel { get { return viewResultGrid; } }
        internal Grid ResultPanel { get { return viewResultGrid; } }
        /// <summary>
        /// Stores the identifiers and defers building the filter list until the page's controls are
        /// loaded.
        /// </summary>
        public CompareViewResult(LiveCompare liveCompare, string taskName, string taskType, string jobId)
        {
            InitializeComponent();
            this.taskName = taskName;
            this.taskType = taskType;
            this.jobId = jobId;
            this.liveCompare = liveCompare;
            this.Loaded += new RoutedEventHandler(this.CompareViewResult_Loaded);
        }

        private void CompareViewResult_Loaded(object sender, RoutedEventArgs e)
        {
            this.LoadFilterConditions();
            // WPF raises Loaded again each time the page re-enters the visual tree, so the handler
            // detaches itself and the filter list is built only once.
            this.Loaded -= new RoutedEventHandler(this.CompareViewResult_Loaded);
        }

        /// <summary>
        /// Builds the three filter options with "Show all" preselected; the same three strings are
        /// the cases filterCondition_Checked switches on, so a renamed option would stop matching
        /// there.
        /// </summary>
        private void LoadFilterConditions()
        {
            List<FilterCondition> filterConditions = new List<FilterCondition>();
            FilterCondition showAllCondition = new FilterCondition();
            showAllCondition.IsSelected = true;
            showAllCondition.Name = "Show all";
            FilterCondition identicalCondition = new FilterCondition();
            identicalCondition.IsSelected = false;
            identicalCondition.Name = "Show identical values";
            FilterCondition differencesCondition = new FilterCondition();
            differencesCondition.IsSelected = false;
            differencesCondition.Name = "Show differences";
            filterConditions.Add(showAllCondition);
            filterConditions.Add(identicalCondition);
            filterConditions.Add(differencesCondition);
            this.filterListBox.ItemsSource = filterConditions;
        }

        /// <summary>
        /// Redraws the data for the currently selected tree item so the checkbox states take
        /// effect. With no selected item the property access throws and the exception is only
        /// logged.
        /// </summary>
        private void sourceOnlyCheckBox_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                if ((this.viewResultGrid.Children.Count > 0) && (this.viewResultGrid.Children[0] is TreeListView))
                {
                    TreeListView treeListView = this.viewResultGrid.Children[0] as TreeListView;
                    TreeViewUserControl treeViewUserControl = treeListView.grdTree.Children[0] as TreeViewUserControl;
                    TreeViewItemData treeViewItemData = treeViewUserControl.treeView.SelectedItem as TreeViewItemData;
                    treeListView.ShowData(treeViewItemData.TreeViewItemType, false);
                }
            }
            catch (Exception ex)
            {
                ActiveErrorLogWriter.WriteToLog("CompareviewResult", "sourceOnlyCheckBox_Click", ex.Message);
            }
        }

        /// <summary>
        /// Hides the clear button once the search box can no longer take focus.
        /// </summary>
        private void searchTextBox_FocusableChanged(object sender, System.Windows.DependencyPropertyChangedEventArgs e)
        {
            try
            {
                if (!this.searchTextBox.Focusable)
                {
                    this.clearSearchCrossButton.Visibility = Visibility.Collapsed;
                }
            }
            catch (Exception ex)
            {
                ActiveErrorLogWriter.WriteToLog("CompareViewResult", "TheField_FocusableChanged", ex.Message);
            }
        }

        /// <summary>
        /// Shows the clear button only while the box holds text; it runs on every selection change,
        /// including caret moves, so it stays in step with typing.
        /// </summary>
        private void searchTextBox_SelectionChanged(object sender, RoutedEventArgs e)
        {
            try
            {
                if (this.searchTextBox.Text.Length >= 1)
                {
                    this.clearSearchCrossButton.Visibility = Visibility.Visible;
                }
                else
                {
                    this.clearSearchCrossButton.Visibility = Visibility.Collapsed;
                }
            }
            catch (Exception ex)
            {
                ActiveErrorLogWriter.WriteToLog("CompareViewResult", "TheField_SelectionChanged", ex.Message);
            }
        }

        private void clearSearchCrossButton_Click(object sender, RoutedEventArgs e)
        {
            this.ClearSearch();
        }
        private void searchButton_Click1(object sender, RoutedEventArgs e)
        {
            this.FindSearch();
        }

        private void clearSearchCrossButton_Click1(object sender, RoutedEventArgs e)
        {}

        /// <summary>
        /// Enter runs the search and Escape clears it; all other keys are left to the text box.
        /// </summary>
        private void searchTextBox_KeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            if (e.Key == System.Windows.Input.Key.Return)
            {
                this.FindSearch();
            }
            else if (e.Key == System.Windows.Input.Key.Escape)
            {
                this.ClearSearch();
            }
        }

        /// <summary>
        /// Clears the search text and removes the highlights created by previous search.
        /// </summary>
        public void ClearSearch()
        {
            try
            {
                // The box is emptied first, so the clear button collapses through the
                // selection-change handler.
                this.searchTextBox.Clear();
                TreeListView treeListView = null;
                // If the first child is not a TreeListView, treeListView stays null and the colour
                // reset throws, which is caught and logged.
                if (this.viewResultGrid.Children.Count > 0 && this.viewResultGrid.Children[0] is TreeListView)
                {
                    treeListView = this.viewResultGrid.Children[0] as TreeListView;
                }
                RemoveHighlights(treeListView.ContainerDetailsGridView);
            }
            catch (Exception ex)
            {
                ActiveErrorLogWriter.WriteToLog("CompareViewResult", "ClearSearch", ex.Message);
            }
        }

        /// <summary>
        /// Resets all highlights before searching, so only matches for the current text stay
        /// coloured.
        /// </summary>
        internal void FindSearch()
        {
            try
            {
                TreeListView treeListView = null;
                if (this.viewResultGrid.Children.Count > 0 && this.viewResultGrid.Children[0] is TreeListView)
                {
                    treeListView = this.viewResultGrid.Children[0] as TreeListView;
                }
                RemoveHighlights(treeListView.ContainerDetailsGridView);
                // Empty search text leaves the grid fully reset and marks nothing.
                if (this.searchTextBox.Text != "")
                {
                    foreach (System.Windows.Forms.DataGridViewRow r in treeListView.ContainerDetailsGridView.Rows)
                    {
                        for (int i = 0; i < r.Cells.Count; i++)
                        {
                            // Matching is a case-insensitive substring test done by upper-casing
                            // both sides: "doc" matches a cell holding "My Docs". Cells with a
                            // null value are skipped.
                            if (r.Cells[i].Value != null && r.Cells[i].Value.ToString().ToUpper().Contains(this.searchTextBox.Text.ToUpper()))
                            {
                                r.Cells[i].Style.BackColor = System.Drawing.Color.Orange;
                                r.Cells[i].Style.ForeColor = System.Drawing.Color.White;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ActiveErrorLogWriter.WriteToLog("CompareViewResult", "FindSearch", ex.Message);
            }
        }

        /// <summary>
        /// Puts every cell of every row back to black text on white, which undoes the orange
        /// highlights from FindSearch. It walks the grid's column count for each row.
        /// </summary>
        private void RemoveHighlights(System.Windows.Forms.DataGridView dataGridView)
        {
            try
            {
                foreach (System.Windows.Forms.DataGridViewRow row in dataGridView.Rows)
                {
                    for (int i = 0; i < dataGridView.Columns.Count; i++)
                    {
                        row.Cells[i].Style.ForeColor = System.Drawing.Color.Black;
                        row.Cells[i].Style.BackColor = System.Drawing.Color.White;
                    }
                }
            }
            catch (Exception ex)
            {
                ActiveErrorLogWriter.WriteToLog("CompareViewResult", "Refresh", ex.Message);
            }
        }

        /// <summary>
        /// Opens the modal Export dialog for the selected item's node list in View mode, owned by
        /// the main window. With no selected item nothing opens.
        /// </summary>
        private void exportButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                Home mainWindow = (Home)System.Windows.Application.Current.MainWindow;
                TreeListView treeListView = this.viewResultGrid.Children[0] as TreeListView;
                TreeViewUserControl treeViewUserControl = treeListView.grdTree.Children[0] as TreeViewUserControl;
                TreeViewItemData treeViewItemData = treeViewUserControl.treeView.SelectedItem as TreeViewItemData;
                if (treeViewItemData != null)
                {
                    Export exportDialog = new Export(treeViewItemData.TreeNodeInformationList, treeViewItemData.TreeViewItemType, Core.Exporting.ExportType.View);
                    exportDialog.taskName = taskName;
                    exportDialog.Owner = mainWindow;
                    exportDialog.ShowDialog();
                }
            }
            catch (Exception ex)
            {
                ActiveErrorLogWriter.WriteToLog("CompareViewResult",
                                                              "exportButton_Click",
                                                              ex.Message);
            }
        }

        private void sourceOnly_Click(object sender, RoutedEventArgs e)
        {}

        private void notInSrc_Click(object sender, RoutedEventArgs e)
        {}

        /// <summary>
        /// Does the same redraw as the source-only checkbox, but first checks that the grid exists
        /// and holds a TreeListView. The checkbox states must already be set before this runs.
        /// </summary>
        private void ApplyFilterOption()
        {
            try
            {
                if (this.viewResultGrid != null && this.viewResultGrid.Children.Count > 0 &&
                    this.viewResultGrid.Children[0] is TreeListView)
                {
                    TreeListView treeListView = this.viewResultGrid.Children[0] as TreeListView;
                    TreeViewUserControl treeViewUserControl = treeListView.grdTree.Children[0] as TreeViewUserControl;
                    TreeViewItemData treeViewItemData = treeViewUserControl.treeView.SelectedItem as TreeViewItemData;
                    treeListView.ShowData(treeViewItemData.TreeViewItemType, false);
                }
            }
            catch (Exception ex)
            {
                ActiveErrorLogWriter.WriteToLog("CompareViewResult",
                                                              "ApplyFilterOption",
                                                              ex.Message);
            }
        }

        private void equal_Click(object sender, RoutedEventArgs e)
        {}
        private void different_Click(object sender, RoutedEventArgs e)
        {}

        private void emailButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // A null instance is treated as having no mail settings, so the server settings
                // dialog is shown first.
                Core.Models.ExportSettings exportHistory = Core.Models.ExportSettings.CreateInstance(false);
                if (exportHistory == null)
                {
                    Home mainWindow = System.Windows.Application.Current.MainWindow as Home;
                    MailServerSettings emailSettingDialog = new MailServerSettings();

                    emailSettingDialog.Owner = mainWindow;

                    emailSettingDialog.Activate();
                    emailSettingDialog.ShowDialog();
                }
                // Settings are read again after the dialog, so mailing continues only if that
                // dialog left usable settings behind; otherwise the click does nothing more.
                Core.Models.ExportSettings settings = Core.Models.ExportSettings.CreateInstance(false);
                if (settings != null)
                {
                    Home mainWindow = (Home)System.Windows.Application.Current.MainWindow;
                    TreeListView treeListView = this.viewResultGrid.Children[0] as TreeListView;
                    TreeViewUserControl treeViewUserControl = treeListView.grdTree.Children[0] as TreeViewUserControl;
                    TreeViewItemData treeViewItemData = treeViewUserControl.treeView.SelectedItem as TreeViewItemData;
                    if (treeViewItemData != null)
                    {
                        SendMail sendMailDialog = new SendMail(treeViewItemData.TreeNodeInformationList, treeViewItemData.TreeViewItemType, Core.Exporting.ExportType.View);
                        sendMailDialog.taskName = taskName;
                        // The fixed subject prefix is joined straight to taskName with no
                        // separator, so a task named "Weekly" yields a subject ending in
                        // "ManagerWeekly".
                        sendMailDialog.subjectTextBox.Text = "Dockit SharePoint Manager" + taskName;
                        sendMailDialog.Owner = mainWindow;
                        sendMailDialog.ShowDialog();
                    }
                }
            }
            catch (Exception ex)
            {
                ActiveErrorLogWriter.WriteToLog("CompareViewResult",
                                                              "sourceOnlyCheckBox_Click",
                                                              ex.Message);
            }


        }

        /// <summary>
        /// Publishing needs both a selected tree item and stored LiveCompareSettings for this task
        /// name, type and job id. If either is missing, no popup opens.
        /// </summary>
        private void publishButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                Home mainWindow = (Home)System.Windows.Application.Current.MainWindow;
                TreeListView treeListView = this.viewResultGrid.Children[0] as TreeListView;
                TreeViewUserControl treeViewUserControl = treeListView.grdTree.Children[0] as TreeViewUserControl;
                TreeViewItemData treeViewItemData = treeViewUserControl.treeView.SelectedItem as TreeViewItemData;
                if (treeViewItemData != null)
                {
                    LiveCompareSettings liveCompareSettings = this.liveCompare.liveCompareManager.GetLiveCompareSettings(taskName, taskType, jobId);
                    if (liveCompareSettings != null)
                    {
                        Pelvera.SPInsight.UserControls.Publish publishPopup = new Pelvera.SPInsight.UserControls.Publish(treeViewItemData.TreeNodeInformationList, treeViewItemData.TreeViewItemType, Core.Exporting.ExportType.View, liveCompareSettings);
                        publishPopup.Owner = mainWindow;
                        publishPopup.ShowDialog();
                    }
                }
            }
            catch (Exception ex)
            {
                ActiveErrorLogWriter.WriteToLog("CompareViewResult",
                                                              "publishButton_Click",
                                                              ex.Message);
            }
        }

        private void filterCondition_Checked(object sender, RoutedEventArgs e)
        {
            try
            {
                RadioButton radioButton = sender as RadioButton;
                // The switch reads the radio button's displayed text. Text matching no case leaves
                // the checkboxes unchanged, but the view is still redrawn.
                switch (radioButton.Content.ToString())
                {
                    case "Show all":
                        {
                            // "Show all" ticks all four categories: source only, not in source,
                            // equal and different.
                            this.sourceOnlyCheckBox.IsChecked = true;
                            this.notInSrcCheckBox.IsChecked = true;
                            this.equalCheckBox.IsChecked = true;
                            this.differentCheckBox.IsChecked = true;
                        }
                        break;
                    // Identical values means only the "Equal" box is ticked, and differences
                    // means every box except it; the box states are set before the redraw reads
                    // them.
                    case "Show identical values":
                        {
                            this.sourceOnlyCheckBox.IsChecked = false;
                            this.notInSrcCheckBox.IsChecked = false;
                            this.equalCheckBox.IsChecked = true;
                            this.differentCheckBox.IsChecked = false;
                        }
                        break;
                    case "Show differences":
                        {
                            this.sourceOnlyCheckBox.IsChecked = true;
                            this.notInSrcCheckBox.IsChecked = true;
                            this.equalCheckBox.IsChecked = false;
                            this.differentCheckBox.IsChecked = true;
                        }
                        break;
                }
                // Runs after the checkboxes are set, so the redraw sees the new category states.
                this.ApplyFilterOption();
            }
            catch (Exception ex)
            {
                ActiveErrorLogWriter.WriteToLog("CompareViewResult",
                                                              "filterCondition_Checked",
                                                              ex.Message);
            }
        }

        /// <summary>
        /// The filter popup closes as soon as the pointer leaves it.
        /// </summary>
        private void filterPopup_MouseLeave(object sender, System.Windows.Input.MouseEventArgs e)
        {
            this.filterPopup.IsOpen = false;
        }
    }
}
