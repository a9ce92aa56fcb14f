/*
 * Checks the export, e-mail and publish settings on the report options page before a report is
 * generated, and returns true only when every enabled option passes. It first copies the control
 * values on the dispatcher thread, then runs the checks on those copies and on the exportFileName
 * and publishFileName fields. When a check fails, it writes a message to lblErrorMessage, shows
 * errorPanel, hides progressPanel, re-enables btnGenerate, and stops at that first failure. Name
 * templates are expanded in place, so the fields keep the final file names after a successful
 * call.
 */
using System;
using System.IO;
using System.Linq;
using System.Net.Mail;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.DirectoryServices;
using System.Text.RegularExpressions;
using System.Security.Principal;
using VBA = Pelvera.Windows.Application;
using Pelvera.Windows.Application;
using Pelvera.Windows.Application.Logging;
using System.Data.SqlClient;
using Microsoft.SharePoint.Client;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for ReportOptions.xaml
    /// </summary>
    public partial class ReportOptions : Page
    {
        /// <summary>
        /// Checks run in a fixed order: export, then e-mail, then publish. Any exception is written
        /// to the error log by message only, and the method then returns whatever value held at
        /// that moment.
        /// </summary>
        public async Task<bool> ValidateExportSettings()
        {
            // value is the method's result. It also holds the publish path existence check, which
            // the method returns at its end if the publish name checks pass.
            bool value = true;
            try
            {
                // If cancellation was already requested, the method returns false before it reads
                // any control. Convert.ToBoolean of null gives false.
                if (cancellationTokenSource.IsCancellationRequested) return Convert.ToBoolean(null);
                bool exportCheck = false;
                string exportPath = "";
                bool emailCheck = false;
                string toAddress = "";
                string toAddressTag = "";
                bool publishCheck = false;
                string publishPath = "";
                string publishPathTag = "";
                // WPF controls can only be read on their dispatcher thread. Awaiting the
                // DispatcherOperation lets this delegate finish and fill the locals before any
                // check below reads them.
                await Application.Current.Dispatcher.BeginInvoke((Action)delegate
                {
                    exportCheck = checkBoxCreateExcel.IsChecked == true;
                    exportPath = txtBoxSaveAsExcel.Text;
                    // exportFileName and publishFileName are fields, not locals. The raw template
                    // text is written into them here and replaced by the expanded names further
                    // down.
                    exportFileName = txtBoxHtmlExcelCSVName.Text;
                    publishFileName = txtPublishFileName.Text;
                    emailCheck = chkMail.IsChecked == true;
                    toAddress = txtToAddress.Text;
                    // The Tag is turned into a string here, on the UI thread, and is later used as
                    // the fallback address when the typed text does not look like one.
                    toAddressTag = txtToAddress.Tag != null ? txtToAddress.Tag.ToString() : null;
                    publishCheck = checkBoxToSharePoint.IsChecked == true;
                    publishPath = txtPublishPath.Text;
                    publishPathTag = txtPublishPath.Tag != null ? txtPublishPath.Tag.ToString() : null;
                });
                if (exportCheck)
                {
                    // Blank text and the bare root or current-directory forms "\", "." and "/" are
                    // rejected before the disk is touched.
                    if (exportPath.Trim() == "" || exportPath.Trim() == "\\" || exportPath.Trim() == "." || exportPath.Trim() == "/")
                    {
                        // Every failure branch uses this same UI update before returning false, so
                        // the user can correct the field and press btnGenerate again.
                        await Application.Current.Dispatcher.BeginInvoke((Action)delegate
                        {
                            lblErrorMessage.Text = "Please provide valid NFS path of the export reports";
                            errorPanel.Visibility = Visibility.Visible;
                            progressPanel.Visibility = Visibility.Collapsed;
                            btnGenerate.IsEnabled = true;
                        });
                        return value = false;
                    }
                    // Directory.Exists returns false for a missing folder, an unreadable one or a
                    // malformed path, so all three cases produce the same message.
                    if (!Directory.Exists(exportPath))
                    {
                        await Application.Current.Dispatcher.BeginInvoke((Action)delegate
                        {
                            lblErrorMessage.Text = "Please provide valid NFS path of the export reports";
                            errorPanel.Visibility = Visibility.Visible;
                            progressPanel.Visibility = Visibility.Collapsed;
                            btnGenerate.IsEnabled = true;
                        });
                        return value = false;
                    }
                    // This queues an empty delegate and waits until the dispatcher has run it. No
                    // state is read or changed.
                    await Application.Current.Dispatcher.BeginInvoke((Action)delegate { });
                    // TrimStart removes only leading whitespace, so a name made only of spaces
                    // counts as empty and goes to the else branch.
                    if (exportFileName.TrimStart() != "")
                    {
                        // Expands the name template. Angle brackets are dropped, then the
                        // placeholder words are replaced. For example, "<ReportName_Timestamp>"
                        // with selectedReportName "Sales" becomes "Sales_" followed by the time in
                        // yyyyMMdd-HHmmss form. The substitution is literal, so any other
                        // occurrence of "ReportName" or "Timestamp" in a typed name is replaced as
                        // well.
                        exportFileName = exportFileName.Replace("<", ""); exportFileName = exportFileName.Replace(">", ""); exportFileName = exportFileName.Replace("ReportName", selectedReportName);
                        // Both placeholders are replaced in the same pass, so a single template
                        // can hold the report name and the time together.
                        exportFileName = exportFileName.Replace("Timestamp", DateTime.Now.ToString("yyyyMMdd-HHmmss"));
                        // The check runs after substitution, so characters coming from selectedReportName
                        // are also tested.
                        if (invalidNameCharacters.IsMatch(exportFileName.TrimStart()))
                        {
                            await Application.Current.Dispatcher.BeginInvoke((Action)delegate
                            {
                                lblErrorMessage.Text = "XLSX Filename specified contains an invalid character";
                                errorPanel.Visibility = Visibility.Visible;
                                progressPanel.Visibility = Visibility.Collapsed;
                                btnGenerate.IsEnabled = true;
                            });
                            // Convert.ToBoolean of null is false, so this branch also reports
                            // failure.
                            return value = Convert.ToBoolean(null);
                        }
                        // A template can become empty after expansion. For example, "<>" loses
                        // both brackets and leaves "". "<ReportName>" also becomes "" when
                        // selectedReportName is empty.
                        if (exportFileName.TrimStart() == "")
                        {
                            await Application.Current.Dispatcher.BeginInvoke((Action)delegate
                            {
                                lblErrorMessage.Text = "Export reports : Please provide a valid XLSX filename like fileName.xlsx or <ReportName_Timestamp>";
                                errorPanel.Visibility = Visibility.Visible;
                                progressPanel.Visibility = Visibility.Collapsed;
                                btnGenerate.IsEnabled = true;
                            });
                            return value = false;
                        }
                        else
                        {
                            await Application.Current.Dispatcher.BeginInvoke((Action)delegate { });
                            // Leading spaces are removed and ".xlsx" is always appended. For
                            // example, "  Q1" becomes "Q1.xlsx", and trailing spaces stay in the
                            // name.
                            exportFileName = exportFileName.TrimStart() + ".xlsx";
                        }
                    }
                    else
                    {
                        await Application.Current.Dispatcher.BeginInvoke((Action)delegate
                        {
                            lblErrorMessage.Text = "Export reports : Please provide a valid XLSX filename like fileName.xlsx or <ReportName_Timestamp>";
                            errorPanel.Visibility = Visibility.Visible;
                            progressPanel.Visibility = Visibility.Collapsed;
                            btnGenerate.IsEnabled = true;
                        });
                        return value = false;
                    }
                }
                if (emailCheck)
                {
                    // The e-mail checks run only when chkMail is ticked, and an empty or all-space
                    // To box fails at once.
                    if (toAddress.Trim() == "")
                    {
                        await Application.Current.Dispatcher.BeginInvoke((Action)delegate
                        {
                            lblErrorMessage.Text = "Please provide To address for E-mail notification of the export";
                            errorPanel.Visibility = Visibility.Visible;
                            progressPanel.Visibility = Visibility.Collapsed;
                            btnGenerate.IsEnabled = true;
                        });
                        return value = false;
                    }
                    await Application.Current.Dispatcher.BeginInvoke((Action)delegate { });
                    if (toAddress.Trim().Contains('@') && toAddress.Trim().Contains('.'))
                    {
                        toAddress = toAddress.Trim().Trim();
                    }
                    else if(toAddressTag!=null)
                    {
                        // When the typed text does not look like an address, the Tag value
                        // replaces it, and only that value is tested against the pattern.
                        toAddress = toAddressTag;
                        Regex re = new Regex(@"\s*\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*\s*");
                        bool isValid = re.IsMatch(toAddress);
                        if(isValid == true)
                        {

                        }
                        else
                        {
                            await Application.Current.Dispatcher.BeginInvoke((Action)delegate
                            {
                                lblErrorMessage.Text = "Please provide To address for E-mail notification of the export";
                                errorPanel.Visibility = Visibility.Visible;
                                progressPanel.Visibility = Visibility.Collapsed;
                                btnGenerate.IsEnabled = true;
                            });
                            return value = false;
                        }
                    }
                    else
                    {
                        await Application.Current.Dispatcher.BeginInvoke((Action)delegate
                        {
                            lblErrorMessage.Text = "Please provide To address for E-mail notification of the export";
                            errorPanel.Visibility = Visibility.Visible;
                            progressPanel.Visibility = Visibility.Collapsed;
                            btnGenerate.IsEnabled = true;
                        });
                        return value = false;
                    }
                }
                if (publishCheck)
                {
                    // Publish checks run only when checkBoxToSharePoint is ticked, and a blank
                    // path fails before any disk access.
                    if (publishPath.Trim() == "")
                    {
                        await Application.Current.Dispatcher.BeginInvoke((Action)delegate
                        {
                            lblErrorMessage.Text = "Please provide valid NFS path of the publish reports";
                            errorPanel.Visibility = Visibility.Visible;
                            progressPanel.Visibility = Visibility.Collapsed;
                            btnGenerate.IsEnabled = true;
                        });
                        return value = false;
                    }
                    await Application.Current.Dispatcher.BeginInvoke((Action)delegate { });
                    // The existence check runs on a thread-pool thread, so a slow network path
                    // does not stall the dispatcher thread. Its result is written straight into
                    // value.
                    await Task.Run(() => { value = Directory.Exists(publishPath); });
                    // On a missing path this shows the error panel, and control then moves on to
                    // the publish name checks, with value still false.
                    if (!value)
                    {
                        await Application.Current.Dispatcher.BeginInvoke((Action)delegate
                        {
                            lblErrorMessage.Text = "Please provide valid NFS path of the publish reports";
                            errorPanel.Visibility = Visibility.Visible;
                            progressPanel.Visibility = Visibility.Collapsed;
                            btnGenerate.IsEnabled = true;
                        });
                    }
                    // Leading whitespace alone counts as no name, as it does for the export name
                    // above.
                    if (publishFileName.TrimStart() != "")
                    {
                        // This uses the same template expansion as the export name, so both files
                        // get the same selectedReportName and timestamp format.
                        publishFileName = publishFileName.Replace("<", ""); publishFileName = publishFileName.Replace(">", ""); publishFileName = publishFileName.Replace("ReportName", selectedReportName);
                        publishFileName = publishFileName.Replace("Timestamp", DateTime.Now.ToString("yyyyMMdd-HHmmss"));
                        // Characters that come from selectedReportName are tested here too,
                        // because the check runs after substitution.
                        if (invalidNameCharacters.IsMatch(publishFileName.TrimStart()))
                        {
                            await Application.Current.Dispatcher.BeginInvoke((Action)delegate
                            {
                                lblErrorMessage.Text = "Publish reports : XLSX Filename specified contains an invalid character";
                                errorPanel.Visibility = Visibility.Visible;
                                progressPanel.Visibility = Visibility.Collapsed;
                                btnGenerate.IsEnabled = true;
                            });
                            return value = false;
                        }
                        // An expansion that ends up empty, such as "<>", is rejected with the
                        // shared filename message.
                        if (publishFileName.TrimStart() == "")
                        {
                            await Application.Current.Dispatcher.BeginInvoke((Action)delegate
                            {
                                lblErrorMessage.Text = "Export reports : Please provide a valid XLSX filename like fileName.xlsx or <ReportName_Timestamp>";
                                errorPanel.Visibility = Visibility.Visible;
                                progressPanel.Visibility = Visibility.Collapsed;
                                btnGenerate.IsEnabled = true;
                            });
                            return value = false;
                        }
                        else
                        {
                            await Application.Current.Dispatcher.BeginInvoke((Action)delegate { });
                            // This follows the same rule as the export name: leading spaces are
                            // removed and ".xlsx" is appended.
                            publishFileName = publishFileName.TrimStart() + ".xlsx";
                        }
                    }
                    else
                    {
                        // An empty publish name gets the same message text as an empty export
                        // name.
                        await Application.Current.Dispatcher.BeginInvoke((Action)delegate
                        {
                            lblErrorMessage.Text = "Export reports : Please provide a valid XLSX filename like fileName.xlsx or <ReportName_Timestamp>";
                            errorPanel.Visibility = Visibility.Visible;
                            progressPanel.Visibility = Visibility.Collapsed;
                            btnGenerate.IsEnabled = true;
                        });
                        return value = false;
                    }
                }
            }
            catch (Exception ex) 
            {
                // Only ex.Message is recorded, under the page and method names, and the exception
                // is not rethrown.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions","ValidateExportSettings", ex.Message); 
            }
            // This is reached when every enabled check passed, or after the publish path check or
            // a caught exception. It returns the current value.
            return value;           
        }
    }
}
