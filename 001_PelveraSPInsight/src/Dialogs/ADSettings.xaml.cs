/*
 * Lets the user configure a directory server connection and saves it. Save_Click checks the inputs
 * in a fixed order and stops at the first problem, showing it in labelMessage. It then looks up a
 * provision agent through the SharePoint database, stores a profile and appends the new entry to
 * the saved directory settings. Finally it refreshes the main window's connected agents and
 * closes. The radio buttons show or hide the credential panel, and a key press in any text box
 * hides the current error message.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Shapes;
using Pelvera.Windows.Application.Logging;
using System.DirectoryServices;
using Pelvera.SPInsight.UserControls;
using System.IO;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Pages;
using System.Transactions;
using System.Data.SqlClient;
using System.Diagnostics;

namespace Pelvera.SPInsight.Dialogs
{
    /// <summary>
    /// Interaction logic for ADSettings.xaml
    /// </summary>
    public partial class ADSettings : Window
    {
        DirectorySettings directorySettings;
        internal WelcomePage resultSpinship;
        internal SelectWebApplication webApplication;
        internal TaskSettings taskSettings;
        /// <summary>
        /// These fields keep the values from the latest Save_Click and are read again when the
        /// settings entry is built.
        /// </summary>
        string serverName = "";
        string connectType = "";
        string username = "";
        string password = "";
        /// <summary>
        /// Opening from a web application selection also picks up its resultSpinship; taskSettings
        /// stays null.
        /// </summary>
        public ADSettings(SelectWebApplication webApplication)
        {
            InitializeComponent();
            this.webApplication = webApplication;
            this.resultSpinship = webApplication.resultSpinship;
        }

        /// <summary>
        /// Opening from task settings leaves webApplication and resultSpinship null.
        /// </summary>
        public ADSettings(TaskSettings taskSettings)
        {
            InitializeComponent();
            this.taskSettings = taskSettings;
        }
        #region Event Handlers

        private void DragWindow(object sender, MouseButtonEventArgs e)
        {
            DragMove();
        }

        /// <summary>
        /// Event is raised when save button is clicked.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Save_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                labelMessage.Visibility = Visibility.Hidden;
                string iniPath = TaskManagerBase.ConfigFolderPath;
                bool created = true;
                // If the first call returns null, a second call with true is tried. If that is
                // also null, nothing is saved and the dialog stays open.
                DirectorySettings directorySettings = DirectorySettings.CreateInstance(false);
                if (directorySettings == null)
                    directorySettings = DirectorySettings.CreateInstance(true);
                if (directorySettings != null)
                {
                    serverName = this.textDirectoryServer.Text.Trim();
                    // The server is checked first, then the user name, then the password. Each
                    // failure shows a message, focuses the field and returns, so the dialog stays
                    // open.
                    if (serverName.Trim() == "")
                    {
                        labelMessage.Text = "Directory Server is blank or invalid.";
                        labelMessage.Visibility = Visibility.Visible;
                        this.textDirectoryServer.Focus();
                        created = false;
                        return;
                    }
                    if (this.RadioSpecificUser.IsChecked == true)
                    {
                        username = textUserName.Text.Trim();
                        password = this.textPassword.Password;
                        if (username != "")
                        {
                            if (password == "")
                            {
                                labelMessage.Text = "Password is blank or invalid.";
                                labelMessage.Visibility = Visibility.Visible;
                                this.textPassword.Focus();
                                created = false;
                                return;
                            }
                        }
                        else
                        {
                            labelMessage.Text = "User name is blank or invalid.";
                            labelMessage.Visibility = Visibility.Visible;
                            this.textUserName.Focus();
                            created = false;
                            return;
                        }
                        connectType = "Specific user account";
                    }
                    else
                    {
                        username = Environment.UserDomainName + "\\" + Environment.UserName;
                        connectType = "Use currently logged on user";
                    }
                    if (created)
                    {
                        DirectorySettings.DirectorySettingsClass adSettingsInfo = new DirectorySettings.DirectorySettingsClass();
                        string agent = "";
                        try
                        {
                            string connectionString;
                            DBConnectionString connectionstrings = new DBConnectionString();
                            connectionString = connectionstrings.GetConnectionString();
                            SharePointContext sharepointContext = new SharePointContext(connectionString);
                            // A site collection matches if its Url equals the source site URL
                            // ignoring case, or if the upper-cased source URL starts with its
                            // stored Url. That second test lets a subsite URL find its parent
                            // collection. When the dialog was opened without taskSettings, this
                            // line throws, the error is logged and agent stays empty.
                            var provisionSiteCollections = sharepointContext.ProvisionSiteCollections
                               .AsNoTracking().Where(m => m.Url.ToUpper() == this.taskSettings.SourceSite.URL.ToUpper() || this.taskSettings.SourceSite.URL.ToUpper().StartsWith(m.Url)).ToList();
                            if (provisionSiteCollections.Count > 0)
                            {
                                // Uses the first matching collection and the first agent of its
                                // farm. If the farm has no agents, the next line throws inside
                                // this try, and the entry is saved with an empty agent name.
                                ProvisionAgent provisionAgent = provisionSiteCollections.FirstOrDefault().WebApplication.Farm.ProvisionAgents.FirstOrDefault();
                                agent = provisionAgent.ServerName;
                            }
                        }
                        catch (Exception ex)
                        {
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ADSettings", "Save_Click", ex.Message);
                        }
                        adSettingsInfo.connectType = this.connectType;
                        adSettingsInfo.directoryServer = this.serverName;
                        adSettingsInfo.userName = this.username;
                        adSettingsInfo.AgentName = agent;
                        // The profile gets the raw text box contents, not the trimmed user name.
                        // This happens in either connection mode.
                        AddProfile(textUserName.Text, this.textPassword.Password);
                        directorySettings.ADSettingsInfoList.Add(adSettingsInfo);
                        // The entry is written before the main window is touched. If MainWindow is
                        // not a Home, the next check throws after the save, the error is logged
                        // and the dialog stays open.
                        directorySettings.Save();
                        Home parentWindow = Application.Current.MainWindow as Home;
                        if (parentWindow.homePage != null &&
                            parentWindow.homePage.homeSPInsight != null &&
                            parentWindow.homePage.homeSPInsight.spConnect != null)
                        {
                            // Reloads the agent list so the newly saved settings take effect
                            // there.
                            parentWindow.homePage.homeSPInsight.spConnect.LoadConnectedAgents(false, false);
                        }
                        this.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ADSettings", "Save_Click", ex.Message);
            }
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }
        #endregion
        public void AddProfile(string userName, string password)
        {
            ProfileManagerBase.AddProfile(userName, password);
        }

        private void RadioSpecificUser_Checked(object sender, RoutedEventArgs e)
        {
            stackPanel.Visibility = Visibility.Visible;
        }
        private void RadioCurrentUser_Checked(object sender, RoutedEventArgs e)
        {
            stackPanel.Visibility = Visibility.Collapsed;
        }
        /// <summary>
        /// Starting with the current-user option selected fires its Checked handler, which
        /// collapses the credential panel.
        /// </summary>
        private void OnSourceInitialized(object sender, RoutedEventArgs e)
        {
            RadioCurrentUser.IsChecked = true;
        }
        private void Help_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                Window ownerWindow = Application.Current.MainWindow;
                // The help file is looked for next to the running executable. If it is absent,
                // nothing is shown.
                string iniPath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName), "Dockit SharePoint Manager.chm");
                if (File.Exists(iniPath))
                {
                    System.Windows.Forms.Help.ShowHelp(null, iniPath, @"/configuration/directory-server-settings.htm");
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ADSettings", "HelpButton_Click", ex.Message);
            }
        }

        /// <summary>
        /// Typing in any input clears the last validation message.
        /// </summary>
        private void textDirectoryServer_KeyDown(object sender, KeyEventArgs e)
        {
            labelMessage.Visibility = Visibility.Hidden;
        }

        private void textUserName_KeyDown(object sender, KeyEventArgs e)
        {
            labelMessage.Visibility = Visibility.Hidden;
        }

        private void textPassword_KeyDown(object sender, KeyEventArgs e)
        {
            labelMessage.Visibility = Visibility.Hidden;
        }
    }
}
