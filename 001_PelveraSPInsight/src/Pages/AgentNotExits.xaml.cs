/*
 * Shows a message page whose text callers fill in, with buttons back to the welcome page or to the
 * dashboard and a link that starts a licence key request by mail. Callers reach the message block
 * and the link through the alias properties, and the handlers then change the host Home window's
 * frames and visibility flags directly.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Dialogs;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for AgentNotExits.xaml
    /// </summary>
    public partial class AgentNotExits : Page
    {
        /// <summary>
        /// Host window whose frames, breadcrumbs and header visibility flags the handlers change.
        /// </summary>
        Home _Home;

        /// <summary>The message the callers fill in (txtAgentNotExists) under the names they use.</summary>
        internal TextBlock lblValueErrorCode { get { return txtAgentNotExists; } }
        /// <summary>
        /// msg, bst and txt5 are more names for the same message block, so writing through any of
        /// them changes that one control.
        /// </summary>
        internal TextBlock msg { get { return txtAgentNotExists; } }
        internal TextBlock bst { get { return txtAgentNotExists; } }
        internal TextBlock txt5 { get { return txtAgentNotExists; } }

        /// <summary>The licence key request link, shown when the evaluation has ended.</summary>
        internal TextBlock purchaseHealthDash { get { return lnkLicenseKey; } }
        /// <summary>
        /// Second name for the licence key link.
        /// </summary>
        internal TextBlock IPksf { get { return lnkLicenseKey; } }
        public AgentNotExits(Home home)
        {
            InitializeComponent();
            _Home = home;
        }

        private void GoBack_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Tags the first breadcrumb Visible, hides the header items and the home grid, and
                // shows the agent command grid, so the welcome page opens on that grid.
                if (_Home.breadCrumbList.Count > 0)
                {
                    var bcm = _Home.breadCrumbList[0];
                    bcm.Tag = "Visible";
                };
                _Home.fSettingsFrame.Navigate(_Home._WelcomePageView);
                _Home.scrNoAgentFound.Visibility = Visibility.Collapsed;
                _Home.LoginUserName.LoginNameVisibility=Visibility.Collapsed;
                _Home.SignOutVisible.SignOutVisibility = Visibility.Collapsed;
                _Home.RefreshVisibility.RefreshForDashboardVisibility = Visibility.Collapsed;
                _Home._WelcomePageView._provisionPage.grdHomePage.Visibility = Visibility.Collapsed;
                _Home._WelcomePageView._provisionPage.grdAgentCommands.Visibility = Visibility.Visible;
            }
            catch (Exception Ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("AgentNotExits", "GoBack_Click", Ex.Message);
            }
        }

        private void lnkLickKey_MouseDown(object sender, MouseButtonEventArgs e)
        {
            var subject = "License Key Request";
            var body = "";
            // Builds a mailto URI with a fixed subject and an empty body; Process.Start passes it
            // to the shell, which opens the default mail program.
            var mailto = "mailto:sales@vendor.example?subject=" + subject + "&body=" + body;

            System.Diagnostics.Process.Start(mailto);
        }

        private void btnDashboard_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Does nothing while Home has no dashboard page; otherwise shows it and resets its
                // inner frame to the main dashboard view.
                if (_Home._DashboardMainPage != null)
                {
                    _Home.fSettingsFrame.Navigate(_Home._DashboardMainPage);
                    _Home._DashboardMainPage.dashboardFrame.Navigate(_Home._DashboardMainPage._DashboardPage);
                }
            }
            catch (Exception Ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("AgentNotExits","GoDashBoard_Click", Ex.Message);
            }
        }
    }
}
