using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Pages;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight
{
    /// <summary>
    /// The shell's pages and frames under the other names the pages, the dialogs and the hub
    /// read them by. Each name points at the one page, frame or list it stands for: the start
    /// page (homeMain), the context page of the connected site (contextPage) and its report
    /// page (contextPage.newReport), the main frame (mainFrame) and the side menu (menu).
    /// </summary>
    public partial class Home
    {
        internal contextPage objHome1
        {
            get { return contextPage; }
        }

        internal contextPage homeviewmodel
        {
            get { return contextPage; }
        }

        internal contextPage HomeMenu
        {
            get { return contextPage; }
        }

        internal contextPage SPIM
        {
            get { return contextPage; }
        }

        internal contextPage _DashboardMainPage
        {
            get { return contextPage; }
        }

        internal contextPage breadCrumb
        {
            get { return contextPage; }
        }

        internal contextPage headerPanel
        {
            get { return contextPage; }
        }

        internal contextPage homeControl
        {
            get { return contextPage; }
        }

        internal contextPage reportContainer
        {
            get { return contextPage; }
        }

        /// <summary>The context page's menu (index 2 opens the reports).</summary>
        internal ListBox mainMenuTab
        {
            get { return contextPage == null ? null : contextPage.contextListBox; }
        }

        /// <summary>The report page of the context page (its category pages and tabs).</summary>
        internal NewReport siteCollectionSummaryTabs
        {
            get { return contextPage == null ? null : contextPage.newReport; }
        }

        /// <summary>The start page, under the names the pages and the hub use.</summary>
        internal HomeMain objHome
        {
            get { return homeMain; }
        }

        internal HomeMain tabsMain
        {
            get { return homeMain; }
        }

        internal HomeMain pages
        {
            get { return homeMain; }
        }

        internal HomeMain allReports
        {
            get { return homeMain; }
        }

        internal HomeMain HomePage
        {
            get { return homeMain; }
        }

        internal HomeMain _WelcomePageView
        {
            get { return homeMain; }
        }

        internal HomeMain homePage
        {
            get { return homeMain; }
        }

        internal HomeMain AdminControl
        {
            get { return homeMain; }
        }

        /// <summary>The shell's view model, under the name the agent list updates the connected agent by.</summary>
        internal HomeViewModel AgentManager
        {
            get { return HomeViewModel; }
        }

        /// <summary>The main frame, under the name the pages navigate it by.</summary>
        internal Frame switcher
        {
            get { return mainFrame; }
        }

        /// <summary>The page the main frame shows now.</summary>
        internal object currentPage
        {
            get { return mainFrame.Content; }
        }

        /// <summary>The side menu, whose third entry counts the notifications.</summary>
        internal MetroMenu SideMenu
        {
            get { return menu; }
        }

        internal MetroMenu ntCenterMenu
        {
            get { return menu; }
        }

        /// <summary>The context page, whose frame (ReportFrame) shows the report opened last.</summary>
        internal contextPage GlobalReportsTabControl
        {
            get { return contextPage; }
        }

        internal contextPage ReportName
        {
            get { return contextPage; }
        }

        /// <summary>
        /// True when the saved SQL settings can open the database: Windows authentication, or a
        /// user whose password is stored in the profile manager.
        /// </summary>
        public bool CheckPasswordForSql()
        {
            try
            {
                ConfigurationSettings._filePath = TaskManagerBase.ConfigFolderPath;
                ConfigurationSettings settings = ConfigurationSettings.CreateInstance(false);
                if (settings == null)
                {
                    return false;
                }
                if (settings.SourceSQL.AuthenticationMode == "Windows Authentication")
                {
                    return true;
                }
                return settings.SourceSQL.Username != "" && ProfileManagerBase.GetSqlPassword(settings.SourceSQL.Username) != "";
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("Home", "CheckPasswordForSql", ex.Message);
                return false;
            }
        }

        /// <summary>Shows a help pop-up with the title and text under the control that asked for it.</summary>
        public void HelpDialog(string title, string content, Control target)
        {
            StackPanel text = new StackPanel { Margin = new Thickness(8), MaxWidth = 320 };
            text.Children.Add(new TextBlock { Text = title, FontWeight = FontWeights.Bold, TextWrapping = TextWrapping.Wrap });
            text.Children.Add(new TextBlock { Text = content, TextWrapping = TextWrapping.Wrap, Margin = new Thickness(0, 4, 0, 0) });
            Popup help = new Popup
            {
                PlacementTarget = target,
                Placement = PlacementMode.Bottom,
                StaysOpen = false,
                AllowsTransparency = true,
                Child = new Border { Child = text, Background = Brushes.White, BorderBrush = Brushes.Gray, BorderThickness = new Thickness(1) }
            };
            help.IsOpen = true;
        }
    }
}
