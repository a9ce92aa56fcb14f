/*
 * Lets the user view, add and remove the IIS log folders recorded for one agent, and ask that
 * agent to detect them itself. Entries live in the shared IISSettings store, read with
 * CreateInstance and written back with Save. After each change LoadIISDetails rebuilds the list
 * for the current agent and picks one of three panels to show: the list, the empty-state panel or
 * the auto-configure panel. When an agent gains its first entry or loses its last, its
 * SettingsProgress moves by 25 and the main window's agent list is refreshed. The add, remove,
 * load and auto-configure paths catch exceptions and log only the message.
 */
namespace Pelvera.SPInsight.Pages
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Input;
    using System.Windows.Shapes;
    using Pelvera.SPInsight.Core;
    using Pelvera.SPInsight.Common;
    using Pelvera.SPInsight.Dialogs;
    using System.IO;
    using Pelvera.Windows.Application.Logging;
    using Pelvera.SPInsight.Core.Models;
    using System.Windows.Threading;

    /// <summary>
    /// Interaction logic for IISSettingsView.xaml
    /// </summary>
    public partial class IISSettingsView : Page
    {
        /// <summary>
        /// The agent whose entries are listed. Its AgentName filters the store and its
        /// SettingsProgress is changed here; when it is null, LoadIISDetails finds no entries and
        /// shows the empty-state panel.
        /// </summary>
        internal AgentViewModel provisionAgentModel = null;
        internal CommonSettings commonSettings = null;
        /// <summary>
        /// Taken from commonSettings.welcomePage. Its app member is used to refresh the agent list
        /// and reload agent details after each change.
        /// </summary>
        internal WelcomePage mainWindow = null;
        internal bool isProvision; 
        public IISSettingsView(AgentViewModel agent, CommonSettings commonSettings)
        {
            InitializeComponent();
            this.provisionAgentModel = agent;
            this.commonSettings = commonSettings;
            this.mainWindow = commonSettings.welcomePage;
            this.Loaded += IISSettingsView_Loaded;
        }

        /// <summary>
        /// Pages the loaded.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The e.</param>
        private void IISSettingsView_Loaded(object sender, RoutedEventArgs e)
        {
            LoadIISDetails();
            // Unhooking the handler makes the load run only once, so later Loaded events, such as
            // after navigating back, don't re-read the store.
            this.Loaded -= IISSettingsView_Loaded;
        }

        /// <summary>
        /// IISSettingsPageLoaded
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void IISSettingsPageLoaded(object sender, RoutedEventArgs e)
        {

        }

        /// <summary>
        /// Removes the IIS log.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="RoutedEventArgs"/> instance containing the event data.</param>
        private async void IISLogRemoveButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // The clicked button sits in an item template, so the Content of its templated
                // parent is the IISSettingInfo bound to that row. If the content is not one,
                // provisionAgent is null, building the prompt throws, and the catch logs the
                // error.
                Button btnSubmit = (Button)sender;
                ContentPresenter ctp = (ContentPresenter)btnSubmit.TemplatedParent;
                IISSettingInfo provisionAgent = null;
                provisionAgent = ctp.Content as IISSettingInfo;
                Window window = Application.Current.MainWindow;
                // Passing false asks for the existing store. A null result skips removal through
                // the check below.
                IISSettings iisSetting = IISSettings.CreateInstance(false);
                // Only Yes counts as consent; closing the prompt some other way keeps the entry.
                if (commonSettings.CloseAction("Are you sure that you want to remove IIS Setting '" + provisionAgent.frontEndServer + "'?") == MessageBoxResult.Yes && iisSetting != null)
                {
                    // The match uses server and path, compared exactly and case-sensitively across
                    // all agents; this is the same key the add path uses to reject duplicates.
                    // Only the first match is removed.
                    var result = iisSetting.IISLogList.Where(m => m.FrontEndServer == provisionAgent.frontEndServer && m.IISPath == provisionAgent.IISPath).FirstOrDefault();
                    if (result != null)
                    {
                        iisSetting.IISLogList.Remove(result);
                        // The 25-point progress share is taken back only when this agent's last entry
                        // goes, mirroring the add path, which grants it with the agent's first entry.
                        if (!iisSetting.IISLogList.Any(m => string.Equals(m.AgentName, this.provisionAgentModel.AgentName, StringComparison.OrdinalIgnoreCase)))
                        {
                            // IsProgressAdded stays true while any agent still has an entry. For
                            // example, removing agent A's last entry while agent B still has two
                            // leaves it true.
                            iisSetting.IsProgressAdded = iisSetting.IISLogList.Count > 0;

                            var model = this.provisionAgentModel;
                            model.SettingsProgress = model.SettingsProgress - 25;

                            mainWindow.app.agentListBox.Items.Refresh();
                        }

                        // Saved before the reloads below, so they read the updated store.
                        iisSetting.Save();

                        // Awaited, so agent details are refreshed before the connected agents and
                        // this list are reloaded.
                        await mainWindow.app.LoadAgentDetails();
                        mainWindow.app.LoadConnectedAgents(true, false);

                        LoadIISDetails();
                    }
                   
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("IISSettingsView", "IISLogRemoveButton_Click", ex.Message);
            }
        }

        /// <summary>
        /// Backs the button_ click.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="RoutedEventArgs"/> instance containing the event data.</param>
        private void BackButton_Click(object sender, RoutedEventArgs e)
        {
            // Hides any leftover validation message, opens the add form and scrolls to the end of
            // the page content.
            iisPathTextBlock.Visibility = Visibility.Hidden;
            newIISPathStackPanel.Visibility = Visibility.Visible;
            iisPathStackPanel.Visibility = Visibility.Collapsed;

            settingsContentScroll.ScrollToEnd();
        }

        /// <summary>
        /// FrontEndServerTextBox_TextChanged
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e">The <see cref="TextChangedEventArgs"/> instance containing the event data.</param>
        private void FrontEndServerTextBox_TextChanged(object sender, TextChangedEventArgs e)
        {
            try
            {
                // Typing here clears only the front-end-blank message. A path message stays until
                // the path box changes.
                if (frontEndServerTextBox.Text.Length > 0 && iisPathTextBlock.Text == "Front End Server name is blank or invalid.")
                {
                    iisPathTextBlock.Visibility = Visibility.Hidden;
                }
                if (frontEndServerTextBox.Text.Length > 0)
                {
                    // frontEndServerTextBlock works as a watermark over the box and is shown only
                    // while the box is empty.
                    frontEndServerTextBlock.Visibility = Visibility.Collapsed;
                }
                else
                {
                    frontEndServerTextBlock.Visibility = Visibility.Visible;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("IISSettingsView", "frontEndServerTextBox_TextChanged", ex.Message);
            }
        }

        /// <summary>
        /// FrontEndServerTextBlock_MouseDown
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void FrontEndServerTextBlock_MouseDown(object sender, MouseButtonEventArgs e)
        {
            // Clicking the watermark hides it and moves focus to the box beneath.
            frontEndServerTextBlock.Visibility = Visibility.Collapsed;
            frontEndServerTextBox.Focus();
        }

        /// <summary>
        /// IISPathTextBlock_MouseDown
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void IISPathTextBlock_MouseDown(object sender, MouseButtonEventArgs e)
        {
            iisPathWaterMarkTextBlock.Visibility = Visibility.Collapsed;
            txtBoxIISPath.Focus();
        }

        /// <summary>
        /// iisPathTextBox_TextChanged
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void iisPathTextBox_TextChanged(object sender, TextChangedEventArgs e)
        {
            // Only the exact "blank or invalid" text is cleared. "IIS log path is invalid." and
            // "IIS Log Path already exists." stay visible while the user types.
            if (txtBoxIISPath.Text.Length > 0 && iisPathTextBlock.Text == "IIS log path is blank or invalid.")
            {
                iisPathTextBlock.Visibility = Visibility.Hidden;
            }

            if (txtBoxIISPath.Text.Length > 0)
            {
                iisPathWaterMarkTextBlock.Visibility = Visibility.Collapsed;
            }
            else
            {
                iisPathWaterMarkTextBlock.Visibility = Visibility.Visible;
            }
        }

        /// <summary>
        /// FrontEndServerTextBox_LostFocus
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void FrontEndServerTextBox_LostFocus(object sender, RoutedEventArgs e)
        {
            // Shows the watermark again if the box is left empty.
            if (frontEndServerTextBox.Text.Length > 0)
            {
                frontEndServerTextBlock.Visibility = Visibility.Collapsed;
            }
            else
            {
                frontEndServerTextBlock.Visibility = Visibility.Visible;
            }
        }

        /// <summary>
        /// iisPathTextBox_LostFocus
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void iisPathTextBox_LostFocus(object sender, RoutedEventArgs e)
        {
            if (txtBoxIISPath.Text.Length > 0)
            {
                iisPathWaterMarkTextBlock.Visibility = Visibility.Collapsed;
            }
            else
            {
                iisPathWaterMarkTextBlock.Visibility = Visibility.Visible;
            }
        }

        /// <summary>
        /// newIISPathCancelButton_Click
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void newIISPathCancelButton_Click(object sender, RoutedEventArgs e)
        {
            newIISPathStackPanel.Visibility = Visibility.Collapsed;
            frontEndServerTextBox.Clear();
            txtBoxIISPath.Clear();
            // While entries are listed, the empty-state panel stays hidden; with none, it comes
            // back so the page isn't blank.
            if (iisPathListBox.Items.Count > 0)
            {
                iisPathStackPanel.Visibility = Visibility.Collapsed;
            }
            else
            {
                iisPathStackPanel.Visibility = Visibility.Visible;
            }
        }

        /// <summary>
        /// Adds the IIS settings.
        /// </summary>
        private async void AddIISSettings()
        {
            try
            {
                // Clears the previous message first. Each failing check below sets its own text,
                // and a later check overwrites an earlier one.
                iisPathTextBlock.Visibility = Visibility.Hidden;
                bool newIISFlag = true;
                string frontEndServer = "";
                string iisLogPath = "";
                string iisPath = TaskManagerBase.ConfigFolderPath;
                IISSettings iisSetting = IISSettings.CreateInstance(false);

                frontEndServer = frontEndServerTextBox.Text;
                iisLogPath = txtBoxIISPath.Text;

                if (frontEndServer != "")
                {
                    // Rejects an empty path and a lone backslash, slash or dot.
                    if (iisLogPath == "" || iisLogPath == @"\" || iisLogPath == "/" || iisLogPath == ".")
                    {
                        iisPathTextBlock.Visibility = Visibility.Visible;
                        iisPathTextBlock.Text = "IIS log path is blank or invalid.";
                        txtBoxIISPath.Focus();
                        newIISFlag = false;
                    }
                    // This runs even after the check above fails. An empty path therefore ends
                    // with "IIS log path is invalid.", since Directory.Exists("") is false. ".",
                    // "\" and "/" resolve to existing folders, so they keep the "blank or invalid"
                    // text.
                    if (Directory.Exists(iisLogPath) == false)
                    {
                        iisPathTextBlock.Visibility = Visibility.Visible;
                        iisPathTextBlock.Text = "IIS log path is invalid.";
                        txtBoxIISPath.Focus();
                        newIISFlag = false;
                    }
                }
                else
                {
                    iisPathTextBlock.Visibility = Visibility.Visible;
                    iisPathTextBlock.Text = "Front End Server name is blank or invalid.";
                    frontEndServerTextBox.Focus();
                    newIISFlag = false;
                }
                if (newIISFlag)
                {
                    // A missing store is created here with true, so the first entry has somewhere
                    // to go.
                    if (iisSetting == null)
                    {
                        iisSetting = IISSettings.CreateInstance(true);
                    }
                    if (iisSetting != null)
                    {
                        AgentViewModel model = this.provisionAgentModel;
                        // The 25 points are added only with this agent's first entry, however many
                        // entries are added.
                        if (!iisSetting.IISLogList.Any(m => string.Equals(m.AgentName, model.AgentName, StringComparison.OrdinalIgnoreCase)))
                        {
                            iisSetting.IsProgressAdded = true;
                            model.SettingsProgress = model.SettingsProgress + 25;
                            mainWindow.app.agentListBox.Items.Refresh();
                        }
                        // The entry records the agent name, which LoadIISDetails later uses to
                        // filter entries by agent.
                        Pelvera.SPInsight.Core.Models.IISSettings.IISSettingsClass iisLogDetails = new Pelvera.SPInsight.Core.Models.IISSettings.IISSettingsClass();
                        iisLogDetails.FrontEndServer = frontEndServer;
                        iisLogDetails.IISPath = iisLogPath;
                        iisLogDetails.AgentName = model.AgentName;
                        if (iisSetting.IISLogList.Count > 0)
                        {
                            // A duplicate has the same server and path, compared exactly, under
                            // any agent. On a duplicate the method returns before saving and
                            // leaves the form open with its text.
                            if (iisSetting.IISLogList.Where(m => m.FrontEndServer == frontEndServer && m.IISPath == iisLogPath).Count() == 0)
                            {
                                iisSetting.IISLogList.Add(iisLogDetails);
                            }
                            else
                            {
                                iisPathTextBlock.Visibility = Visibility.Visible;
                                iisPathTextBlock.Text = "IIS Log Path already exists.";
                                txtBoxIISPath.Focus();
                                return;
                            }
                        }
                        else
                        {
                            // An empty list cannot hold a duplicate, so the entry is added
                            // directly.
                            iisSetting.IISLogList.Add(iisLogDetails);
                        }
                        iisSetting.Save();

                        // Not awaited here, unlike in the remove path, so the calls below run
                        // without waiting for it to finish.
                        mainWindow.app.LoadAgentDetails();
                        mainWindow.app.LoadConnectedAgents(true, false);
                        // The form is closed and cleared only after a save. Failed validation
                        // leaves the typed text in place for correction.
                        newIISPathStackPanel.Visibility = Visibility.Collapsed;
                        frontEndServerTextBox.Clear();
                        txtBoxIISPath.Clear();
                    }

                    // Runs whenever validation passed, even if no store could be created, so the
                    // panels are reset either way.
                    LoadIISDetails();
                    settingsContentScroll.ScrollToTop();
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("IISSettingsView", "AddIISSettings", ex.Message);
            }
        }

        /// <summary>
        /// LoadIISDetails
        /// </summary>
        internal async void LoadIISDetails()
        {
            try
            {
                // Shows the auto-configure panel and hides the list as a busy state. The final
                // dispatch below replaces it with either the list or the empty-state panel.
                await Dispatcher.BeginInvoke(new Action(ShowAutoConfigPanel));
                List<IISSettingInfo> info = new List<IISSettingInfo>();
                string iisPath = TaskManagerBase.ConfigFolderPath;
                IISSettings iisSetting = IISSettings.CreateInstance(false);
                if (iisSetting != null)
                {
                    if (this.provisionAgentModel != null)
                    {
                        // Agent names are compared after ToUpper, so "web01" and "WEB01" count as
                        // the same agent.
                        var Result = (from m in iisSetting.IISLogList
                                      where m.AgentName.ToUpper() == this.provisionAgentModel.AgentName.ToUpper()
                                      select m).ToList();
                        foreach (var item in Result)
                        {
                            IISSettingInfo loadResult = new IISSettingInfo();
                            loadResult.frontEndServer = item.FrontEndServer;
                            loadResult.IISPath = item.IISPath;
                            loadResult.serverName = item.AgentName;

                            info.Add(loadResult);
                        }
                        // The add path appends entries to the end, so reversing puts the newest
                        // first.
                        info.Reverse();
                        await Dispatcher.BeginInvoke(new Action(() =>
                            {
                                // Setting ItemsSource to null first makes the ListBox drop its old
                                // items before it binds the new list.
                                iisPathListBox.ItemsSource = null;
                                iisPathListBox.ItemsSource = info;
                            }));
                    }
                }
                else
                {
                    // With no store yet, the file path is set to the config folder and an empty
                    // store is created. info stays empty, so the empty-state panel is shown.
                    string folderPath = TaskManagerBase.ConfigFolderPath;
                    IISSettings._filePath = folderPath;
                    iisSetting = IISSettings.CreateInstance(true);
                }
                await Dispatcher.BeginInvoke(new Action(() =>
                {
                    // Both branches collapse the auto-configure panel, which ends the busy state
                    // set by the first dispatch or by AutoConfigure.
                    if (info.Count > 0)
                    {
                        autoConfigStackPanel.Visibility = Visibility.Collapsed;
                        iisPathListBox.Visibility = Visibility.Visible;
                        iisPathStackPanel.Visibility = Visibility.Collapsed;
                    }
                    else
                    {
                        autoConfigStackPanel.Visibility = Visibility.Collapsed;
                        iisPathListBox.Visibility = Visibility.Collapsed;
                        iisPathStackPanel.Visibility = Visibility.Visible;
                    }
                }));
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("IISSettingsView", "LoadIISDetails", ex.Message);
            }
        }

        /// <summary>
        /// Called when the agent reports the IIS settings it detected after Auto Configure: the
        /// list is reloaded, which also collapses the "configuring" panel.
        /// </summary>
        internal void showNoFavouriteSitesPanel()
        {
            LoadIISDetails();
        }

        private void AddNewIISSettings(object sender, RoutedEventArgs e)
        {
            // AddIISSettings is async void and logs its own exceptions, so nothing is awaited or
            // caught here.
            AddIISSettings();
        }

        private void AutoConfigure(object sender, RoutedEventArgs e)
        {
            try
            {
                // Hides the form and the empty-state panel and shows the auto-configure panel,
                // which stays up until LoadIISDetails runs again.
                newIISPathStackPanel.Visibility = System.Windows.Visibility.Collapsed;
                iisPathStackPanel.Visibility = System.Windows.Visibility.Collapsed;
                autoConfigStackPanel.Visibility = Visibility.Visible;

                CommonFunctions commonFunctions = new CommonFunctions();
                // Sends the agent an empty message at its name and port. No reply is read here.
                commonFunctions.SendMessage(provisionAgentModel.AgentName, provisionAgentModel.Port, "");
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("IISSettingsView", "autoConfig_Click", ex.Message);
            }
        }

        private void IISLogPathTextBox_KeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                // Pressing Enter in the path box submits the entry, just like the add button.
                if (e.Key == Key.Return)
                {
                    AddIISSettings();
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("IISSettingsView", "IISLogPathTextBox_KeyDown", ex.Message);
            }
        }

        private void BrowseIISLogPath(object sender, RoutedEventArgs e)
        {
            System.Windows.Forms.FolderBrowserDialog fbd = new System.Windows.Forms.FolderBrowserDialog();
            // The dialog's result is not checked; only SelectedPath decides. Cancelling without an
            // earlier selection therefore blanks the path box.
            fbd.ShowDialog();
            if (fbd.SelectedPath != "")
            {
                txtBoxIISPath.Text = fbd.SelectedPath;
            }
            else
            {
                txtBoxIISPath.Text = "";
            }
        }

        private void ShowAutoConfigPanel()
        {
            // The busy state that each reload shows first.
            autoConfigStackPanel.Visibility = Visibility.Visible;
            iisPathListBox.Visibility = Visibility.Collapsed;
        }
    }
}
