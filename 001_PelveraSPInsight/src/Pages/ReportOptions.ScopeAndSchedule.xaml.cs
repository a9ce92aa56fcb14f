/*
 * Drives the scope, date range, schedule and publishing parts of the report options page. It
 * relabels or hides controls to suit the selected report's category, switches the date and
 * schedule panels as their combo boxes change, and checks input before a report run.
 * GetReportCategory and DoesReportHasDateRangeOption look a report name up in the lists
 * reportWithScope, reportWithScopeWithItems and scopeReportsWhichHaveOnlyApplications, and
 * LoadScopeOption and LoadDateRangeOption act on what they return. GenerateReport checks the
 * licence state, the site URL and the schedule password on the UI thread, then starts
 * InitializeReportOptions on a background task. IsValidPublishUrl and IsValidDateRange both work
 * through currentSPWeb, the connection the page holds, and most methods catch every exception and
 * log only its message.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Controls;
using System.Windows;
using Pelvera.SPInsight.Dialogs;
using System.Net;
using Microsoft.SharePoint.Client;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Pages;
using Pelvera.SPInsight.Utilities;
using System.Web;
using Pelvera.Windows.Application.Logging;
using System.Net.NetworkInformation;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Common;
using System.Threading;
using System.Data.OleDb;
using System.ServiceModel.Description;
using Pelvera.SharePoint.Remoting;
using Pelvera.SharePoint.Remoting.RequestManagement;
namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for ReportOptions.xaml
    /// </summary>
    public partial class ReportOptions : Page
    {
        #region Scope and Date Range Options

        /// <summary>
        /// To load the scope options based on the report category
        /// </summary>
        /// <param name="category">
        /// Scope category of the report
        /// </param>
        private void LoadScopeOption(string category)
        {
            try
            {
                // The three radio buttons keep the same roles in every category and only their
                // captions change. A category outside these three, such as the empty string
                // GetReportCategory returns for an unknown report, leaves the captions as they
                // are.
                if (category == "Site")
                {
                    radioButtonScopeCurrentWeb.Content = "Connected site only";
                    radioButtonScopeSite.Content = "Connected site and sub sites";
                    radioButtonScopeWeb.Content = "All sites in web application";
                }
                else if (category == "List")
                {
                    radioButtonScopeCurrentWeb.Content = "Connected list only";
                    radioButtonScopeSite.Content = "All lists in the connected site";
                    radioButtonScopeWeb.Content = "All lists in the connected site and its sub sites";
                }
                else if (category == "WebApp")
                {
                    radioButtonScopeCurrentWeb.Content = "Connected web application";
                    // Only the web application category hides the middle option. No branch here
                    // sets its Visibility back to Visible, so it stays collapsed if this method
                    // later runs with another category on the same page.
                    radioButtonScopeSite.Visibility = Visibility.Collapsed;
                    radioButtonScopeWeb.Content = "All web applications";
                }

            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "LoadScopeOption", ex.Message);
            }
        }

        /// <summary>
        /// To show or hide the date range options
        /// </summary>
        private void LoadDateRangeOption(bool hasDateRange)
        {
            try
            {
                // Reports without a date range lose both the label and the combo box. Collapsed,
                // unlike Hidden, also frees the space they took in the layout.
                if (!hasDateRange)
                {
                    tblkDateRange.Visibility = Visibility.Collapsed;
                    cmbDateOptionsExpdr.Visibility = Visibility.Collapsed;
                }
                else
                {
                    // Reports with a date range start on the first combo item, so the panel
                    // switching in DateRangeComboBox_SelectionChanged begins from a known
                    // selection.
                    cmbDateOptionsExpdr.SelectedIndex = 0;
                }

            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "LoadDateRangeOption", ex.Message);
            }
        }


        #endregion Scope and Date Range Options

        #region Private methods

        /// <summary>
        /// To get report scope category based on the provided report name
        /// </summary>
        /// <param name="reportName">
        /// Name of the report
        /// </param> 
        private string GetReportCategory(string reportName)
        {
            string category = "";
            try
            {
                // The lists are tested in this order, so a report name found in more than one list
                // gets the first match: Site, then List, then WebApp.
                if (reportWithScope.Contains(reportName))
                    category = "Site";
                else if (reportWithScopeWithItems.Contains(reportName))
                    category = "List";
                else if (scopeReportsWhichHaveOnlyApplications.Contains(reportName))
                    category = "WebApp";
                else
                    return category;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "GetReportCategory", ex.Message);
            }
            // The result is an empty string when the name is in none of the lists or when a lookup
            // throws.
            return category;
        }
        #region List Items - ComboData Events
        /// <summary>
        /// To show/hide date range options
        /// </summary>
        /// <param name="sender">
        /// it is the instance of the date range combo box which raise this event
        /// </param>
        /// <param name="e">
        /// it is the event parameter passed to processing module
        /// </param>
        private void DateRangeComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                // Both panels are collapsed first, so at most one of them is visible after the
                // handler runs, and a null selection leaves both hidden.
                lastNDaysPanel.Visibility = Visibility.Collapsed;
                customDatePanel.Visibility = Visibility.Collapsed;
                if (cmbDateOptionsExpdr.SelectedItem != null)
                {
                    // The N-duration box is shown either for the cmbItemLastNDays item or for any of the three
                    // "Last N" texts. The custom date panel is handled the same way through cmbItemCustomDate or
                    // "Custom Date".
                    if (cmbDateOptionsExpdr.SelectedItem.Equals(cmbItemLastNDays) || cmbDateOptionsExpdr.SelectedItem.ToString() == "Last N Days" || cmbDateOptionsExpdr.SelectedItem.ToString() == "Last N Weeks" || cmbDateOptionsExpdr.SelectedItem.ToString() == "Last N Months")
                    {
                        lastNDaysPanel.Visibility = Visibility.Visible;
                    }
                    else if (cmbDateOptionsExpdr.SelectedItem.Equals(cmbItemCustomDate) || cmbDateOptionsExpdr.SelectedItem.ToString() == "Custom Date")
                    {

                        // Each switch to Custom Date resets the pickers to a window that starts 30
                        // days before today and ends today. For example, on the 31st of a month
                        // the start becomes the 1st. Dates the user picked earlier are
                        // overwritten.
                        DatePickerStartDateExpdr.SelectedDate = DateTime.Now.Date.AddDays(-(30));
                        DatePickerEndDateExpdr.SelectedDate = DateTime.Now.Date;
                        customDatePanel.Visibility = Visibility.Visible;
                    }
                    // The unit label depends only on the item's text. A selection matched through
                    // cmbItemLastNDays whose text is not one of these three leaves the label as it
                    // was.
                    if (cmbDateOptionsExpdr.SelectedItem.ToString() == "Last N Months")
                    {
                        lblDurationUnit.Content = "Months";
                    }
                    else if (cmbDateOptionsExpdr.SelectedItem.ToString() == "Last N Weeks")
                    {
                        lblDurationUnit.Content = "Weeks";
                    }
                    else if (cmbDateOptionsExpdr.SelectedItem.ToString() == "Last N Days")
                    {
                        lblDurationUnit.Content = "Days";
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "DateRangeComboBox_SelectionChanged", ex.Message);
            }

        }
        #endregion
        #endregion

        #region Button Events
        /// <summary>
        /// Raises SetPassword Dialog.
        /// </summary>
        /// <param name="sender">It is the instance of object which raise this event.</param>
        /// <param name="e">It is the event parameter passed to processing module.</param>
        private void SetPasswordButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Without schedule settings the button does nothing, because the dialog works on
                // taskSettings.
                if (taskSettings != null && taskSettings.ScheduleSettings != null)
                {
                    var mainWindow = System.Windows.Application.Current.MainWindow as Home;
                    // ShowDialog blocks until the dialog closes. The dialog gets taskSettings
                    // itself, and GenerateReport reads ScheduleSettings.HasPasswordChanged after
                    // the same dialog closes to learn whether a password was set.
                    var setPasswordDialog = new SetPasswordDialog(taskSettings);
                    setPasswordDialog.Owner = mainWindow;
                    setPasswordDialog.txtPassword.Focus();
                    setPasswordDialog.Activate();
                    setPasswordDialog.ShowDialog();
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "SetPasswordButton_Click", ex.Message);
            }
        }
        /// <summary>
        /// Enables or disables the schedule options based on the schedule check box
        /// </summary>
        /// <param name="sender">It is the instance of object which raise this event.</param>
        /// <param name="e">It is the event parameter passed to processing module.</param>
        private void ScheduleCheckBox_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // The sender is cast with as. A sender that is not a CheckBox, or a check box
                // whose IsChecked is null, makes the next line throw, and the exception is only
                // logged.
                CheckBox checkBox = sender as CheckBox;
                if (checkBox.IsChecked.Value)
                {
                    txtScheduleUserName.Text = Environment.UserDomainName + "\\" + Environment.UserName;
                    expanderSchedule.IsExpanded = true;
                    gridScheduleSettings.IsEnabled = true;
                    // Each output group is enabled only when its own check box is ticked. Checking
                    // the schedule again therefore brings the groups back in line with those boxes
                    // instead of enabling them all.
                    if (checkBoxCreateExcel.IsChecked == true)
                    {
                        groupBoxFileShare.IsEnabled = true;
                    }
                    else
                        groupBoxFileShare.IsEnabled = false;
                    if (checkBoxToSharePoint.IsChecked == true)
                    {
                        groupBoxSharePointSite.IsEnabled = true;
                    }
                    else
                        groupBoxSharePointSite.IsEnabled = false;
                    if (chkMail.IsChecked == true)
                    {
                        sendEmail.IsEnabled = true;
                    }
                    else
                        sendEmail.IsEnabled = false;


                }
                else
                {
                    // Unchecking only collapses the expander and disables the grid. The child
                    // groups keep their IsEnabled values, which the checked branch works out again
                    // next time.
                    expanderSchedule.IsExpanded = false;
                    gridScheduleSettings.IsEnabled = false;
                }
            }
            catch (Exception ex)
            {

                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "ScheduleCheckBox_Click", ex.Message);
            }
        }
        private void DisableScheduleOptions(object sender, RoutedEventArgs e)
        {
            // The chained assignment gives all five controls the same value in one statement.
            // EnableScheduleOptions below reverses it for the same five controls.
            cyt.IsEnabled = cyw.IsEnabled = cyh.IsEnabled = cyy.IsEnabled = cyx.IsEnabled = false;
        }

        private void EnableScheduleOptions(object sender, RoutedEventArgs e)
        {
            cyt.IsEnabled = cyw.IsEnabled = cyh.IsEnabled = cyy.IsEnabled = cyx.IsEnabled = true;
        }
        private void DisableNotificationDate(object sender, RoutedEventArgs e)
        {
            // Paired with EnableNotificationDate, which turns the same picker back on.
            dpNotificationDate.IsEnabled = false;
        }
        private void EnableNotificationDate(object sender, RoutedEventArgs e)
        {
            dpNotificationDate.IsEnabled = true;
        }
        #endregion Button Events

        #region Schedule Events
        /// <summary>
        /// To show/hide corresponding schedule modes
        /// </summary>
        /// 
        /// <param name="sender">
        /// it is the instance of the scheduleComboBox which raise this event
        /// </param>
        /// 
        /// <param name="e">
        /// it is the event parameter passed to processing module
        /// </param>

        private void cmbSchedule_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                // The branches are separate if statements, but SelectedItem can equal only one
                // item, so at most one of them runs. An item not listed here changes nothing.
                if (cmbScheduleFrequency.SelectedItem == cmbItemDaily)
                {
                    dailySchedulePanel.Visibility = Visibility.Visible;
                    // Hidden keeps the panel's layout space, so switching modes does not shift the
                    // controls around it.
                    weeklySchedulePanel.Visibility = Visibility.Hidden;
                    monthlySchedulePanel.Visibility = Visibility.Hidden;
                    cyf.Visibility = lblStart.Visibility = Visibility.Visible;
                }
                if (cmbScheduleFrequency.SelectedItem == cmbItemWeekly)
                {
                    dailySchedulePanel.Visibility = Visibility.Hidden;
                    weeklySchedulePanel.Visibility = Visibility.Visible;
                    monthlySchedulePanel.Visibility = Visibility.Hidden;
                    cyf.Visibility = lblStart.Visibility = Visibility.Visible;
                }
                if (cmbScheduleFrequency.SelectedItem == cmbItemMonthly)
                {
                    monthlySchedulePanel.Visibility = Visibility.Visible;
                    weeklySchedulePanel.Visibility = Visibility.Hidden;
                    dailySchedulePanel.Visibility = Visibility.Hidden;
                    cyf.Visibility = lblStart.Visibility = Visibility.Visible;
                }
                // Only this item hides cyf and lblStart as well; every other mode keeps them visible.
                if (cmbScheduleFrequency.SelectedItem == cmbItemAtStartup)
                {
                    monthlySchedulePanel.Visibility = Visibility.Hidden;
                    weeklySchedulePanel.Visibility = Visibility.Hidden;
                    dailySchedulePanel.Visibility = Visibility.Hidden;
                    cyf.Visibility = lblStart.Visibility = Visibility.Hidden;
                }
                // Run-once shows no recurrence panel but keeps the start controls visible.
                if (cmbScheduleFrequency.SelectedItem == cmbItemOnce)
                {
                    monthlySchedulePanel.Visibility = Visibility.Hidden;
                    weeklySchedulePanel.Visibility = Visibility.Hidden;
                    dailySchedulePanel.Visibility = Visibility.Hidden;
                    cyf.Visibility = lblStart.Visibility = Visibility.Visible;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "cmbSchedule_SelectionChanged", ex.Message);
            }
        }
        #endregion

        private void Discard_Click(object sender, RoutedEventArgs e)
        {
            // NavigationService is null when the page is not hosted in a navigation container, and
            // CanGoBack is false on the first page. In either case the click does nothing.
            try
            {
                // Discarding goes back to the page the options were opened from.
                if (NavigationService != null && NavigationService.CanGoBack)
                    NavigationService.GoBack();
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "Discard_Click", ex.Message);
            }
        }

        /// <summary>
        /// Initiates the process of generating the custom report.
        /// </summary>
        private void GenerateReport()
        {
            try
            {
                // Every error panel is collapsed first. This stops messages from an earlier
                // attempt staying on screen when this attempt fails for another reason or
                // succeeds.
                dateRangeErrorPanel.Visibility = Visibility.Collapsed;
                passwordErrorPanel.Visibility = Visibility.Collapsed;
                usersErrorPanel.Visibility = Visibility.Collapsed;
                ErrorMsgForStorageReportPath.Visibility = Visibility.Collapsed;
                fileNameErrorPanel.Visibility = Visibility.Collapsed;
                emailErrorPanel.Visibility = Visibility.Collapsed;
                publishFileNameErrorPanel.Visibility = Visibility.Collapsed;
                libraryLocationErrorPanel.Visibility = Visibility.Collapsed;
                urlErrorPanel.Visibility = Visibility.Collapsed;
                btnGenerate.IsEnabled = true;
                progressPanel.Visibility = System.Windows.Visibility.Visible;
                // The refresh flag is set before any check, so it stays set even when a check
                // below ends the run.
                MyHub.isTaskRefreshNeeded = true;
                // window is null when the main window is not a Home. The licence branch then
                // throws at window.bls, and the exception goes to the log.
                window = System.Windows.Application.Current.MainWindow as Home;

                #region Check Eval period expired or not
                // An expired trial or a demo licence navigates window.bls to a lock page that
                // carries the message below. This ends the run before any input is checked.
                if (Pelvera.SPInsight.Core.Common.Product.IsEvalPeriodExpired || Pelvera.SPInsight.Core.Common.Product.EvalType == EvalTypeEnum.Demo)
                {
                    AgentNotExits locked = new AgentNotExits(window);
                    locked.bst.Text = "Your trial period or license has expired. You will no longer be able to generate new reports. \n Register the product with a license key or purchase a product license to unlock all features of the product. \n Please contact Pelvera Sales Team at sales@vendor.example to purchase a product license or issue a new license key.";
                    locked.IPksf.Visibility = Visibility.Visible;
                    window.bls.Navigate(locked);
                    return;
                }
                #endregion Check Eval period expired or not

                #region Validate site URL
                // Text made only of whitespace counts as empty because of the Trim. The progress
                // panel is hidden again before the method returns.
                if (txtBrowseCurrentSiteCollectionURL.Text.Trim() == "")
                {
                    lblUrlError.Text = "Enter a valid URL";
                    urlErrorPanel.Visibility = Visibility.Visible;
                    progressPanel.Visibility = System.Windows.Visibility.Hidden;
                    btnGenerate.IsEnabled = true;
                    return;
                }
                #endregion Validate site URL

                #region Check for schedule password
                // Only scheduled runs need a password, and the dialog opens only when none has
                // been set yet. IsChecked.Value throws if the toggle has no value, and
                // taskSettings.ScheduleSettings must not be null here.
                if (btnApplySchedules.IsChecked.Value && !taskSettings.ScheduleSettings.HasPasswordChanged)
                {
                    var setPasswordDialog = new SetPasswordDialog(taskSettings);
                    setPasswordDialog.Owner = window;
                    setPasswordDialog.txtPassword.Focus();
                    setPasswordDialog.Activate();
                    setPasswordDialog.ShowDialog();
                    // The flag is read again after the modal dialog closes. Closing the dialog
                    // without a valid password therefore stops the run and shows the password
                    // error.
                    if (!taskSettings.ScheduleSettings.HasPasswordChanged)
                    {
                        passwordErrorText.Text = "Password is blank or incorrect";
                        passwordErrorPanel.Visibility = Visibility.Visible;
                        progressPanel.Visibility = System.Windows.Visibility.Hidden;
                        btnGenerate.IsEnabled = true;
                        return;
                    }
                }
                #endregion Check for schedule password

                // A new token source is made for every run, so a cancellation requested on an
                // earlier source does not carry over to this one.
                cancellationTokenSource = new CancellationTokenSource();
                // The checks and the run go on off the UI thread; they reach the controls through the dispatcher.
                System.Threading.Tasks.Task.Run(() => InitializeReportOptions());
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "proceed_Click", ex.Message);
            }
        }


        /// <summary>
        /// Starts the report generation process.
        /// </summary>
        /// <param name="sender">It is the instance of object which raise this event.</param>
        /// <param name="e">It is the event parameter passed to processing module.</param>
        private void ProceedButton_Click(object sender, RoutedEventArgs e)
        {
            GenerateReport();
        }

        /// <summary>
        /// To check whether the publish URL is a valid document library
        /// in the connected site collection
        /// </summary>
        private bool IsValidPublishUrl(string url, string webUrl)
        {
            bool isValid = true;
            try
            {
                NetworkCredential credential = null;
                string strMessage = "";
                string reqURL = "";
                string webURL = "";
                // The URL is normalised in three steps: a trailing percent sign triggers an
                // unescape, trailing slashes are trimmed, and the result is URL-decoded. For
                // example, Shared%20Documents/ becomes Shared Documents. UrlDecode also turns plus
                // signs into spaces.
                reqURL = url;
                // A null webUrl leaves webURL empty, and an empty webURL makes the list lookup
                // below always run.
                if (webUrl != null)
                {
                    webURL = Convert.ToString(webUrl);
                }
                if (reqURL.EndsWith("%"))
                {
                    reqURL = Uri.UnescapeDataString(reqURL);
                }
                if (reqURL.EndsWith("/"))
                {
                    reqURL = reqURL.TrimEnd(new char[] { '/' });
                }
                reqURL = HttpUtility.UrlDecode(reqURL);
                try
                {
                    string separator = "\\";
                    // Leading backslashes are trimmed from the stored user name before the
                    // credential lookup. This permanently changes the value held in taskSettings.
                    taskSettings.SourceSite.DomainUserName = taskSettings.SourceSite.DomainUserName.TrimStart(separator.ToCharArray());
                    // The credential is looked up by the trimmed user name. A new
                    // HttpRequestManager replaces the page's requestManager field on every call.
                    credential = (NetworkCredential)ProfileManagerBase.GetNetworkCredential(taskSettings.SourceSite.DomainUserName);
                    requestManager = new HttpRequestManager(credential, RequestParityProvider.GetRequestParity(), taskSettings.SourceSite.Provider);
                    string connectMessage = "";
                    // The connected site is read here for its top site URL, and the publish URL
                    // below through currentSPWeb. The two top site URLs must match for the URL to
                    // pass.
                    SPWeb publishWeb = requestManager.Connect(reportProperties.Url, ref connectMessage, null);
                    string topSiteUrl = publishWeb.TopSiteUrl;
                    // currentSPWeb is reconnected only when it is null or points at a different URL, so a
                    // repeat check of the same URL reuses the earlier connection.
                    if (currentSPWeb == null)
                    {
                        currentSPWeb = requestManager.Connect(reqURL, ref strMessage, null);
                    }
                    else if (reqURL != currentSPWeb.Url)
                    {
                        currentSPWeb = requestManager.Connect(reqURL, ref strMessage, null);
                    }
                    // Comparing top site URLs means the publish target must sit under the same top
                    // site as the connected report URL.
                    if (currentSPWeb.TopSiteUrl != topSiteUrl)
                    {
                        isValid = false;
                    }
                }
                catch (Exception ex)
                {
                    isValid = false;
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "IsValidPublishUrl", ex.Message);
                }
                // A connection failure or a mismatched site collection returns false before currentSPWeb is
                // used below, so currentSPWeb is never read in a failed state here.
                if (!isValid)
                {
                    return false;
                }
                // A publish URL equal to the connected web's own URL points at the web rather than
                // at something inside it, so it is marked invalid here. The lookup below can still
                // overwrite this result when webURL is empty or differs from it.
                if (reqURL == currentSPWeb.Url)
                {
                    isValid = false;
                }
                // The lookup runs when no web URL was passed or when it differs from the publish
                // URL. When the two are equal, the result of the step above stands. Only a list
                // whose BaseType is 1 is accepted; any other object type or base type fails.
                if (webURL == "" || webURL != reqURL)
                {
                    RemoteObjectType objType = 0;
                    object remoteObject = currentSPWeb.GetRemoteObject(reqURL, ref objType);
                    if (objType == RemoteObjectType.List)
                    {
                        SPList list = (SPList)remoteObject;
                        if (list.BaseType == 1)
                        {
                            isValid = true;
                        }
                        else
                        {
                            isValid = false;
                        }
                    }
                    else
                    {
                        isValid = false;
                    }
                }
            }
            catch (Exception ex)
            {
                // An exception outside the inner try leaves isValid at whatever value it had
                // reached. That value is still true if the throw came before any check changed it.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "IsValidPublishUrl", ex.Message);
            }
            return isValid;
        }

        private bool IsValidDateRange()
        {
            DateTime sharepointCreatedDate;
            try
            {
                sharepointCreatedDate = DateTime.MinValue;
                // When the major version is 12, the range is accepted without any check and
                // Web.Created is never read.
                if (currentSPWeb.Version.Major.ToString() == "12")
                {
                    return true;
                }
                sharepointCreatedDate = currentSPWeb.ClientContext.Web.Created;

                // noofdays counts whole days from the creation date to today, and a site created
                // today counts as one day, so a one-day range still passes. Example: a site
                // created 45 days ago allows 45 days, 6 weeks (45/7) and 1 month (45/30), by
                // integer division.
                int noofdays = (DateTime.Now.Date - sharepointCreatedDate.Date).Days;
                if (sharepointCreatedDate.Date == DateTime.Now.Date)
                    noofdays = 1;
                // to check date range
                if (cmbDateOptionsExpdr.Text == "Custom Date")
                {
                    // The empty-text check protects the SelectedDate.Value reads below, which
                    // would throw on a picker with no date.
                    if (DatePickerStartDateExpdr.Text == "" || DatePickerEndDateExpdr.Text == "")
                    {
                        dateRangeErrorText.Text = "Please enter a valid date range.";
                        dateRangeErrorPanel.Visibility = Visibility.Visible;
                        progressPanel.Visibility = System.Windows.Visibility.Hidden;
                        btnGenerate.IsEnabled = true;
                        return false;
                    }
                    // The else-if chain makes at most one change per call, the first whose
                    // condition holds. Dates are clamped toward the span from the site's creation
                    // date to today instead of being refused, so Custom Date never fails after the
                    // empty check.
                    if (DatePickerStartDateExpdr.SelectedDate.Value < sharepointCreatedDate.Date)
                        DatePickerStartDateExpdr.SelectedDate = sharepointCreatedDate.Date;
                    else if (DatePickerStartDateExpdr.SelectedDate.Value > DateTime.Now.Date)
                        DatePickerStartDateExpdr.SelectedDate = DateTime.Now.Date;
                    else if (DatePickerEndDateExpdr.SelectedDate.Value > DateTime.Now.Date)
                        DatePickerEndDateExpdr.SelectedDate = DateTime.Now.Date;
                    else if (DatePickerEndDateExpdr.SelectedDate.Value < sharepointCreatedDate.Date)
                        DatePickerEndDateExpdr.SelectedDate = sharepointCreatedDate.Date;
                }
                else
                {
                    if (cmbDateOptionsExpdr.Text == "Last N Days")
                    {
                        int days = 0;
                        try
                        {
                            // Convert.ToInt16 throws on text that is not a number and on values
                            // outside -32768 to 32767, and both cases show the days message. The
                            // parsed value is compared only against the upper limit noofdays.
                            days = Convert.ToInt16(txtBoxLastDaysExpdr.Text);
                        }
                        catch (Exception)
                        {
                            dateRangeErrorText.Text = "Enter a valid duration in days.";
                            dateRangeErrorPanel.Visibility = Visibility.Visible;
                            progressPanel.Visibility = System.Windows.Visibility.Hidden;
                            btnGenerate.IsEnabled = true;
                            return false;
                        }
                        if (days > noofdays)
                        {
                            dateRangeErrorText.Text = "the data is available for " + noofdays.ToString() + " day(s) only.";
                            dateRangeErrorPanel.Visibility = Visibility.Visible;
                            progressPanel.Visibility = System.Windows.Visibility.Hidden;
                            btnGenerate.IsEnabled = true;
                            return false;
                        }
                    }
                    else if (cmbDateOptionsExpdr.Text == "Last N Weeks")
                    {
                        int weeks = 0;
                        try
                        {
                            weeks = Convert.ToInt16(txtBoxLastDaysExpdr.Text);
                        }
                        catch (Exception)
                        {
                            dateRangeErrorText.Text = "Enter a valid duration in weeks.";
                            dateRangeErrorPanel.Visibility = Visibility.Visible;
                            progressPanel.Visibility = System.Windows.Visibility.Hidden;
                            btnGenerate.IsEnabled = true;
                            return false;
                        }
                        // Weeks are limited to whole weeks of history. With 20 days, 20/7 gives 2,
                        // so 3 weeks is refused, and a site younger than seven days allows no
                        // positive week count.
                        if (weeks > (noofdays / 7))
                        {
                            dateRangeErrorText.Text = " the data is available for " + (noofdays / 7).ToString() + " week(s) only.";
                            dateRangeErrorPanel.Visibility = Visibility.Visible;
                            progressPanel.Visibility = System.Windows.Visibility.Hidden;
                            btnGenerate.IsEnabled = true;
                            return false;
                        }
                    }
                    else if (cmbDateOptionsExpdr.Text == "Last N Months")
                    {
                        int months = 0;
                        try
                        {
                            months = Convert.ToInt16(txtBoxLastDaysExpdr.Text);
                        }
                        catch (Exception)
                        {
                            dateRangeErrorText.Text = "Enter a valid duration in Months";
                            dateRangeErrorPanel.Visibility = Visibility.Visible;
                            progressPanel.Visibility = System.Windows.Visibility.Hidden;
                            btnGenerate.IsEnabled = true;
                            return false;
                        }
                        // A month is counted as 30 days. With 75 days of history, 75/30 gives 2,
                        // so at most 2 months are allowed.
                        if (months > (noofdays / 30))
                        {
                            dateRangeErrorText.Text = " the data is available for " + (noofdays / 30).ToString() + " month(s) only.";
                            dateRangeErrorPanel.Visibility = Visibility.Visible;
                            progressPanel.Visibility = System.Windows.Visibility.Hidden;
                            btnGenerate.IsEnabled = true;
                            return false;
                        }
                    }
                }
                // Reached for Custom Date after clamping, for a Last N value within its limit, and
                // for any other selected text, which gets no check at all.
                return true;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "IsValidDateRange", ex.Message);
                // Any failure, including a null currentSPWeb or a connection error while reading
                // Web.Created, rejects the range. This happens without setting the message shown
                // to the user.
                return false;
            }
        }
        /// <summary>
        /// To save the report generation options
        /// </summary>
        public void Save(UserControls.SnapShotSettings snapshotSettings)
        {
            try
            {
                List<String> checkedItems = new List<String>();
                // A full snapshot turns customization off and stores the single setting Full. A
                // custom snapshot turns it on and stores a comma-separated list.
                if (snapshotSettings.rbFullSnapShot.IsChecked.Value)
                {
                    taskSettings.InventoryCustomization.ApplyCustomization = false;
                }
                else
                {
                    taskSettings.InventoryCustomization.ApplyCustomization = true;
                }

                if (snapshotSettings.rbFullSnapShot.IsChecked.Value)
                {
                    checkedItems.Add("Full");
                }
                else
                {
                    // The custom list starts with the header of the first tree item, and
                    // GetAllCheckedNodes then adds the checked nodes under it. If that header is
                    // Sites and GetAllCheckedNodes adds Sub Sites, the stored value is Sites,Sub
                    // Sites.
                    Models.TreeViewModel parent = snapshotSettings.tvSchema.Items[0] as Models.TreeViewModel;
                    checkedItems.Add(parent.Header);
                    snapshotSettings.GetAllCheckedNodes(ref checkedItems, parent);
                }
                // An empty tree makes Items[0] throw after ApplyCustomization has already been set
                // to true, and Settings then keeps its earlier value.
                taskSettings.InventoryCustomization.Settings = string.Join(",", checkedItems);
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "Save", ex.Message);
            }
        }
        /// <summary>
        /// To fill the inventory settings based on the selected inventory customization
        /// </summary>
        private void GetInventoryCustomization()
        {
            try
            {
                // Each fixed report maps to a preset comma-separated list in the same format Save
                // writes. Several reports share identical lists, and a report name not listed here
                // leaves Settings unchanged.
                if (selectedReportName == "Document all site settings")
                {
                    taskSettings.InventoryCustomization.Settings = "Sites,Site Collection Settings,Sub Sites";
                }
                else if (selectedReportName == "Document all list settings")
                {
                    taskSettings.InventoryCustomization.Settings = "Sites,Sub Sites,Lists and Libraries";
                }
                else if (selectedReportName == "Document all security settings")
                {
                    taskSettings.InventoryCustomization.Settings = "Sites,Groups,Users,Site Permissions,Permission Levels,Sub Sites,Lists and Libraries,List Permissions";
                }
                else if (selectedReportName == "Document all content types")
                {
                    taskSettings.InventoryCustomization.Settings = "Sites,Sub Sites,Lists and Libraries";
                }
                else if (selectedReportName == "Document all workflows")
                {
                    taskSettings.InventoryCustomization.Settings = "Sites,Workflows,Lists and Libraries,Workflow Association";
                }
                else if (selectedReportName == "Document all web parts")
                {
                    taskSettings.InventoryCustomization.Settings = "Sites,Sub Sites,Lists and Libraries";
                }
                else if (selectedReportName == "Document all site pages")
                {
                    taskSettings.InventoryCustomization.Settings = "Sites,Workflows,Lists and Libraries,Workflow Association";
                }
                else if (selectedReportName == "Document all list content with metadata")
                {
                    taskSettings.InventoryCustomization.Settings = "Sites,Sub Sites,Lists and Libraries,List Content With Metadata";
                }
                else if (selectedReportName == "Document everything")
                {
                    // Document everything uses the same Full value that Save writes for a full
                    // snapshot.
                    taskSettings.InventoryCustomization.Settings = "Full";
                }
            }

            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "GetInventoryCustomization", ex.Message);
            }
        }
        #region Private methods
        /// <summary>
        /// Returns the report date range filter category based on the 
        /// provided report name.
        /// </summary>
        /// <param name="reportName">
        /// Selected report name
        /// </param>
        /// <returns>
        /// True/False
        /// </returns>
        private bool DoesReportHasDateRangeOption(string reportName)
        { 
            bool result = false;
            try
            {
                // Only members of reportWithScope get a date range. This is the same list
                // GetReportCategory checks first and maps to Site, so reports in the List or
                // WebApp category never show the date options.
                if (reportWithScope.Contains(reportName))
                {
                    result = true;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "DoesReportHasDateRangeOption", ex.Message);
            }
            return result;
        }
        #endregion Private methods

    }
}
