/*
 * Code-behind handlers for the report options page that show help dialogs, keep the number-of-days
 * box numeric, hide validation error panels as the user types and drive the report progress and
 * result views. The days box relies on a two-step check shared through textBeforePaste and
 * pasteCheckPending: a Ctrl+V key press records the text first, and the next TextChanged validates
 * the whole box. Cancelling and the result-view updates share cancellationTokenSource, which both
 * view methods read before acting.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.ServiceModel;
using System.IO;
using System.Diagnostics;
using System.ComponentModel;
using Pelvera.SPInsight.Core.Models;
using System.Text.RegularExpressions;
using System.Windows.Shell;
using MessageBox = System.Windows.MessageBox;
using Pelvera.SPInsight.Models;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for ReportOptions.xaml
    /// </summary>
    public partial class ReportOptions : System.Windows.Controls.Page, System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector
    {

        private void AddSchedule(object sender, RoutedEventArgs e)//Add Schedules 
        {
            try
            {
                // The help text and the button are passed to the Home window's HelpDialog. Any
                // exception here, including a main window that is not a Home, is logged and not
                // shown to the user.
                Home DockitSPMgr = System.Windows.Application.Current.MainWindow as Home;
                string Title;
                string Content;
                Title = "Schedule Settings :";
                Content = "Dockit SharePoint Manager has an offline report generation option which allows the user to schedule multiple reports to be run at same time. For this you need to provide schedule time and the password.";
                DockitSPMgr.HelpDialog(Title, Content, btnScheduleHelp);

            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "HelpButton_Click", ex.Message);
            }
        }
        private void DeliverySettings(object sender, RoutedEventArgs e)////ScheduleDelivery settings
        {
            try
            {
                Home DockitSPMgr = System.Windows.Application.Current.MainWindow as Home;
                string Title;
                string Content;
                Title = "Delivery Settings :";
                Content = "Select any delivery option - export reports to a file, publish to a SharePoint library and/or e-mail to users.";
                DockitSPMgr.HelpDialog(Title, Content, btnDeliveryHelp);
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "HelpButton_Click1", ex.Message);
            }
        }
        /// <summary>
        /// Int32.TryParse sets the result. "30" gives true, while "3a", an empty string and
        /// "2147483648" (past Int32.MaxValue) give false.
        /// </summary>
        private bool IsValidnumber(string input)
        {
            int nout;

            if (!Int32.TryParse(input, out nout))
            {
                return false;
            }

            return true;
        }

        private void NdaysBox_PreviewKeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            try
            {
                // Any key press in the days box clears its date-range error.
                dateRangeErrorPanel.Visibility = Visibility.Collapsed;
                if (e.Key == System.Windows.Input.Key.V)
                {
                    // The modifiers must equal Control alone, so Ctrl+Shift+V does not record the
                    // text or set the flag.
                    if (System.Windows.Input.Keyboard.Modifiers == System.Windows.Input.ModifierKeys.Control)
                    {
                        // The text is saved before the paste lands so that NdaysBox_TextChanged
                        // can put it back if the pasted result is not a number.
                        textBeforePaste = txtBoxLastDaysExpdr.Text;
                        pasteCheckPending = true;
                    }
                }
            }
            catch (Exception ex)
            {

                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "NdaysBox_PreviewKeyDown", ex.Message);
            }
        }

        private void WorningClick(object sender, RoutedEventArgs e)
        {
            // The progress panel is hidden even if there is no cancellation source to cancel.
            progressPanel.Visibility = Visibility.Collapsed;
            try
            {
                if (cancellationTokenSource != null)
                {
                    cancellationTokenSource.Cancel();
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
            // The button is enabled again after the try block, so it comes back even when Cancel
            // throws and the message box is shown.
            btnGenerate.IsEnabled = true;

        }

        /// <summary>
        /// This handler and the four after it each hide one error panel as soon as the user types
        /// in the field linked to it.
        /// </summary>
        private void TxtAttatchmentFatlocation_PreviewKeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            libraryLocationErrorPanel.Visibility = Visibility.Collapsed;
        }

        private void PortAttgFatName_PreviewKeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            publishFileNameErrorPanel.Visibility = Visibility.Collapsed;
        }

        private void txtReportsFatlocation_PreviewKeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            emailErrorPanel.Visibility = Visibility.Collapsed;
        }

        private void PortNumber_PreviewKeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            fileNameErrorPanel.Visibility = Visibility.Collapsed;
        }

        private void ExporttxtBoxFormat_PreviewKeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            ErrorMsgForStorageReportPath.Visibility = Visibility.Collapsed;
        }

        private void NdaysBox_PreviewTextInput(object sender, System.Windows.Input.TextCompositionEventArgs e)
        {
            try
            {
                // The pattern matches any run of non-digit characters. Typing "-" or "a" is
                // blocked, while "7" passes. A paste does not reach this handler, which is why the
                // paste flag exists.
                Regex regex = new Regex("[^0-9]+");
                e.Handled = regex.IsMatch(e.Text);
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "NdaysBox_PreviewTextInput", ex.Message);
            }
        }

        private void NdaysBox_TextChanged(object sender, TextChangedEventArgs e)
        {

            // Only the first text change after a Ctrl+V is checked, because the flag is cleared at
            // the end of this block. With "12" saved before the paste, pasting "x" gives "12x",
            // which fails parsing and is put back to "12". A paste that leaves the box empty is
            // also rolled back.
            if (pasteCheckPending)
            {
                if (IsValidnumber(txtBoxLastDaysExpdr.Text) == false)
                {
                    txtBoxLastDaysExpdr.Text = textBeforePaste;
                    e.Handled = true;
                }
                pasteCheckPending = false;
            }
        }

        private void SetAutoCompleteItems()
        {
            // cancellationTokenSource is read without a null check, so it must be set before this
            // runs. Nothing happens after cancellation.
            if (!cancellationTokenSource.IsCancellationRequested)
            {
                if (window.contextPage.contextFrame.Content is ViewReport)
                {
                    ViewReport vs = window.contextPage.contextFrame.Content as ViewReport;
                    // These settings put the result view into the state for a new report: no job
                    // id yet, the selected name and type, dpd shown, the listed panels and cancel
                    // button hidden, and the validation message shown.
                    vs.viewResult.resultJobId = 0;
                    vs.viewResult.currentReportName = selectedReportName;
                    vs.viewResult.currentReportType = reportType;
                    vs.viewResult.currentReportState = ReportState.NewReport;
                    vs.viewResult.reportListView.Visibility = Visibility.Collapsed;
                    vs.viewResult.dpd.Visibility = Visibility.Visible;
                    vs.viewResult.doh.Visibility = Visibility.Collapsed; 
                    vs.viewResult.dob.Visibility = Visibility.Collapsed;
                    vs.viewResult.pEJ2aZ.Visibility = Visibility.Collapsed;
                    vs.viewResult.reportProgressText.Text = "Validating the report details...";
                    vs.viewResult.dos.Visibility = Visibility.Collapsed; 
                    vs.viewResult.btnCancelReport.Visibility = Visibility.Collapsed;
                    vs.viewResult.dpb.Visibility = Visibility.Collapsed;


                }
            }
        }
        private void ResetBindingReport()
        {
            // This also needs cancellationTokenSource to be set and skips all work once
            // cancellation is requested.
            if (!cancellationTokenSource.IsCancellationRequested)
            {
                ViewReport itemSelected = window.contextPage.contextFrame.Content as ViewReport;
                // The navigation happens only when a ViewReport is in the context frame and it
                // holds a reportOptions page. The progress panel on that page is hidden before the
                // content frame returns to it.
                if ((itemSelected != null) && (itemSelected.reportOptions != null))
                {
                    itemSelected.reportOptions.progressPanel.Visibility = System.Windows.Visibility.Collapsed;
                    itemSelected.contentFrame.Navigate(itemSelected.reportOptions);
                }
            }
        }


    }
}
