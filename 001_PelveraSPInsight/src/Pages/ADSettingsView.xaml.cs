/*
 * Lets the user view, add and remove directory server connection entries for one agent, all kept
 * in a single DirectorySettings object shared by every agent. LoadADDetails loads that object,
 * filters its entries to the current agent and binds copies of them to lstADAccounts, or shows the
 * entry form when there are none. AddADSettings validates the form, appends an entry, saves,
 * refreshes the home page's agent list and reloads this view. ADRemoveButton_Click does the
 * reverse for the clicked row. The agent's SettingsProgress gains 25 on an add while
 * IsProgressAdded is false, and loses 25 when a removal empties the stored list.
 */
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Xml.Serialization;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Dialogs;
using Pelvera.Windows.Application.Logging;


namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for ADSettingsView.xaml
    /// </summary>
    public partial class ADSettingsView : Page
    {
        /// <summary>
        /// The agent whose entries are shown; its AgentName scopes every lookup, add and remove
        /// here, and its SettingsProgress is changed here.
        /// </summary>
        AgentViewModel _provisionAgentModel;
        /// <summary>
        /// Welcome page taken from the common settings; its homePage is refreshed after each change
        /// so the agent list shows the new progress.
        /// </summary>
        WelcomePage _provisionPage;
        CommonSettings _commonSettings;
        /// <summary>
        /// Whole stored settings for all agents, set by LoadADDetails and then used by add and
        /// remove, so LoadADDetails must have run before either of them.
        /// </summary>
        DirectorySettings _ADSettings = null;
        /// <summary>
        /// Values from the last submitted form; FileName holds the connection type label that is
        /// saved as connectType.
        /// </summary>
        string ServerName = "";
        string FileName = "";
        string UserName = "";
        /// <summary>
        /// Password is used only for the blank check; the profile call reads the password box
        /// again.
        /// </summary>
        string Password = "";

        public ADSettingsView(AgentViewModel provisionAgentModel, CommonSettings commonSettings)
        {
            InitializeComponent();
            _commonSettings = commonSettings;
            _provisionAgentModel = provisionAgentModel;
            _provisionPage = commonSettings.welcomePage;

            this.Loaded += ucProvisionSettingsDialog_Loaded;
        }

        #region "Events"

        private void ucProvisionSettingsDialog_Loaded(object sender, RoutedEventArgs e)
        {
            LoadADDetails();

            //Operation Confirm With this user account
            rbtnThisUserAccount.IsChecked = true;

            // Detached after the first run because a Page raises Loaded again each time it is
            // shown, which would reload the list and reset the radio choice.
            this.Loaded -= ucProvisionSettingsDialog_Loaded;
        }

        /// <summary>
        /// Opens the entry form: hides any old validation message, shows grdLogin in place of the
        /// directory settings panel and scrolls so the form is in view.
        /// </summary>
        private void btnAdd_Click(object sender, RoutedEventArgs e)
        {
            lblValidationMsg.Visibility = Visibility.Hidden;
            grdLogin.Visibility = Visibility.Visible;
            scrDirSettings.Visibility = Visibility.Collapsed;
            scr.ScrollToEnd();
        }

        private async void ADRemoveButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {

                // The sender is the remove button inside the list's item template; the Content of
                // its templated parent is the ADSettingInfo bound to that row.
                var button = sender as Button;
                var content = button.TemplatedParent as ContentPresenter;
                ADSettingInfo _provisionAgent = null;
                _provisionAgent = content.Content as ADSettingInfo;
                var mainWindow = System.Windows.Application.Current.MainWindow as MainWindow;


                // Only an explicit Yes goes ahead; a dialog closed without a choice cancels the removal.
                if (_commonSettings.CloseAction("Are you sure that you want to remove AD Setting '" + _provisionAgent.directoryServer + "'?") != MessageBoxResult.Yes)
                { }
                else
                {
                    if (_ADSettings != null)
                    {
                        // Rows are copies made by LoadADDetails, so the stored entry is found by
                        // matching server, connection type, user name and the current agent rather
                        // than by reference.
                        var t = _ADSettings.ADSettingsInfoList.Where(m => m.directoryServer == _provisionAgent.directoryServer && m.connectType == _provisionAgent.connectType && m.userName == _provisionAgent.userName && m.AgentName == _provisionAgentModel.AgentName).FirstOrDefault();
                        if (t != null)
                        {
                            _ADSettings.ADSettingsInfoList.Remove(t);
                            // When the stored list becomes empty the 25 point step is taken back,
                            // e.g. 75 becomes 50, and IsProgressAdded is cleared so the next add
                            // applies it again.
                            if (_ADSettings.ADSettingsInfoList.Count < 1)
                            {
                                _ADSettings.IsProgressAdded = false;
                                _provisionAgentModel.SettingsProgress = _provisionAgentModel.SettingsProgress - 25;
                                _provisionPage.homePage.lstAgents.Items.Refresh();

                            }
                            // Saves first so the home page reloads from the updated settings, then
                            // rebuilds this view's list.
                            _ADSettings.Save();
                            await _provisionPage.homePage.LoadAgentDetails();
                            _provisionPage.homePage.LoadConnectedAgents(false,false);
                            LoadADDetails();
                        }
                    }
                }

            }
            catch (Exception Ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ADsettingsView", "ADRemoveButton_Click", Ex.Message);
            }
        }

        /// <summary>
        /// Reloads the stored settings and rebinds the list to this agent's entries, newest first;
        /// called after each add, remove and cancel.
        /// </summary>
        internal void LoadADDetails()
        {
            try
            {
                // Starts in the empty state with the list hidden; if loading throws, the view
                // stays that way.
                lblProvisionAgentsNotAdded.Visibility = Visibility.Visible;
                lstADAccounts.Visibility = Visibility.Collapsed;
                List<ADSettingInfo> ADSettings = new List<ADSettingInfo>();
                string vPath = TaskManagerBase.ConfigFolderPath;
               
                    _ADSettings = DirectorySettings.CreateInstance(false);
                    if ( _ADSettings != null) 
                    {
                        lstADAccounts.ItemsSource = null;
                        var agentModel = _provisionAgentModel;
                        if (agentModel != null)
                        {
                            foreach (var item in _ADSettings.ADSettingsInfoList.Where(m => m.AgentName == agentModel.AgentName))
                            {
                                // Only server, connection type and user name are copied into the
                                // row objects, not AgentName, so removal matches on the current
                                // agent instead.
                                var settings = new ADSettingInfo();
                                settings.directoryServer = item.directoryServer;
                                settings.connectType = item.connectType;
                                settings.userName = item.userName;
                                ADSettings.Add(settings);
                            }

                            // Entries are appended on add, so reversing puts the latest first;
                            // e.g. stored A, B, C are shown as C, B, A.
                            ADSettings.Reverse();
                            lstADAccounts.ItemsSource = ADSettings;
                        }
                    }
                    else
                    {
                        // When CreateInstance(false) returns null, the path is set to the config
                        // folder and CreateInstance(true) supplies the object; the list stays
                        // empty, so the form is shown.
                        vPath = TaskManagerBase.ConfigFolderPath;
                        DirectorySettings._filePath = vPath;
                        _ADSettings = DirectorySettings.CreateInstance(true);
                    }


                    // With entries, the list replaces the form; with none, the form panel is shown
                    // directly so the user can add a first server.
                    if (ADSettings.Count > 0)
                    {
                        lblProvisionAgentsNotAdded.Visibility = Visibility.Collapsed;
                        lstADAccounts.Visibility = Visibility.Visible;
                        scrDirSettings.Visibility = Visibility.Collapsed;
                    }
                    else
                    {
                        lblProvisionAgentsNotAdded.Visibility = Visibility.Collapsed;
                        lstADAccounts.Visibility = Visibility.Collapsed;
                        scrDirSettings.Visibility = Visibility.Visible;

                    }
         
               
            }

            catch (Exception Ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ADSettingsView", "LoadADDetails", Ex.Message);
            }
        }

        /// <summary>
        /// Typing hides the validation message only when it is the one about this box, and the
        /// watermark hint shows only while the box is empty.
        /// </summary>
        private void txtADDirectoryServer_TextChanged(object sender, TextChangedEventArgs e)
        {
            if (txtADDirectoryServer.Text.Length > 0)
            {
                if (lblValidationMsg.Text == "Directory Server is blank or invalid.")
                {
                    lblValidationMsg.Visibility = Visibility.Hidden;
                }
            }

            if (txtADDirectoryServer.Text.Length > 0)
            {
                txtADWaterMark.Visibility = Visibility.Collapsed;
            }
            else
            {
                txtADWaterMark.Visibility = Visibility.Visible;
            }
        }

        /// <summary>
        /// The watermark lies over the box, so clicking it hides it and moves focus into the box.
        /// </summary>
        private void txtADWaterMark_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            txtADWaterMark.Visibility = Visibility.Collapsed;
            txtADDirectoryServer.Focus();
        }

        private void txtADDirectoryServer_GotFocus(object sender, RoutedEventArgs e)
        {
            if (txtADDirectoryServer.Text.Length > 0)
            {
                txtADWaterMark.Visibility = Visibility.Collapsed;
            }
            else
            {
                txtADWaterMark.Visibility = Visibility.Visible;
            }
        }

        /// <summary>
        /// Same rules as the directory server box, for the user name and its message.
        /// </summary>
        private void txtUsername_TextChanged(object sender, TextChangedEventArgs e)
        {
            if (txtUsername.Text.Length > 0)
            {
                if (lblValidationMsg.Text == "User name is blank or invalid.")
                {
                    lblValidationMsg.Visibility = Visibility.Hidden;
                }
            }

            if (txtUsername.Text.Length > 0)
            {
                txtUsernameWaterMark.Visibility = Visibility.Collapsed;
            }
            else
            {
                txtUsernameWaterMark.Visibility = Visibility.Visible;
            }
        }

        private void txtUsername_GotFocus(object sender, RoutedEventArgs e)
        {
            if (txtUsername.Text.Length > 0)
            {
                txtUsernameWaterMark.Visibility = Visibility.Collapsed;
            }
            else
            {
                txtUsernameWaterMark.Visibility = Visibility.Visible;
            }
        }

        private void txtUsernameWaterMark_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            txtUsernameWaterMark.Visibility = Visibility.Collapsed;
            txtUsername.Focus();
        }

        /// <summary>
        /// Same rules again, reading Password because a PasswordBox has no Text.
        /// </summary>
        private void txtPassword_PasswordChanged(object sender, RoutedEventArgs e)
        {
            if (txtPassword.Password.Length > 0)
            {
                if (lblValidationMsg.Text == "Password is blank or invalid.")
                {
                    lblValidationMsg.Visibility = Visibility.Hidden;
                }
            }

            if (txtPassword.Password.Length > 0)
            {
                txtPasswordWaterMark.Visibility = Visibility.Collapsed;
            }
            else
            {
                txtPasswordWaterMark.Visibility = Visibility.Visible;
            }
        }

        private void txtPassword_GotFocus(object sender, RoutedEventArgs e)
        {
            if (txtPassword.Password.Length > 0)
            {
                txtPasswordWaterMark.Visibility = Visibility.Collapsed;
            }
            else
            {
                txtPasswordWaterMark.Visibility = Visibility.Visible;
            }
        }

        private void txtPasswordWaterMark_MouseDown(object sender, MouseButtonEventArgs e)
        {
            txtPasswordWaterMark.Visibility = Visibility.Collapsed;
            txtPassword.Focus();
        }

        /// <summary>
        /// Closes the form without saving; the reload brings back the list or panel view before the
        /// boxes are cleared.
        /// </summary>
        private void ButtonLoginCancel_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                grdLogin.Visibility = Visibility.Collapsed;
                LoadADDetails();
                txtADDirectoryServer.Clear();
                txtUsername.Clear();
                txtPassword.Clear();
            }
            catch (Exception Ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ADSettingsView", "ButtonLoginCancel_Click", Ex.Message);
            }
        }

        private void btnOk_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                AddADSettings();
            }
            catch (Exception Ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ADSettingsView", "btnOk_Click", Ex.Message);
            }
        }

        /// <summary>
        /// Validates the form, builds one entry for the current agent, refuses it when that agent
        /// already has the server, and otherwise saves and refreshes the home page and this view.
        /// Each failed check shows a message, focuses the box at fault and returns.
        /// </summary>
        private async void AddADSettings()
        {
            try
            {
                lblValidationMsg.Visibility = Visibility.Hidden;
                ServerName = txtADDirectoryServer.Text.Trim();

                // The server name is trimmed, so text made only of spaces counts as blank.
                if (ServerName == "")
                {
                    lblValidationMsg.Visibility = Visibility.Visible;
                    lblValidationMsg.Text = "Directory Server name is blank or invalid.";
                    txtADDirectoryServer.Focus();
                    return;
                }

                // With a specific account both name and password are needed, the name checked
                // first; the password is not trimmed.
                if (rbtnSpecificUseraccount.IsChecked == true)
                {
                    UserName = txtUsername.Text.Trim();
                    Password = txtPassword.Password;

                    if (UserName != "")
                    {
                        if (Password == "")
                        {
                            lblValidationMsg.Visibility = Visibility.Visible;
                            lblValidationMsg.Text = "Password is blank or invalid.";
                            txtPassword.Focus();
                            return;
                        }
                    }
                    else
                    {
                        lblValidationMsg.Visibility = Visibility.Visible;
                        lblValidationMsg.Text = "User name is blank or invalid.";
                        txtUsername.Focus();
                        return;
                    }
                    FileName = "Specific user account";
                }
                else
                {
                    UserName = Environment.UserDomainName + "\\" + Environment.UserName;
                    FileName = "Use currently logged on user";
                }

                DirectorySettings.DirectorySettingsClass ADSettings = new DirectorySettings.DirectorySettingsClass();
                var agentModel = _provisionAgentModel;
                // The 25 point step is applied only while IsProgressAdded is false, e.g. 50
                // becomes 75 on the first entry; later adds leave it alone.
                if (_ADSettings.IsProgressAdded == false)
                {
                    _ADSettings.IsProgressAdded = true;
                    agentModel.SettingsProgress = agentModel.SettingsProgress + 25;
                    _provisionPage.homePage.lstAgents.Items.Refresh();
                }
                ADSettings.connectType = FileName;
                ADSettings.directoryServer = ServerName;
                ADSettings.userName = UserName;
                ADSettings.AgentName = agentModel.AgentName;
                // Passes the raw, untrimmed box contents to the profile store.
                AddProfile(txtUsername.Text, txtPassword.Password);

                if (_ADSettings.ADSettingsInfoList.Count > 0)
                {
                    // An entry counts as a duplicate when the same agent already has the same
                    // server, whatever its user or connection type, so a second account for one
                    // server and agent is refused.
                    if (_ADSettings.ADSettingsInfoList.Where(m => m.directoryServer == ServerName && m.AgentName == ADSettings.AgentName).Count() == 0)
                    {
                        _ADSettings.ADSettingsInfoList.Add(ADSettings);
                    }
                    else
                    {
                        lblValidationMsg.Visibility = Visibility.Visible;
                        lblValidationMsg.Text = "Directory Server already exists.";
                        txtADDirectoryServer.Focus();
                        return;
                    }
                }
                else
                {
                    _ADSettings.ADSettingsInfoList.Add(ADSettings);
                }
                // After saving, the home page reloads agent details before its connected list is
                // rebuilt; the form is then cleared and hidden and this list reloaded and scrolled
                // to the top.
                _ADSettings.Save();
                await _provisionPage.homePage.LoadAgentDetails();
                _provisionPage.homePage.LoadConnectedAgents(false,false);
                grdLogin.Visibility = Visibility.Collapsed;
                txtADDirectoryServer.Clear();
                txtUsername.Clear();
                txtPassword.Clear();
                LoadADDetails();
                scr.ScrollToTop();

            }

            catch (Exception Ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ADSettingsView", "AddADSettings", Ex.Message);
            }
        }

        /// <summary>
        /// Passes the credentials straight to ProfileManagerBase.AddProfile.
        /// </summary>
        public void AddProfile(string userName, string password)
        {
            ProfileManagerBase.AddProfile(userName, password);
        }

        /// <summary>
        /// The current account option hides the credential fields; the specific account option
        /// shows them again.
        /// </summary>
        private void chkBindADAccount_Checked(object sender, RoutedEventArgs e)
        {
            grdCredentials.Visibility = Visibility.Collapsed;
        }

        private void rbtnSpecificUseraccount_Checked(object sender, RoutedEventArgs e)
        {
            grdCredentials.Visibility = Visibility.Visible;
        }

        /// <summary>
        /// Enter in the password box submits the form as OK does.
        /// </summary>
        private void txtPassword_KeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                if (e.Key == Key.Return)
                {
                    AddADSettings();
                }
            }
            catch (Exception Ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ADSettingsView", "PasswordTextBox_KeyDown", Ex.Message);
            }
        }

        #endregion
    }
}
