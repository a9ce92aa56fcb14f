/*
 * Event handlers for a result page that open the export and filter dialogs and manage the search
 * box's clear button. Export takes one of two paths: for inventory reports it exports the tree
 * node selected in the hosted inventory viewer, and for other reports it builds a report export
 * and settles which name to give it. The filter handler depends on the canOpenFilter and
 * isBackClick fields, which other code of the page sets, to decide whether a dialog opens and
 * whether it is a new one. The search handlers show or hide btnClearSearch by the length of the
 * reportSearchBox text, and DisposeView resets both. Each handler catches every exception and
 * writes only its message to the error log.
 */
namespace Pelvera.SPInsight.Pages
{
    using System;
    using System.Data.Common;
    using System.Threading;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Input;
    using System.Threading.Tasks;
    using Pelvera.SPInsight.Core;
    using Pelvera.SPInsight.Core.Models;
    using Pelvera.SPInsight.Dialogs;
    using Pelvera.SPInsight.Core.Exporting;
    using Pelvera.Windows.Management;
    using Pelvera.SPInsight.UserControls;
    using Pelvera.Windows.Application.Logging;
    
    #region ADMReportViewer
    public partial class ViewResult : Page
    {
        /// <summary>
        /// Shows a modal export dialog owned by ownerHome; the call returns only after the dialog
        /// closes, and any failure along the way is logged rather than shown to the user.
        /// </summary>
        private void exportButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                if (rpType == ReportType.Inventory)
                {
                    // The tree is reached by walking the visual layout: the first child of inventoryViewHost
                    // must be an InventoryViewForm, and the first child of its ModeContainer must
                    // be an InventoryViewerTreeView. If any step is missing or has another type,
                    // nothing is exported and no dialog opens.
                    if (inventoryViewHost.Children.Count > 0)
                    {
                        InventoryViewForm treeViewForm = inventoryViewHost.Children[0] as InventoryViewForm;

                        if (treeViewForm != null)
                        {
                            if (treeViewForm.ModeContainer.Children.Count > 0)
                            {
                                InventoryViewerTreeView treeView = treeViewForm.ModeContainer.Children[0] as InventoryViewerTreeView;

                                if (treeView != null)
                                {
                                    // The export targets whichever node is selected in the tree,
                                    // not necessarily the tree's top node.
                                    TreeViewItemData rootItem = treeView.InventoryTree.SelectedItem as TreeViewItemData;
                                    // A node without a parent is sent with parent id 0; for
                                    // example, a selected node whose CurrentParent has UniqueId 17
                                    // sends 17 instead.
                                    int parentNodeId = 0;

                                    if (rootItem.CurrentParent != null)
                                    {
                                        parentNodeId = rootItem.CurrentParent.UniqueId.Value;
                                    }

                                    // Tree node exports pass the node's type, job, container flag
                                    // and id, plus the parent id worked out above, so the dialog
                                    // gets both the node and where it sits.
                                    Export interactv_ExportWindow = new Export(rootItem.NodeType, rootItem.JobId, ExportType.TreeNode, rootItem.IsContainer, rootItem.UniqueId, parentNodeId);                                
                                    // Setting the owner before ShowDialog keeps the dialog modal
                                    // over the home window and in front of it.
                                    interactv_ExportWindow.Owner = ownerHome;
                                    interactv_ExportWindow.Activate();
                                    interactv_ExportWindow.ShowDialog();
                                }
                            }
                        }
                    }
                }
                else
                {
                    // The report export is created with currentReportName, but every branch of the
                    // chain below assigns ReportName again before the dialog opens.
                    Export export = new Export(ExportType.Report, currentReportName, resultJobId, this);

                    // Report name precedence: a non-empty objModelReportProperties.TaskName, then currentReportName when
                    // objModelReportProperties exists but has an empty task name, then the run selected in
                    // the history list,
                    // then reportTaskName, and finally currentReportName.
                    if (objModelReportProperties != null)
                    {
                        if (objModelReportProperties.TaskName != "")
                        {
                            export.ReportName = objModelReportProperties.TaskName;
                        }
                        else
                        {
                            export.ReportName = currentReportName;
                        }
                    }
                    else if (FromMyDashboard != null && FromMyDashboard.historyBox.SelectedItem != null)
                    {
                        // The cast expects the history list to hold ListBoxHistoryModel entries;
                        // any other item type throws and ends the click in the catch block without
                        // a dialog.
                        export.ReportName = ((ListBoxHistoryModel)FromMyDashboard.historyBox.SelectedItem).TaskName;
                    }
                    else if (reportTaskName != "")
                    {
                        export.ReportName = reportTaskName;
                    }
                    else
                    {
                        export.ReportName = currentReportName;
                    }

                    export.Owner = ownerHome;
                    export.Activate();
                    export.ShowDialog();
                }
            }
            catch (Exception ex)
            {
                // Only the exception message is logged; the stack trace is not kept.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "exportButton_Click", ex.Message);
            }
        }

        private void ScrollViewer_ScrollChanged(object sender, ScrollChangedEventArgs e)
        {            
        }
        
        #region Filter
        /// <summary>
        /// Opens the filter window as a modal dialog over the application's main window.
        /// </summary>
        private void customFilter_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // canOpenFilter is cleared before the dialog opens, so this dialog opens only while the flag
                // is still true. Further clicks do nothing until other code sets it to true again.
                if (canOpenFilter == true)
                {
                    // When isBackClick is true, the existing filterDialog is reused, which keeps the filter
                    // window from the earlier open.
                    if (!isBackClick)
                    {
                        this.filterDialog = new FilterWindow(this);
                    }

                    this.canOpenFilter = false;

                    // If the main window is not a Home, the cast gives null and the dialog opens
                    // with no owner.
                    Home Current = Application.Current.MainWindow as Home;

                    this.filterDialog.Owner = Current;
                    this.filterDialog.Activate();
                    // ShowDialog blocks here until the filter window closes, and this method does
                    // not set canOpenFilter back to true afterwards.
                    this.filterDialog.ShowDialog();
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "customFilter_Click", ex.Message);
            }
        }
        #endregion

        #region TextBox events
        private void TheField_KeyDown(object o, KeyEventArgs e)
        {
            try
            {
                if (e.Key == Key.Return)
                {
                    ThreadStart job = delegate
                    {
                        try
                        {                            
                        }
                        catch (Exception)
                        {

                        }
                    };
                    Task.Run(() => job());
                }
                else if (e.Key == Key.Escape)
                {
                    // Escape clears the search exactly as the close button does.
                    DisposeView();
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "TheField_KeyDown", ex.Message);
            }
        }

        private void TheField_GotFocus(object sender, RoutedEventArgs e)
        {
            try
            {
                // Needs at least two characters: with one character the clear button keeps
                // whatever visibility it had, while two or more make it visible.
                if (reportSearchBox.Text.Length > 1)
                {
                    btnClearSearch.Visibility = Visibility.Visible;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "TheField_GotFocus", ex.Message);
            }
        }

        private void TheField_LostFocus(object sender, RoutedEventArgs e)
        {
        }

        private void TheField_SelectionChanged(object sender, RoutedEventArgs e)
        {
            try
            {
                // Runs on each selection change in the box, so the button follows the text: any
                // text shows it and an empty box collapses it.
                if (reportSearchBox.Text.Length >= 1)
                {
                    btnClearSearch.Visibility = Visibility.Visible;
                }
                else
                {
                    btnClearSearch.Visibility = Visibility.Collapsed;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "TheField_SelectionChanged", ex.Message);
            }
        }

        /// <summary>
        /// Close button of the search box; it only clears the search text and hides the clear
        /// button, and nothing here closes the page.
        /// </summary>
        private void closeButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                DisposeView();
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "closeButton_Click", ex.Message);
            }
        }

        /// <summary>
        /// Closes the search: clears the search text and hides the clear button.
        /// </summary>
        private void DisposeView()
        {
            reportSearchBox.Text = "";
            btnClearSearch.Visibility = Visibility.Collapsed;
        }

        private void TheField_FocusableChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            try
            {
                // When the search box stops accepting focus the clear button is hidden; becoming
                // focusable again does not show it, which waits for the next focus or selection
                // change.
                if (!reportSearchBox.Focusable)
                {
                    btnClearSearch.Visibility = Visibility.Collapsed;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "TheField_FocusableChanged", ex.Message);
            }
        }
        #endregion
    }
#endregion
}
