/*
 * Shows a settings window whose list switches a frame between three pages: farm, IIS and directory
 * server settings. The pages are built once in the first constructor and reused on every
 * selection. Each page gets the shared agent and this window. Window_Loaded binds the menu model
 * and applies the starting index, which drives the selection handler to show the first page. The
 * help button uses the same index to pick a topic in a help file next to the executable. A second
 * constructor turns the window into a plain message display instead.
 */
namespace Pelvera.SPInsight.Dialogs
{
    using System;
    using System.IO;
    using System.Windows;
    using System.Diagnostics;
    using System.Windows.Controls;
    using System.Windows.Input;
    #region Pelvera Framework
    using Pelvera.Windows.Application.Logging;
    #endregion
    #region DockitSPMgr Framework
    using Pelvera.SPInsight.Common;
    using Pelvera.SPInsight.Core;
    using Pelvera.SPInsight.Pages;
    using Pelvera.SPInsight.UserControls;
    #endregion

    /// <summary>
    /// Defines and implements the functionality of the Common Settings dialog.
    /// </summary>
    public partial class CommonSettings : Window
    {
        #region Fields

        /// <summary>
        /// Instance
        /// </summary>
        private static string Instance = "CommonSettings";
        /// <summary>
        /// Selected Index
        /// </summary>
        internal int selectedIndex;
        /// <summary>
        /// Farm Settings
        /// </summary>
        internal FarmSettings farmSettings;
        /// <summary>
        /// IIS Settings
        /// </summary>
        internal IISSettingsView iisSettings;
        /// <summary>
        /// AD Settings
        /// </summary>
        internal ADSettingsView adSettings;
        /// <summary>
        /// Instance of the Agent
        /// </summary>
        internal AgentViewModel agent;
        /// <summary>
        /// Instance of the Welcome page
        /// </summary>
        internal WelcomePage welcomePage;

        #endregion

        #region Constructor

        /// <summary>
        /// CommonSettings
        /// </summary>
        public CommonSettings(AgentViewModel agent, WelcomePage welcomePage, int _selectedIndex)
        {
            InitializeComponent();            
            this.agent = agent;            
            this.welcomePage = welcomePage;
            this.selectedIndex = _selectedIndex;
            // The three pages are created once, so moving back and forth in the list navigates to
            // the same instances and keeps whatever state they hold.
            this.farmSettings = new FarmSettings(this.agent, this);
            this.iisSettings = new IISSettingsView(this.agent, this);
            this.adSettings = new ADSettingsView(this.agent, this);
        }       

        /// <summary>
        /// Opened from the connect page to tell the user what the agent reported; it shows the
        /// message under the given title instead of the settings pages.
        /// </summary>
        public CommonSettings(Connect connect, string title, string message)
        {
            // The agent, page fields and selectedIndex stay unset on this path, and collapsing
            // contentGrid hides the settings area so only the title and message show.
            InitializeComponent();
            this.Title = title;
            titleText.Text = title;
            messageText.Text = message;
            messageText.Visibility = Visibility.Visible;
            contentGrid.Visibility = Visibility.Collapsed;
        }

        #endregion        

        #region Event Handlers

        /// <summary>
        /// TitleBar_MouseLeftButtonDown
        /// </summary>
        private void TitleBar_MouseLeftButtonDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            DragMove();
        }

        /// <summary>
        /// settingsListBox_SelectionChanged
        /// </summary>
        private void settingsListBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                // When nothing is selected SelectedIndex is -1, so no branch runs and the possibly
                // null selectedItem is never touched; indexes above 2 likewise do nothing.
                MetroMenuItem selectedItem = (MetroMenuItem)settingsListBox.SelectedItem;
                if (settingsListBox.SelectedIndex == 0)
                {
                    bodyFrame.Navigate(farmSettings);
                    // Every branch sets the selected menu item's MenuItem to the same "Collapsed"
                    // value once its page has been navigated to.
                    selectedItem.MenuItem = "Collapsed";
                }
                else if (settingsListBox.SelectedIndex == 1)
                {
                    bodyFrame.Navigate(iisSettings);
                    selectedItem.MenuItem = "Collapsed";
                }
                else if (settingsListBox.SelectedIndex == 2)
                {
                    bodyFrame.Navigate(adSettings);
                    selectedItem.MenuItem = "Collapsed";
                }
            }
            catch (Exception error)
            {
                // On failure only the exception message is logged, and the frame keeps the page it
                // showed before.
                ErrorLog.ActiveErrorLogWriter.WriteToLog(Instance, "settingsListBox_SelectionChanged()", error.Message);
            }
        }

        /// <summary>
        /// CloseAction
        /// </summary>
        public MessageBoxResult CloseAction(string message)
        {
            // Starts as None and is replaced by whatever the confirmation dialog reports after
            // ShowDialog returns.
            MessageBoxResult Result = MessageBoxResult.None;
            ConfirmClose cc = new ConfirmClose();
            cc.txtMessage.Text = message;
            // Owning the dialog keeps it above this window, and ShowDialog blocks until the user
            // closes it.
            cc.Owner = this;
            cc.ShowDialog();
            Result = cc.Result;
            return Result;
        }

        /// <summary>
        /// Window_Loaded
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                // The menu model is built from the same Instance string that labels this window's
                // log entries.
                MetroMenu select = new MetroMenu(Instance);
                settingsListBox.DataContext = select;
                // The index is set after the DataContext so the list has items to select; the
                // change raises SelectionChanged, so a selectedIndex of 1 opens the IIS page
                // straight away.
                settingsListBox.SelectedIndex = selectedIndex;

            }
            catch (Exception error)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(Instance, "Window_Loaded()", error.Message);
            }
        }

        /// <summary>
        /// helpButton_Click
        /// </summary>
        private void helpButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                Window mainWindow = Application.Current.MainWindow;
                // The help file is resolved from the folder of the running executable, not the
                // current working directory.
                string helpFile = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName), "Dockit SharePoint Manager.chm");
                object selectedItem = this.settingsListBox.SelectedItem;
                if (settingsListBox.SelectedIndex == 0)
                {
                    // Each index maps to its own topic inside the file; if the file is missing
                    // nothing opens and no message is shown.
                    if (File.Exists(helpFile))
                        System.Windows.Forms.Help.ShowHelp(null, helpFile, "/configuration/farm-configure.htm");
                }
                else if (settingsListBox.SelectedIndex == 1)
                {
                    if (File.Exists(helpFile))
                        System.Windows.Forms.Help.ShowHelp(null, helpFile, "/configuration/iis-log-files-directory.htm");
                }
                else if (settingsListBox.SelectedIndex == 2)
                {
                    if (File.Exists(helpFile))
                        System.Windows.Forms.Help.ShowHelp(null, helpFile, "/configuration/directory-server-settings.htm");
                }
            }
            catch (Exception error)
            {
                // Errors in this handler are logged under the name
                // settingsListBox_SelectionChanged().
                ErrorLog.ActiveErrorLogWriter.WriteToLog(Instance, "settingsListBox_SelectionChanged()", error.Message);
            }
        }

        #endregion
    }
}
