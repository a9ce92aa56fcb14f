/*
 * Collects a user name and password in a draggable dialog and finds which agent server serves the
 * currently connected site. It then tries to connect to that agent's Central Administration URL
 * with those credentials. The Loaded handler fills the domain and server labels and caches the
 * agent name. The OK handler checks the fields, awaits ValidateUserForWebApplicationScope, and on
 * a true result asks the ReportOptions page to load its actions. Validation runs on a worker task
 * and hops back to the UI dispatcher for control access, and on success against a server whose
 * major version is not 12 it resets the current ViewReport page to its progress state and closes
 * the dialog.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using Pelvera.SPInsight.Core;
using System.Net;
using System.Threading.Tasks;
using System.Windows.Threading;
using Pelvera.SharePoint.Remoting;
using Pelvera.SharePoint.Remoting.RequestManagement;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Pages;

namespace Pelvera.SPInsight.Dialogs
{
    /// <summary>
    /// Interaction logic for webapplicationscope.xaml
    /// </summary>
    public partial class WebApplicationScope : Window
    {
        /// <summary>
        /// Server name of the provisioning agent for the connected site. It is set by dialog_Loaded
        /// or, if still empty, by the lookup inside ValidateUserForWebApplicationScope, and is then
        /// matched against AgentName in the main window's agent collection.
        /// </summary>
        private string agentName = "";
        /// <summary>
        /// Main application window, read from Application.Current.MainWindow on load, on OK and
        /// again during validation; its SPIM and AgentManager supply the connected URL, the
        /// provider and the agent list.
        /// </summary>
        Home sharepointobj;
        /// <summary>
        /// Report options page that opened the dialog; its Report and Actions are handed to the
        /// ViewReport page on success, and LoadActions is called on it after a successful OK.
        /// </summary>
        ReportOptions report;
        /// <summary>
        /// When false, a successful validation does not call report.LoadActions.
        /// </summary>
        bool isActionNeedToLoad;
        #region Constructor
        /// <summary>
        /// Constructor.
        /// </summary>
        public WebApplicationScope(ReportOptions report, bool isReportActionNeedToLoad)
        {
            InitializeComponent();
            this.report = report;
            isActionNeedToLoad = isReportActionNeedToLoad;
        }
        #endregion

        #region Events

        /// <summary>
        /// To Enable dragging of the Dialog
        /// </summary>
        private void dockpanel1_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            this.DragMove();
        }

        /// <summary>
        /// Sets the DialogResult to Cancel thereby closing the Dialog
        /// </summary>
        private void cancelButton_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }

        private async void OKsButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Hide any earlier connection error before a new attempt; the validation path
                // shows it again if Connect throws.
                this.errorTextBlock.Visibility = System.Windows.Visibility.Collapsed;
                // Both boxes must be non-empty; an entry of only spaces still passes this check.
                if (userNameTextBox.Text != "" && passwordTextBox.Password.ToString() != "")
                {

                    sharepointobj = Application.Current.MainWindow as Home;
                    

                    // Awaited, so LoadActions only runs after the worker task has finished and the
                    // result is final.
                    bool a1 = await this.ValidateUserForWebApplicationScope(userNameTextBox.Text, passwordTextBox.Password.ToString());
                    if (a1 && isActionNeedToLoad)
                    {
                        report.LoadActions();

                    }

                }
                else
                {

                    System.Windows.MessageBox.Show("Fields cannot be empty");
                }
            }
            catch (Exception ex)
            {
                // Errors are only logged; the user sees no message from this handler.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplictionScope", "OKsButton_Click()", ex.Message);
            }

        }

        public async Task<bool> ValidateUserForWebApplicationScope(string userName, string password)
        {
            bool result = false;
            // The body runs on a thread-pool thread so the database query and the connect call do
            // not block the UI. Each awaited Dispatcher.BeginInvoke waits for its queued UI action
            // to finish before the worker goes on. result is a captured local written on the
            // worker and read after the task completes.
            await Task.Run(async () =>
                    {
                        try
                        {
                            await this.Dispatcher.BeginInvoke(new Action(() =>
                            {
                                if (userName.Contains("\\"))
                                {
                                    string domainName = userName.Split('\\')[0];
                                    domainNameTextBlock.Text = domainName;
                                    if (!userName.Contains(domainNameTextBlock.Text))
                                        MessageBox.Show("User name should be from " + domainNameTextBlock.Text + " domain.");
                                    // Reassigns the captured parameter; because this action is
                                    // awaited, the NetworkCredential built later sees the stripped
                                    // name. For A\B\C only B is kept.
                                    userName = userName.Split('\\')[1];
                                }
                            }));

                            await this.Dispatcher.BeginInvoke(new Action(() =>
                            {
                                this.sharepointobj = Application.Current.MainWindow as Home;
                               
                            }));

                            // Fallback lookup when dialog_Loaded did not set agentName: match
                            // provisioned site collections by URL, upper-casing both sides, and
                            // take the server name of the first agent of the first match's farm.
                            // With no match agentName stays empty.
                            if (agentName == "")
                            {
                                DBConnectionString connectionString = new DBConnectionString();
                                string conn = connectionString.GetConnectionString();
                                SharePointContext context = new SharePointContext(conn);
                                var query = context.ProvisionSiteCollections.AsNoTracking();
                                List<ProvisionSiteCollection> pSiteCollection = query.Where(m => m.Url.ToUpper() == sharepointobj.SPIM.connectAgent._url.ToUpper()).ToList();
                                if (pSiteCollection.Count > 0)
                                {
                                    // If the farm has no agents, pAgent is null, and the resulting
                                    // exception reaches the outer catch, giving false.
                                    ProvisionAgent pAgent = pSiteCollection.FirstOrDefault().WebApplication.Farm.ProvisionAgents.FirstOrDefault();
                                    agentName = pAgent.ServerName;
                                }
                            }

                            // Filled on the UI thread by the next action and read only after that
                            // action completes.
                            string centralAdminUrl = "";
                            string domainNameNew = "";
                            await this.Dispatcher.BeginInvoke(new Action(() =>
                            {
                                List<AgentViewModel> agentList = sharepointobj.AgentManager.AgentCollection.ToList();
                                AgentViewModel AgentDet = agentList.Where(c => c.AgentName == agentName).FirstOrDefault();
                                centralAdminUrl = AgentDet.CentralAdminUrl;
                                domainNameNew = domainNameTextBlock.Text;

                            }));

                            // The credential combines the possibly stripped user name, the typed
                            // password and the domain label's current text.
                            NetworkCredential networkCredential = new NetworkCredential(userName, password, domainNameNew);
                            // Request parity comes from RequestParityProvider, and the provider
                            // comes from the main window's current connection source site.
                            HttpRequestManager cRequestManager = new HttpRequestManager(networkCredential, RequestParityProvider.GetRequestParity(), this.sharepointobj.SPIM.currentConnection.SourceSite.Provider);
                            string lastErrorMessage = string.Empty;
                            SPWeb connectedWeb = null;
                            try
                            {

                                // lastErrorMessage is filled by reference, but nothing here shows
                                // it to the user.
                                connectedWeb = cRequestManager.Connect(centralAdminUrl, ref lastErrorMessage, null);
                            }
                            catch (Exception)
                            {
                                // Not awaited: the error label is queued onto the UI thread while
                                // the worker carries on with connectedWeb still null, which leads
                                // to the false branch below.
                                this.Dispatcher.BeginInvoke(new Action(() =>
                                {
                                    this.errorTextBlock.Visibility = System.Windows.Visibility.Visible;

                                }));
                                result = false;
                            }
                            if (connectedWeb != null)
                            {
                                SPVersion version = connectedWeb.Version;
                                // A throw from this user lookup reaches the outer catch and yields
                                // false.
                                connectedWeb.QueryUserID(networkCredential.UserName, UserIDQueryType.LoginName, ref lastErrorMessage);
                                // On success the current ViewReport page is reset to a fresh "new
                                // report" state showing progress, then the dialog closes. This
                                // runs only when the version check passes, so the dialog stays
                                // open when the method returns false.
                                if (version.Major != 12)
                                await this.Dispatcher.BeginInvoke(new Action(() =>
                                {
                                    // Only a ViewReport page in the content frame is reset; on any
                                    // other page the dialog simply closes.
                                    if (this.sharepointobj.SPIM.contentFrame.Content is ViewReport)
                                    {
                                        ViewReport viewReport = this.sharepointobj.SPIM.contentFrame.Content as ViewReport;
                                        // loadReportFlag is cleared to 0 and the second tab (index
                                        // 1) is selected before the frame navigates to the report
                                        // page carrying this dialog's report and actions.
                                        viewReport.reportPage.loadReportFlag = 0;
                                        viewReport.reportTabControl.SelectedIndex = 1;
                                        viewReport.reportPage.Report = report.Report;
                                        viewReport.reportPage.Actions = report.Actions;
                                        viewReport.reportFrame.Navigate(viewReport.reportPage);
                                        // Marks the page as a new report and switches its panels
                                        // so only the progress panel with its waiting text shows.
                                        viewReport.reportPage.reportState = ReportState.NewReport;
                                        viewReport.reportPage.resultPanel.Visibility = Visibility.Collapsed;
                                        viewReport.reportPage.progressPanel.Visibility = Visibility.Visible;
                                        viewReport.reportPage.exportButton.Visibility = Visibility.Collapsed;
                                        viewReport.reportPage.saveButton.Visibility = Visibility.Collapsed;
                                        viewReport.reportPage.filterPanel.Visibility = Visibility.Collapsed;
                                        viewReport.reportPage.progressTextBlock.Text = "Report is getting ready...";
                                        viewReport.reportPage.noDataTextBlock.Visibility = Visibility.Collapsed;
                                        viewReport.reportPage.errorPanel.Visibility = Visibility.Collapsed;
                                        // Trims the grid's extra rows when it has more than two,
                                        // keeping row 0. Removing while indexing forward shifts
                                        // later rows down: with four rows, index 1 is removed,
                                        // then index 2 of the three left, and two rows remain.
                                        if (viewReport.reportPage.layoutGrid.RowDefinitions.Count > 2)
                                        {
                                            for (int index = 0; index < viewReport.reportPage.layoutGrid.RowDefinitions.Count; index++)
                                            {
                                                if (index != 0)
                                                    viewReport.reportPage.layoutGrid.RowDefinitions.RemoveAt(index);
                                            }
                                        }
                                    }
                                    // Closing runs inside the same UI action, so the dialog closes
                                    // only on the non-12 path.
                                    this.Close();

                                }));
                                if (version.Major != 12)
                                    result = true;
                            }
                            else
                            {
                                result = false;
                            }
                        }
                        catch (Exception)
                        {
                            // Any failure in the lookup, the connection or the user query yields
                            // false instead of an exception to the caller.
                            result = false;
                        }

                    });

            // Read after the awaited task, so it reflects the last value assigned on the worker.
            return result;
        }

        private void UserNameTextBox_TextChanged(object sender, TextChangedEventArgs e)
        {
            try
            {
                // The label over the box acts as a placeholder: it is hidden once text exists and
                // shown again when the box is emptied.
                if (userNameTextBox.Text.Length > 0)
                {
                    userNameTextBlock.Visibility = Visibility.Collapsed;
                }
                else
                {
                    userNameTextBlock.Visibility = Visibility.Visible;

                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationScope", "UserNameTextBox_TextChanged()", ex.Message);
            }
        }

        private void UserNameTextBlock_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Clicking the placeholder hides it and moves focus to the box it covers.
            userNameTextBlock.Visibility = Visibility.Collapsed;
            userNameTextBox.Focus();
        }

        private void PasswordTextBlock_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            passwordTextBlock.Visibility = Visibility.Collapsed;
            passwordTextBox.Focus();
        }


        private void dialog_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                 sharepointobj = Application.Current.MainWindow as Home;
                // The domain label defaults to the part before the first backslash of the agent
                // connection's user name; with no backslash the whole name is used.
                string domainName = sharepointobj.SPIM.connectAgent.userName.Split('\\')[0];
                domainNameTextBlock.Text = domainName;
                DBConnectionString connectionString = new DBConnectionString();
                string conn = connectionString.GetConnectionString();
                SharePointContext context = new SharePointContext(conn);


                var query = context.ProvisionSiteCollections.AsNoTracking();
                // Same URL match as in validation; on a match the first agent's server name fills
                // both the server label and agentName, so validation can skip its own lookup.
                List<ProvisionSiteCollection> pSiteCollection = query.Where(m => m.Url.ToUpper() == sharepointobj.SPIM.connectAgent._url.ToUpper()).ToList();
                if (pSiteCollection.Count > 0)
                {
                    ProvisionAgent pAgent = pSiteCollection.FirstOrDefault().WebApplication.Farm.ProvisionAgents.FirstOrDefault();
                svrTextBlock.Text = pAgent.ServerName;
                agentName = pAgent.ServerName;
                }

            }
            catch (Exception ex)
            {
                // Failures here leave the labels and agentName as they were, and validation then
                // retries the agent lookup.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationScope", "Window_loaded()", ex.Message);
            }
        }

        private void PasswordTextBox_TextChanged(object sender, RoutedEventArgs e)
        {
            try
            {
                // Same placeholder rule as the user name box, applied to the password length.
                if (passwordTextBox.Password.Length > 0)
                {
                    passwordTextBlock.Visibility = Visibility.Collapsed;
                }
                else
                {
                    passwordTextBlock.Visibility = Visibility.Visible;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationScope", "PasswordTextBox_TextChanged()", ex.Message);
            }
        }

        private void UserNameTextBox_LostFocus(object sender, RoutedEventArgs e)
        {
            try
            {
                // Re-checks the placeholder on focus loss, which restores it if the user clicked
                // it away and left the box empty.
                if (userNameTextBox.Text.Length > 0)
                {
                    userNameTextBlock.Visibility = Visibility.Collapsed;
                }
                else
                {
                    userNameTextBlock.Visibility = Visibility.Visible;

                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationScope", "UserNameTextBox_LostFocus()", ex.Message);
            }
        }

        private void PasswordTextBox_LastFocus(object sender, RoutedEventArgs e)
        {
            try
            {
                // Same focus-loss rule as the user name box, applied to the password.
                if (passwordTextBox.Password.Length > 0)
                {
                    passwordTextBlock.Visibility = Visibility.Collapsed;
                }
                else
                {
                    passwordTextBlock.Visibility = Visibility.Visible;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationScope", "PasswordTextBox_LastFocus()", ex.Message);
            }
        }

        #endregion
    }
}
