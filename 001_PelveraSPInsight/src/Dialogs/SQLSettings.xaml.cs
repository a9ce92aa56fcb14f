/*
 * Window that hosts the SQL settings page in a frame and opens the help file. The page is created
 * only when the window loads, receiving this window and the current hasAgent value. The
 * constructor that takes an agent stores it for sqlServerDetails and records whether a load is
 * needed.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Windows;
using System.Windows.Controls.Primitives;
using System.Windows.Forms;
using System.Windows.Input;
using Pelvera.SPInsight.UserControls;
using static Pelvera.Windows.Application.Logging.ErrorLog;
using Application = System.Windows.Application;

namespace Pelvera.SPInsight.Dialogs
{
    /// <summary>
    /// Interaction logic for SQLSetting.xaml
    /// </summary>
    public partial class SQLSettings : Window
    {
        /// <summary>
        /// Only assigned by the second constructor; the parameterless constructor leaves it false.
        /// </summary>
        public Boolean _isLoadNeeded = false;

        /// <summary>
        /// Stays null until Window_Loaded runs, and also if creating the page throws.
        /// </summary>
        internal SqlSettingsView SqlView = null;

        #region Constructor

        internal SelectAgent agent;

        internal Popup popup;

        internal bool hasAgent;

        /// <summary>
        /// Another name for hasAgent. It must be set before the window loads, because Window_Loaded
        /// copies the value into the page once.
        /// </summary>
        internal bool fromSettings { get { return hasAgent; } set { hasAgent = value; } }

        /// <summary>
        /// Read-only view of the agent given to the constructor; null when the parameterless
        /// constructor was used.
        /// </summary>
        internal SelectAgent sqlServerDetails { get { return agent; } }
        
        public SQLSettings()
        {
            this.InitializeComponent();
        }

        public SQLSettings(bool isLoadNeeded, SelectAgent agent)
        {
            this.InitializeComponent();
            this.agent = agent;
            this._isLoadNeeded = isLoadNeeded;
        }

        #endregion

        #region Window must be draggable

        private void Window_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            DragMove();           
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                //If User clicks the Settings Button, Creating page and navigated page has created here
                SqlView = new SqlSettingsView(this);
                SqlView.haveAgent = hasAgent;
                // Navigating the frame to the page instance shows it inside this window.
                SQLSettingsFrame.NavigationService.Navigate(SqlView);
            }
            catch (Exception exception)
            {
                // Only the exception message is logged, and the window stays open with an empty
                // frame.
                ActiveErrorLogWriter.WriteToLog("SQLSetting", "Window_Loaded()", exception.Message);
            }
        }

        #endregion
     
        private void Button_Click(object sender, RoutedEventArgs e)
        {
            var current = Application.Current.MainWindow;

            // Looks for the compiled help file in the folder of the running executable, not in the
            // working directory.
            var helpFile = Path.Combine(Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName), "Dockit SharePoint Manager.chm");

            // When the help file is missing, the click does nothing and shows no message.
            if (System.IO.File.Exists(helpFile))
            {
                Help.ShowHelp(null, helpFile, "/configuration/sql-server-settings.htm");
            }

        }

    }
}
