/*
 * Event handlers for the main window's tab pages, start screen, license panel and help links.
 * Several of them open tabs in taskTabs: the snapshot runner tab wraps the shared _snaphotRunner
 * control and is found by its ActionType tag, while the SQL settings tab is found by its Name.
 * Other handlers act on the task selected in savedTaskList, passing it to RunNowTask, EditTask or
 * DeleteSelectedTask. The rest show or hide the log pane by reweighting taskPaneGrid's star
 * columns, and fill license text from Product. LoadLicenseInformation fills the path fields before
 * it calls ShowLicenseInformation.
 */
using Microsoft.Owin.Hosting;
using Microsoft.SharePoint.Client;
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;
using System.Xml.Linq;
using Pelvera.SPInsight.Common;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Properties;
using Pelvera.SPInsight.UserControls;
using Pelvera.Windows.Application;
using Pelvera.Windows.Application.Logging;
using Pelvera.Windows.Application.Usage;
using Pelvera.SPInsight.Core.Common;

namespace Pelvera.SPInsight
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>

    public partial class MainWindow : Window, IActions, IDisposable
    {
        #region TabPage Controls

        /// <summary>
        /// The snapshot runner tab takes two clicks to appear. The first click finds no tab tagged
        /// SnapshotTaskRunner, so it builds one collapsed and unselected. A later click finds that
        /// tab and shows and selects it, so the shared runner control is never put into a second
        /// tab.
        /// </summary>
        private void SendSnapshot_Click(object sender, MouseButtonEventArgs e)
        {


            try
            {
                TabItem snapshot = null;
                foreach (TabItem item in taskTabs.Items)
                {
                    // Untagged tabs are skipped by the null check. A non-null Tag that is not an
                    // ActionType makes the cast throw, and the outer catch absorbs that exception.
                    if (item.Tag != null && (ActionType)item.Tag == ActionType.SnapshotTaskRunner)
                    {
                        snapshot = item;
                        break;
                    }
                }

                if (snapshot != null)
                {
                    snapshot.IsSelected = true;
                    snapshot.Visibility = Visibility.Visible;
                }
                else
                {

                    DockPanel dpHeader = null;
                    TextBlock tbHeader = null;
                    CloseButton btnClose = null;
                    dpHeader = new DockPanel();
                    dpHeader.HorizontalAlignment = HorizontalAlignment.Center;

                    dpHeader.VerticalAlignment = VerticalAlignment.Center;
                    tbHeader = new TextBlock();
                    tbHeader.VerticalAlignment = VerticalAlignment.Bottom;


                    btnClose = new CloseButton(this);
                    // The header TextBlock is tagged ViewSnapShot, but the lookup above matches
                    // only the TabItem's own Tag, so this value plays no part in finding the tab
                    // again.
                    tbHeader.Text = "SnapShot Task Runner ";
                    tbHeader.Tag = ActionType.ViewSnapShot;
                    dpHeader.Children.Add(tbHeader);
                    dpHeader.Children.Add(btnClose);

                    TabItem SnapshotTaskRunner = new TabItem();
                    // The same _snaphotRunner instance serves as content every time, so the
                    // runner's state carries over between showings of the tab.
                    SnapshotTaskRunner.Content = _snaphotRunner;
                    SnapshotTaskRunner.Header = dpHeader;
                    SnapshotTaskRunner.Visibility = Visibility.Collapsed;

                    SnapshotTaskRunner.IsSelected = false;

                    SnapshotTaskRunner.Name = "snapShotTaskRunner";

                    // This tag is what the search loop matches on later clicks; changing it would
                    // make each click add another tab.
                    SnapshotTaskRunner.Tag = ActionType.SnapshotTaskRunner;



                    taskTabs.Items.Add(SnapshotTaskRunner);

                }
            }
            catch (Exception)
            {

            }

        }

        private void tabctrl_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {

        }
        private void SendSnapShotTree_Click(object sender, MouseButtonEventArgs e)
        {
        }
        private void ViewSnapshotTaskNode_Click(object sender, RoutedEventArgs e)
        {
            try
            {

                // RunNowTask gets the selected task's name, tag and description, in that order.
                // Nothing runs when no item is selected.
                if (savedTaskList.SelectedItem != null)
                {
                    TaskViewModel objTask = savedTaskList.SelectedItem as TaskViewModel;
                        string TaskName = objTask.TaskName;

                        string Tag = objTask.Tag;

                        string TaskDesc = objTask.TaskDescription;
                        RunNowTask(TaskName, Tag, TaskDesc);
                }

            }
            catch (Exception ex)
            {


            }

        }

        private void GwmbtnEditTask_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                TaskViewModel objTask = savedTaskList.SelectedItem as TaskViewModel;
                if (objTask != null)
                {
                    // Stores the selected task name in _taskName before EditTask runs.
                    _taskName = objTask.TaskName;
                    TaskType typeOfTask;
                    // Only the exact tag "T101" selects TaskType.T101. Any other tag, including
                    // null or "T301", falls to T301. For example, Tag "X" opens the editor as a
                    // T301 task.
                    if (objTask.Tag == "T101")
                    {
                        typeOfTask = TaskType.T101;
                    }
                    else
                    {
                        typeOfTask = TaskType.T301;
                    }
                    EditTask(objTask.TaskName, typeOfTask);
                }
            }
            catch (Exception)
            {

            }
        }

        private void btnDeleteTask_Click(object sender, RoutedEventArgs e)
        {

            try
            {
                // Removal goes ahead only on Yes. It is skipped when nothing is selected.
                if (CloseAction("Are you sure that you want to remove task?") == MessageBoxResult.Yes)
                {
                    if (savedTaskList.SelectedItems.Count > 0)
                    {
                        // Deletion runs on the thread pool and the handler returns at once, so
                        // exceptions thrown inside DeleteSelectedTask never reach this catch
                        // block.
                        Task.Run(async () => await DeleteSelectedTask());
                    }
                }
            }
            catch (Exception)
            {


            }
        }

        /// <summary>
        /// Each click builds a fresh SqlSettingsView. If a tab named "Sqlsettings" already exists,
        /// it is removed and the new tab is appended at the end of the list. Any unsaved state in
        /// the earlier view is therefore dropped and not restored.
        /// </summary>
        private void CsvFileLocationBrowse_Click(object sender, RoutedEventArgs e)
        {
            DockPanel dpHeader = null;
            TextBlock tbHeader = null;
            dpHeader = new DockPanel();
            dpHeader.VerticalAlignment = VerticalAlignment.Center;
            dpHeader.HorizontalAlignment = HorizontalAlignment.Stretch;

            tbHeader = new TextBlock();
            tbHeader.VerticalAlignment = VerticalAlignment.Bottom;

            CloseButton btnClose = new CloseButton(this);
            btnClose.HorizontalAlignment = HorizontalAlignment.Right;
            tbHeader.Text = "SQL Settings     ";
            tbHeader.Tag = ActionType.SqlSettings;

            dpHeader.Children.Add(tbHeader);

            dpHeader.Children.Add(btnClose);

            SqlSettingsView settingsView = new SqlSettingsView(this);

            TabItem ucWorkspace = new TabItem();
            ucWorkspace.Content = settingsView;
            ucWorkspace.Header = dpHeader;
            ucWorkspace.Visibility = Visibility.Visible;

            ucWorkspace.IsSelected = true;


            ucWorkspace.Name ="Sqlsettings";


            Boolean check = false;
            TabItem oldtb = null;
            // The loop stops at the first tab whose Name matches. The else branch only resets
            // check before that match, so check ends true exactly when oldtb is set.
            foreach (TabItem temp in taskTabs.Items)
            {
                if (temp.Name == ucWorkspace.Name)
                {
                    check = true;
                    oldtb = temp;
                    break;

                }
                else
                {
                    check = false;
                }
            }
            if (check)
            {

                taskTabs.Items.Remove(oldtb);
                taskTabs.Items.Add(ucWorkspace);

            }
            else
            {

                taskTabs.Items.Add(ucWorkspace);
            }

        }

        /// <summary>
        /// Hides the log pane and its header and splitter, and hands all star width to the task
        /// column.
        /// </summary>
        private void btnFLAbout_Checked(object sender, RoutedEventArgs e)
        {
            logPaneGrid.Visibility = Visibility.Collapsed;
            logHeaderBorder.Visibility = Visibility.Collapsed;
            logHeaderGrid.Visibility = Visibility.Collapsed;
            logSplitter.Visibility = Visibility.Collapsed;
            // Column index 2 is read below, so the resize is skipped when the grid has fewer than
            // three columns. The visibility changes above still apply.
            if (taskPaneGrid.ColumnDefinitions.Count > 2)
            {
                // Star weights of 100 and 0 give column 0 all of the star space. MinWidth is
                // cleared because a nonzero minimum would keep column 2 visible.
                taskPaneGrid.ColumnDefinitions[0].Width = new GridLength(100, GridUnitType.Star);
                taskPaneGrid.ColumnDefinitions[2].Width = new GridLength(0, GridUnitType.Star);
                taskPaneGrid.ColumnDefinitions[2].MinWidth = 0;
            }
        }

        /// <summary>
        /// Brings back the log pane and the split that btnFLAbout_Checked removes. Star weights of
        /// 78.5 and 21.5 divide the star space in that ratio, and column 2 never shrinks below 140
        /// device-independent units.
        /// </summary>
        private void BuyNow_Checked(object sender, RoutedEventArgs e)
        {
            logPaneGrid.Visibility = Visibility.Visible;
            taskPaneGrid.ColumnDefinitions[0].Width = new GridLength(78.5, GridUnitType.Star);
            taskPaneGrid.ColumnDefinitions[2].Width = new GridLength(21.5, GridUnitType.Star);
            taskPaneGrid.ColumnDefinitions[2].MinWidth = 140;
            logHeaderGrid.Visibility = Visibility.Visible;
            logHeaderBorder.Visibility = Visibility.Visible;
            logSplitter.Visibility = Visibility.Visible;
        }


        private void tsbtnClose_Click(object sender, EventArgs e)
        {
            System.Windows.Application.Current.Shutdown();
        }

        private void btnActAbout_Checked(object sender, RoutedEventArgs e)
        {
            // Swaps the start screen for the main grid; the reverse swap is not done by this
            // handler.
            startScreen.Visibility = Visibility.Collapsed;
            mainWindowGrid.Visibility = Visibility.Visible;
        }

        private void lstActions_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            ListBox lstbx = (ListBox)sender;
            // The switch keys on the Name of the selected ListBoxItem. Any name other than the
            // three cases changes nothing. "Help" also collapses glx, which "Account" leaves
            // untouched.
            switch (((ListBoxItem)lstbx.SelectedItem).Name)
            {
                case "Account":
                    accountPanel.Visibility = Visibility.Visible;
                    helpPanel.Visibility = Visibility.Collapsed;
                    break;

                case "Help":
                    helpPanel.Visibility = Visibility.Visible;
                    accountPanel.Visibility = Visibility.Collapsed;
                    glx.Visibility = Visibility.Collapsed;
                    break;

                case "Exit":
                    System.Windows.Application.Current.Shutdown();
                    break;
            }
        }
        private void LoadLicenseInformation()
        {
            try
            {
                programFilesPathText.Text = TaskManagerBase.ProgramFilesPath;
                userDataPathText.Text = TaskManagerBase.CommonUserDataPath;
                copyrightText.Text = Product.CopyRight;
                ShowLicenseInformation();
            }
            catch (Exception ex)
            {

                ErrorLog.ActiveErrorLogWriter.WriteToLog("MainWindow", "LoadLicenseInformation", ex.Message);
            }
        }
        /// <summary>
        /// The branches are tried in order, and the first match sets the text. A missing or blank
        /// license type is checked first. Because the expiry check comes next, an expired license
        /// of any named type shows the expiry message instead of its type-specific text. An
        /// Evaluation Copy leaves Pqbo2Z as it was, and an unknown type changes no field.
        /// </summary>
        private void ShowLicenseInformation()
        {
            try
            {
                // Trim makes a type made only of spaces count as missing, the same as null or
                // empty.
                if (Product.LicenseType == null || string.IsNullOrEmpty(Product.LicenseType.Trim()))
                {
                    Pqbo2Z.Text = string.Empty;
                    gly.Text = "Unable to retrieve license information from the license files.";
                    glz.Text = "Please uninstall and reinstall the application or contact technical support at support@vendor.example with the product name and version for more information.";
                }
                else if (Product.IsEvalPeriodExpired)
                {
                    Pqbo2Z.Text = string.Empty;
                    gly.Text = Product.LicenseType + "(Your " + Product.LicenseDisplayName + " has expired.)";
                    glz.Text = "Please purchase the product to continue using the software by clicking the 'Purchase' button." + Environment.NewLine + "Click 'Change Product key' to activate the product if you have the valid license.";
                }
                else if (Product.LicenseType == "Multi License" || Product.LicenseType == "Single License" || Product.LicenseType == "NFR License")
                {
                    if (Product.LicenseType == "NFR License")
                    {
                        // The day counts are joined into the text as they are. For example,
                        // EvalNthDay 5 and EvalTotalPeriod 30 give "NFR License(You are on day 5
                        // of your 30 day evaluation period.)", with no space before the
                        // parenthesis.
                        gly.Text = Product.LicenseType + "(You are on day " + Product.EvalNthDay + " of your " + Product.EvalTotalPeriod + " day evaluation period.)";
                    }
                    else
                    {
                        gly.Text = Product.LicenseType;
                    }
                    Pqbo2Z.Text = Product.CustomerName;
                    glz.Text = Product.LicenseDescription;
                }
                else if (Product.LicenseType == "Consulting License")
                {
                    if (!Product.IsEvalPeriodStarted)
                    {
                        gly.Text = Product.LicenseType + "Your " + Product.LicenseDisplayName + " usage period has not yet started. (" + Product.ValidFromDisplayName + ": " + Product.ValidFromDate + ")";
                        Pqbo2Z.Text = Product.CustomerName;
                        glz.Text = Product.LicenseDescription;
                    }
                    if (Product.IsEvalPeriodExpired)
                    {
                        Pqbo2Z.Text = string.Empty;
                        gly.Text = Product.LicenseType + "(Your " + Product.LicenseDisplayName + " has expired (" + Product.ValidUntilDisplayName + ": " + Product.ValidUntilDate + ").";
                        glz.Text = "Please purchase the product to continue using the software." + Environment.NewLine + "Click 'Change Product key' to activate the product if you have the valid license.";
                    }
                    else
                    {
                        // The embedded "\r\n" puts the valid-until date on its own line inside the
                        // parentheses.
                        gly.Text = Product.LicenseType + "( " + Product.ValidFromDisplayName + ": " + Product.ValidFromDate + "\r\n" + Product.ValidUntilDisplayName + ": " + Product.ValidUntilDate + ")";
                        Pqbo2Z.Text = Product.CustomerName;
                        glz.Text = Product.LicenseDescription;
                    }
                }
                else if (Product.LicenseType == "Evaluation Copy")
                {
                    gly.Text = Product.LicenseDisplayName + "(You are on day " + Product.EvalNthDay + " of your " + Product.EvalTotalPeriod + " day evaluation period.)";
                    // The export cap comes from EvalRestrictor.MaximumAllowedFilesCount, so the
                    // text always matches the limit that class holds.
                    glz.Text = Product.LicenseDescription + " You can export only " + EvalRestrictor.MaximumAllowedFilesCount + " items from Sharepoint lists to file system during the " + Product.EvalTotalPeriod + "-day evaluation period (whichever limit comes first).";
                }
            }
            catch (Exception ex)
            {
                // A failure at any point replaces gly and glz with the error. Pqbo2Z keeps
                // whatever text it had.
                gly.Text = "The following error occurred while loading license information.";
                glz.Text = ex.Message;
            }
        }

        private void BtnHelp_Click(object sender, RoutedEventArgs e)
        {
            // Process.Start with a web address launches the system's default browser through the
            // shell; the next three handlers work the same way.
            System.Diagnostics.Process.Start("http://www.vendor.example/resources/onlinehelp");
        }


        private void btnContactUs_Click(object sender, RoutedEventArgs e)
        {
            System.Diagnostics.Process.Start("http://www.vendor.example/contact-us.htm");
        }

        private void btnBuyNow_Click(object sender, RoutedEventArgs e)
        {
            System.Diagnostics.Process.Start("http://www.vendor.example/products");
        }

        private void btnUserManual_Click(object sender, RoutedEventArgs e)
        {
            System.Diagnostics.Process.Start("http://www.vendor.example/resources/usermanuals");
        }








        private void btnBackupFolder_Click(object sender, RoutedEventArgs e)
        {
        }

        private void BtnGeneralSettingsClose_Click(object sender, RoutedEventArgs e)
        {
        }


        private void CboxViewNodes_Checked(object sender, RoutedEventArgs e)
        {
        }


        private void MainWindowControl_Closed(object sender, EventArgs e)
        {
        }

        private void MainWindow_ContentRendered(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// Temp file cleanup is started without waiting. The catch only covers starting the task,
        /// not failures inside TempFileDeletion.
        /// </summary>
        private void MainWindow_Unloaded(object sender, RoutedEventArgs e)
        {
            try
            {
                Task.Run(async () => await TempFileDeletion());
            }
            catch (Exception)
            {

            }
        }

        private void MainWindow_StateChanged(object sender, EventArgs e)
        {
            WindowState windowState = (sender as Window).WindowState;
        }

        private void OverwriteExcelFile_Checked(object sender, RoutedEventArgs e)
        {

        }

        private void btnLicensing_Click(object sender, RoutedEventArgs e)
        {
            // Licensing checks go to EvalChecker.CheckEval, which receives the application's
            // spinsight resource.
            EvalChecker.CheckEval(false, true, Properties.Resources.spinsight, false);
        }

        #endregion

        /// <summary>
        /// Dispose holds no cleanup, so disposing the window releases nothing in this method.
        /// </summary>
        public void Dispose() { }
    }
}
