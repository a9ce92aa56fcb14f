/*
 * Shows and edits the directory-server entry stored for the agent selected in the welcome page's
 * agent list. Load runs when the page loads and again after every save attempt. When the agent has
 * an entry, Load shows a read-only summary and hides the edit grid; otherwise it selects the
 * current-user option. Edit opens the grid and fills it through LoadDetails, taking the password
 * from a stored credential profile. Save validates the input, stores the credentials as a profile,
 * replaces or adds the agent's entry in DirectorySettings, and writes it out. Discard and Close go
 * back to the Connect page's transparent page when one was passed in, and otherwise to the welcome
 * page's home page.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.UserControls;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Common;
using System.Net;

namespace Pelvera.SPInsight.Pages
{
    public partial class DirectoryServerSettings : System.Windows.Controls.Page, IProfile
    {
        /// <summary>
        /// Null when the page is built with the single-argument constructor; Discard and Close use
        /// this to choose where to navigate.
        /// </summary>
        private Connect _connect;
        /// <summary>
        /// Loaded by Load and used by Save_Click and LoadDetails; it is null until Load has run
        /// successfully.
        /// </summary>
        private DirectorySettings _directorySettings;
        internal WelcomePage _welcomePage;
        /// <summary>
        /// The values read from the form, held in fields between the steps of Save_Click.
        /// </summary>
        string directoryServer = "";
        string connectType = "";
        string userName = "";
        string password = "";
        string _oldProfileName = "";
        /// <summary>
        /// Used by LoadDetails to check for a stored profile and to read its credential.
        /// </summary>
        CommonFunctions _cf = new CommonFunctions();

        public DirectoryServerSettings(Connect connect, WelcomePage welcomePage)
        {
            InitializeComponent();
            _connect = connect;
            _welcomePage = welcomePage;
        }

        /// <summary>
        /// Leaves _connect null, so leaving this page returns to the welcome page's home page.
        /// </summary>
        public DirectoryServerSettings(WelcomePage welcomePage)
        {
            _welcomePage = welcomePage;
            InitializeComponent();
        }

        private void Save_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Each failed check shows a message, moves focus to the field and clears this
                // flag. All checks still run, so one save can show several messages.
                bool flag = true;
                directoryServer = tbDirectoryServer.Text.Trim();
                if (directoryServer == "")
                {
                    System.Windows.MessageBox.Show("Directory Server name is blank or invalid", "DirectoryServerSettings");
                    tbDirectoryServer.Focus();
                    flag = false;
                }
                // The user name is trimmed but the password is taken exactly as typed. A blank
                // user name is reported without checking the password.
                if (rdUseSpecificUserAccount.IsChecked == true)
                {
                    userName = tbUserName.Text.Trim();
                    password = pwdbx.Password;
                    if (userName != "")
                    {
                        if (password == "")
                        {
                            System.Windows.MessageBox.Show("Password is blank or invalid", "DirectoryServerSettings");
                            pwdbx.Focus();
                            flag = false;
                        }

                    }
                    else
                    {
                        System.Windows.MessageBox.Show("User name is balnk or invalid", "DirectoryServerSettings");
                        tbUserName.Focus();
                        flag = false;
                    }
                    // Set even when validation fails, but it is used only when the flag is still
                    // true.
                    connectType = "Specific user account";
                }
                else
                {
                    // In current-user mode the Windows account name is recorded and no password is
                    // required.
                    userName = Environment.UserName;
                    connectType = "Use currently logged on user";
                }

                if (flag)
                {
                    DirectorySettings.DirectorySettingsClass directorySettingsClass = new DirectorySettings.DirectorySettingsClass();
                    // If no agent is selected, this is null and reading AgentName throws; the
                    // catch logs the error.
                    var agent = _welcomePage.SiteAgentBox.AgentList.SelectedItem as AgentViewModel;

                    directorySettingsClass.connectType = connectType;
                    directorySettingsClass.directoryServer = directoryServer;
                    directorySettingsClass.userName = userName;
                    directorySettingsClass.AgentName = agent.AgentName;

                    // Passes the untrimmed text and password boxes to the profile store, in either
                    // connect mode.
                    AddProfile(tbUserName.Text, pwdbx.Password);
                    // Replaces, in place, the entry that Load and LoadDetails read, the first
                    // match by agent name; other directory servers of the agent stay.
                    int oldIndex = _directorySettings.ADSettingsInfoList.FindIndex(m => m.AgentName == agent.AgentName);
                    if (oldIndex >= 0)
                    {
                        _directorySettings.ADSettingsInfoList[oldIndex] = directorySettingsClass;
                    }
                    else
                    {
                        _directorySettings.ADSettingsInfoList.Add(directorySettingsClass);
                    }
                    // Writes every entry in ADSettingsInfoList, including those of other agents.
                    _directorySettings.Save();
                }
                // Runs whether or not the entry was saved. When the agent already has an entry,
                // this switches the page back to the summary view.
                Load();
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("DirectoryServerSettings", "Save_Click", ex.Message);
            }
        }

        private void Discard_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                if (_connect != null)
                {
                    _connect.transparentFrame.Navigate(_connect.transparentPage);
                }
                else
                {
                    _welcomePage.homeFrame.Navigate(_welcomePage.homePage);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("DirectoryServerSettings", "Discard_Click", ex.Message);
            }
        }

        private void SettingsLoaded(object sender, RoutedEventArgs e)
        {
            Load();
        }

        /// <summary>
        /// Reads the saved settings and decides which view to show for the selected agent.
        /// </summary>
        public void Load()
        {
            try
            {
                string filePath = TaskManagerBase.ConfigFolderPath;
                // When this returns null, the else branch below sets up a new instance so that a
                // later save has a list to add to.
                _directorySettings = DirectorySettings.CreateInstance(false);
                if (_directorySettings != null)
                {
                    AgentViewModel _agent = _welcomePage.SiteAgentBox.AgentList.SelectedItem as AgentViewModel;
                    // Takes the first entry whose agent name matches; an agent with no entry falls
                    // to the current-user default.
                    var ADSetting = _directorySettings.ADSettingsInfoList.Where(m => m.AgentName == _agent.AgentName).FirstOrDefault();
                    if (ADSetting != null)
                    {

                        // The entry was found by this same name, so this branch runs whenever an
                        // entry exists.
                        if (_agent.AgentName == ADSetting.AgentName)
                        {
                            // Swaps the edit grid for the read-only summary of server, connect
                            // type and user name.
                            ADConnectGrid.Visibility = System.Windows.Visibility.Collapsed;
                            ADSettingInfo.Visibility = System.Windows.Visibility.Visible;
                            directoryServerTextBlock.Text = ADSetting.directoryServer;
                            connectTypeTextBlock.Text = ADSetting.connectType;
                            userNameTextBlock.Text = ADSetting.userName;
                        }
                        else
                        {
                            rdcurrentuser.IsChecked = true;
                        }
                    }
                    else
                    {
                        // Checking this option runs rdcurrentuser_Checked, which disables the user
                        // name and password boxes.
                        rdcurrentuser.IsChecked = true;
                    }
                }
                else
                {
                    rdcurrentuser.IsChecked = true;
                    string _filePath =TaskManagerBase.ConfigFolderPath;
                    // DirectorySettings._filePath is set through the type name before
                    // CreateInstance(true) is called, pointing it at the config folder.
                    DirectorySettings._filePath = _filePath;
                    _directorySettings = DirectorySettings.CreateInstance(true);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("DirectoryServerSettings", "Load", ex.Message);
            }
        }

        /// <summary>
        /// IProfile member that passes the credentials straight to ProfileManagerBase.
        /// </summary>
        public void AddProfile(string userName, string password)
        {
            ProfileManagerBase.AddProfile(userName, password);
        }

        /// <summary>
        /// Removes the profile named by _oldProfileName, which is empty unless something assigns
        /// it.
        /// </summary>
        public void RemoveProfile()
        {
            ProfileManagerBase.RemoveProfile(_oldProfileName);
        }

        /// <summary>
        /// The credential boxes accept input only while the specific-account option is chosen.
        /// </summary>
        private void rdcurrentuser_Checked(object sender, RoutedEventArgs e)
        {
            tbUserName.IsEnabled = false;
            pwdbx.IsEnabled = false;
        }

        private void rdUseSpecificUserAccount_Checked(object sender, RoutedEventArgs e)
        {
            tbUserName.IsEnabled = true;
            pwdbx.IsEnabled = true;
        }

        /// <summary>
        /// Shows the edit grid and fills it from the settings Load already read, without reloading
        /// them.
        /// </summary>
        private void btnEdit_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                ADConnectGrid.Visibility = System.Windows.Visibility.Visible;
                ADSettingInfo.Visibility = System.Windows.Visibility.Collapsed;
                LoadDetails();
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("DirectoryServerSettings", "btnEdit_Click", ex.Message);
            }
        }

        private void btnClose_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                if (_connect != null)
                {
                    _connect.transparentFrame.Navigate(_connect.transparentPage);
                }
                else
                {
                    _welcomePage.homeFrame.Navigate(_welcomePage.homePage);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("DirectoryServerSettings", "btnClose_Click", ex.Message);
            }
        }

        /// <summary>
        /// Copies the selected agent's stored entry into the edit fields; with no entry the fields
        /// keep what they hold.
        /// </summary>
        private void LoadDetails()
        {
            try
            {
                AgentViewModel _agent = _welcomePage.SiteAgentBox.AgentList.SelectedItem as AgentViewModel;
                var ADSetting = _directorySettings.ADSettingsInfoList.Where(m => m.AgentName == _agent.AgentName).FirstOrDefault();
                if (ADSetting != null)
                {
                    if (_agent.AgentName == ADSetting.AgentName)
                    {
                        tbDirectoryServer.Text = ADSetting.directoryServer;
                        // Compares the stored connect type with the exact text Save_Click writes
                        // for a specific account.
                        if (ADSetting.connectType == "Specific user account")
                        {
                            // Both options are set explicitly, so the boxes are enabled or
                            // disabled to match the stored mode.
                            rdUseSpecificUserAccount.IsChecked = true;
                            rdcurrentuser.IsChecked = false;
                            string specificUserName = ADSetting.userName;
                            // The password box is filled from the stored profile; without one it
                            // is left empty.
                            if (_cf.IsProfileExists(specificUserName))
                            {
                                // Only the password of the stored credential is used; the user
                                // name comes from the settings entry.
                                NetworkCredential networkCrendail = (NetworkCredential)_cf.GetNetworkCredential(specificUserName);
                                pwdbx.Password = networkCrendail.Password;
                            }
                            else
                            {
                                pwdbx.Password = "";
                            }
                            tbUserName.Text = specificUserName;
                        }
                        else
                        {
                            // In current-user mode the server name is the only field filled; the
                            // user name and password boxes keep their current text.
                            rdcurrentuser.IsChecked = true;
                            rdUseSpecificUserAccount.IsChecked = false;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("DirectoryServerSettings", "LoadDetails", ex.Message);
            }
        }
    }
}
