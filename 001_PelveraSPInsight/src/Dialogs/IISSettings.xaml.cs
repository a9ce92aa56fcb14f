/*
 * Collects a front-end server name and an IIS log folder and adds them as one entry to the IIS
 * settings store. OK validates both fields, appends the entry, saves and then closes. Typing in
 * either box hides the error text. Auto Detect sends an empty message to the task's source agent.
 * Each constructor supplies a different context, and only taskSettings is read by the handlers
 * shown.
 */
namespace Pelvera.SPInsight.Dialogs
{
    #region Namespaces
    using System;
    using System.IO;
    using System.Windows;
    using System.Windows.Input;
    using System.Windows.Controls;
    using Pelvera.SPInsight.Core;
    using Pelvera.Windows.Application.Logging;
    using Pelvera.SPInsight.UserControls;
    using Pelvera.SPInsight.Core.Models;
    using Pelvera.SPInsight.Common;
    using Pelvera.SPInsight.Pages;
    #endregion

    /// <summary>
    /// Defines and implements the functionality of the IIS Settings dialog.
    /// </summary>
    public partial class IISSettingsDialog : Window
    {
        private string currentPath = "";
        internal AgentViewModel agent;
        internal WelcomePage welcomePage;
        internal SelectWebApplication selectWebApplication;
        internal CommonSettings commonSettings;
        internal TaskSettings taskSettings;
        internal ConnectAgent connectAgent;
        internal SelectAgent selectAgent;
        /// <summary>
        /// Only the constructor taking taskSettings sets it. Without it OkButton_Click saves the
        /// entry with no agent name, and AutoDetect_Click sends nothing.
        /// </summary>
        public IISSettingsDialog()
        {
            InitializeComponent();
        }
        public IISSettingsDialog(TaskSettings taskSettings, ConnectAgent connectAgent)
        {
            InitializeComponent();
            this.taskSettings = taskSettings;
            this.connectAgent = connectAgent;
        }
        public IISSettingsDialog(SelectWebApplication webApplication)
        {
            InitializeComponent();
            this.selectWebApplication = webApplication;
        }
        private void TitleBar_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            DragMove();
        }

        private void OkButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Clears any earlier error before validating again.
                this.txtMessage.Visibility = Visibility.Hidden;
                bool isNavigate = true;
                string frontEndServerName = "";
                string iisLogPath = "";
                string configFolderPath = TaskManagerBase.ConfigFolderPath;
                // The settings are loaded with false first; the call with true is tried only after
                // the input has passed validation.
                IISSettings iisSettings = IISSettings.CreateInstance(false);
                frontEndServerName = this.txtfrontendserver.Text.Trim();
                iisLogPath = this.txtiispath.Text.Trim();
                if (frontEndServerName != "")
                {
                    // Both path checks run one after the other. For an empty path both fail, so
                    // the second message overwrites the first and the user sees "IIS log path is
                    // invalid.". For "." the directory exists, so the first message stays.
                    if (iisLogPath == "" || iisLogPath == "\\" || iisLogPath == "/" || iisLogPath == ".")
                    {
                        this.txtMessage.Visibility = Visibility.Visible;
                        this.txtMessage.Text = "IIS log path is blank or invalid.";
                        this.txtiispath.Focus();
                        isNavigate = false;
                    }
                    // Directory.Exists checks the machine running this dialog, so the folder must
                    // be reachable from here, for example through a share.
                    if (!Directory.Exists(iisLogPath))
                    {
                        this.txtMessage.Visibility = Visibility.Visible;
                        this.txtMessage.Text = "IIS log path is invalid.";
                        this.txtiispath.Focus();
                        isNavigate = false;
                    }
                }
                else
                {
                    // With a blank server name the path is not checked at all.
                    this.txtMessage.Visibility = Visibility.Visible;
                    this.txtMessage.Text = "Front End Server name is blank or invalid.";
                    this.txtfrontendserver.Focus();
                    isNavigate = false;
                }
                if (isNavigate)
                {
                    if (iisSettings == null)
                    {
                        iisSettings = IISSettings.CreateInstance(true);
                    }
                    // If neither CreateInstance call returns settings, nothing is saved and the
                    // dialog stays open without a message.
                    if (iisSettings != null)
                    {
                        IISSettings.IISSettingsClass iisSettingObj = new IISSettings.IISSettingsClass();
                        iisSettingObj.FrontEndServer = frontEndServerName;
                        iisSettingObj.IISPath = iisLogPath;
                        // The entry is tied to the source agent of the task settings, so the same
                        // server may be listed under more than one agent; without task settings it
                        // has no agent name.
                        iisSettingObj.AgentName = taskSettings?.SourceAgent.AgentName;
                        (iisSettings.IISLogList).Add(iisSettingObj);
                        // The dialog closes only after Save returns; if Save throws, the error is
                        // logged and the dialog stays open with the entry already added in memory.
                        iisSettings.Save();
                        Close();
                    }
                }
            }
            catch (Exception error)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("IISSettings", "OKButton_Click()", error.Message);
            }
        }

        private void CancelButton_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }
        /// <summary>
        /// Any key pressed in either box hides the error until OK validates again.
        /// </summary>
        private void txtfrontendserver_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            this.txtMessage.Visibility = Visibility.Hidden;
        }
        private void txtiispath_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            this.txtMessage.Visibility = Visibility.Hidden;
        }
        private void AutoDetect_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                CommonFunctions commonFunctions = new CommonFunctions();
                // The message body is empty; with no taskSettings, the member access throws and
                // the exception is logged.
                commonFunctions.SendMessage(taskSettings.SourceAgent.AgentName, taskSettings.SourceAgent.AgentPortNumber, string.Empty);
            }
            catch (Exception error)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("IISSettings", "AutoDetect_Click()", error.Message);
            }
        }
    }
}
