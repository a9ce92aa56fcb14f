namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Scenario ReportOptions.
    /// </summary>
    public partial class ReportOptions : System.Windows.Controls.Page
    {
        /// <summary>
        /// Cancel Export validation.
        /// </summary>
        private void PtdCancelExport()
        {
            // The Show helpers share one pattern. They expand deliveryExpander so the message is visible,
            // hide progressPanel while keeping its layout space, and re-enable btnGenerate so the user can
            // correct the input and retry.
            this.deliveryExpander.IsExpanded = true;
            this.storageReportPathErrorText.Text = "Export Location is blank or invalid";
            this.ErrorMsgForStorageReportPath.Visibility = System.Windows.Visibility.Visible;
            this.progressPanel.Visibility = System.Windows.Visibility.Hidden;
            this.btnGenerate.IsEnabled = true;
        }

        /// <summary>
        /// To validate if directory exists.
        /// </summary>
        private void ShowExportLocationInvalidError()
        {
            this.deliveryExpander.IsExpanded = true;
            this.storageReportPathErrorText.Text = "Export Location is invalid.";
            this.ErrorMsgForStorageReportPath.Visibility = System.Windows.Visibility.Visible;
            this.progressPanel.Visibility = System.Windows.Visibility.Hidden;
            this.btnGenerate.IsEnabled = true;
        }

        /// <summary>
        /// To validate if Directory exists.
        /// </summary>
        private void HideExportLocationError()
        {
            // Collapsed removes the error element from layout entirely, unlike the Hidden state
            // used for progressPanel, which keeps its space.
            this.ErrorMsgForStorageReportPath.Visibility = System.Windows.Visibility.Collapsed;
        }

        /// <summary>
        /// Cancel Export File Name validation.
        /// </summary>
        private void ShowFileNameBlankError()
        {
            this.deliveryExpander.IsExpanded = true;
            this.fileNameErrorText.Text = "File Name is blank or invalid";
            this.fileNameErrorPanel.Visibility = System.Windows.Visibility.Visible;
            this.progressPanel.Visibility = System.Windows.Visibility.Hidden;
            this.btnGenerate.IsEnabled = true;
        }

        /// <summary>
        /// To validate if file name given is valid.
        /// </summary>
        private void ShowFileNameInvalidError()
        {
            this.deliveryExpander.IsExpanded = true;
            this.fileNameErrorText.Text = "File Name is blank or invalid";
            this.fileNameErrorPanel.Visibility = System.Windows.Visibility.Visible;
            this.progressPanel.Visibility = System.Windows.Visibility.Hidden;
            this.btnGenerate.IsEnabled = true;
        }

        /// <summary>
        /// To validate if file name given is valid.
        /// </summary>
        private void HideFileNameError()
        {
            this.fileNameErrorPanel.Visibility = System.Windows.Visibility.Collapsed;
        }

        /// <summary>
        /// To validate if file name given is valid.
        /// </summary>
        private void ShowFileNameError()
        {
            this.deliveryExpander.IsExpanded = true;
            this.fileNameErrorText.Text = "File Name is blank or invalid";
            this.fileNameErrorPanel.Visibility = System.Windows.Visibility.Visible; ;
            this.progressPanel.Visibility = System.Windows.Visibility.Hidden;
            this.btnGenerate.IsEnabled = true;
        }

        /// <summary>
        /// Cancel Email Address validation.
        /// </summary>
        private void ShowEmailAddressError()
        {
            this.deliveryExpander.IsExpanded = true;
            this.emailErrorText.Text = "To address must be a valid e-mail address";
            this.emailErrorPanel.Visibility = System.Windows.Visibility.Visible;
            this.progressPanel.Visibility = System.Windows.Visibility.Hidden;
            this.btnGenerate.IsEnabled = true;
        }

        /// <summary>
        /// To validate if Email Address is valid.
        /// </summary>
        private void HideEmailAddressError()
        {
            this.emailErrorPanel.Visibility = System.Windows.Visibility.Collapsed;
        }

        /// <summary>
        /// To validate if Email Address is valid.
        /// </summary>
        private void ShowEmailAddressBlankError()
        {
            this.deliveryExpander.IsExpanded = true;
            this.emailErrorText.Text = "To address must be a valid e-mail address";
            this.emailErrorPanel.Visibility = System.Windows.Visibility.Visible;
            this.progressPanel.Visibility = System.Windows.Visibility.Hidden;
            this.btnGenerate.IsEnabled = true;
        }

        /// <summary>
        /// To validate if Email Address is valid.
        /// </summary>
        private void ShowEmailAddressInvalidError()
        {
            this.deliveryExpander.IsExpanded = true;
            this.emailErrorText.Text = "To address must be a valid e-mail address";
            this.emailErrorPanel.Visibility = System.Windows.Visibility.Visible;
            this.progressPanel.Visibility = System.Windows.Visibility.Hidden;
            this.btnGenerate.IsEnabled = true;
        }

        /// <summary>
        /// Library Location validation.
        /// </summary>
        private void ShowLibraryLocationError()
        {
            this.deliveryExpander.IsExpanded = true;
            this.libraryLocationErrorText.Text = "Library Location is blank or invalid";
            this.libraryLocationErrorPanel.Visibility = System.Windows.Visibility.Visible;
            this.progressPanel.Visibility = System.Windows.Visibility.Hidden;
            this.btnGenerate.IsEnabled = true;
        }

        /// <summary>
        /// Hide Library Location validation.
        /// </summary>
        private void HideLibraryLocationError()
        {
            this.libraryLocationErrorPanel.Visibility = System.Windows.Visibility.Collapsed;
        }

        /// <summary>
        /// To validate if publish path is invalid.
        /// </summary>
        private void ShowPublishPathInvalidError()
        {
            // Unlike the other Show helpers, this one collapses progressPanel instead of hiding it and
            // leaves btnGenerate unchanged. It also makes libraryLocationErrorText itself visible before setting its text.
            this.deliveryExpander.IsExpanded = true;
            this.progressPanel.Visibility = System.Windows.Visibility.Collapsed;
            this.libraryLocationErrorPanel.Visibility = System.Windows.Visibility.Visible;
            this.libraryLocationErrorText.Visibility = System.Windows.Visibility.Visible;
            this.libraryLocationErrorText.Text = "Publish Path is Invalid.";
        }

        /// <summary>
        /// To validate if file name given is valid.
        /// </summary>
        private void ShowPublishFileNameBlankError()
        {
            this.deliveryExpander.IsExpanded = true;
            this.publishFileNameErrorText.Text = "File Name is blank or invalid";
            this.publishFileNameErrorPanel.Visibility = System.Windows.Visibility.Visible;
            this.progressPanel.Visibility = System.Windows.Visibility.Hidden;
            this.btnGenerate.IsEnabled = true;
        }

        /// <summary>
        /// To validate if file name given is valid.
        /// </summary>
        private void ShowPublishFileNameInvalidError()
        {
            this.deliveryExpander.IsExpanded = true;
            this.publishFileNameErrorText.Text = "File Name is blank or invalid";
            this.publishFileNameErrorPanel.Visibility = System.Windows.Visibility.Visible;
            this.progressPanel.Visibility = System.Windows.Visibility.Hidden;
            this.btnGenerate.IsEnabled = true;
        }

        /// <summary>
        /// To validate if file name given is valid.
        /// </summary>
        private void HidePublishFileNameError()
        {
            this.publishFileNameErrorPanel.Visibility = System.Windows.Visibility.Collapsed;
        }

        /// <summary>
        /// To validate if file name given is valid.
        /// </summary>
        private void ShowPublishFileNameError()
        {
            this.deliveryExpander.IsExpanded = true;
            this.publishFileNameErrorText.Text = "File Name is blank or invalid";
            this.publishFileNameErrorPanel.Visibility = System.Windows.Visibility.Visible;
            this.progressPanel.Visibility = System.Windows.Visibility.Hidden;
            this.btnGenerate.IsEnabled = true;
        }

        /// <summary>
        /// Enable Pagination Loader.
        /// </summary>
        private void ShowProgressLoader()
        {
            // Only listTemplatesLoading is shown here. Hiding it is left to other code.
            this.listTemplatesLoading.Visibility = System.Windows.Visibility.Visible;
        }

        /// <summary>
        /// Click event handler for contentPresenter.
        /// </summary>
        /// <param name="sender">object.</param>
        /// <param name="e">MouseButtonEventArgs.</param>
        private async void ContentPresenter_MouseLeftButtonDown
        (
            object sender,
            System.Windows.Input.MouseButtonEventArgs e
        )
        {
            try
            {
                // BeginInvoke queues the toggle onto the dispatcher instead of running it inside
                // the mouse event. The inner catch logs errors thrown by the toggle itself. The
                // outer catch only sees errors from scheduling or awaiting it.
                await Dispatcher.BeginInvoke((System.Action)delegate
                {
                    try
                    {
                        // Only a Border whose templated parent is a ComboBox reacts. Clicks from
                        // any other sender are ignored.
                        if
                        (
                            sender is System.Windows.Controls.Border
                                &&
                            ((System.Windows.Controls.Border)sender).TemplatedParent is System.Windows.Controls.ComboBox
                        )
                        {
                            var combobox =
                                (System.Windows.Controls.ComboBox)((System.Windows.Controls.Border)sender).TemplatedParent;

                            // Each click flips the drop-down state, so a second click on the same
                            // border closes it again.
                            if (combobox.IsDropDownOpen)
                            {
                                combobox.IsDropDownOpen = false;
                            }
                            else
                            {
                                combobox.IsDropDownOpen = true;
                            }
                        }
                    }
                    catch (System.Exception ex)
                    {
                        Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "contentPresentot_MouseLeftButtonDown", ex.Message);
                    }

                });
            }
            catch (System.Exception ex)
            {
                Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "contentPresenter_MouseLeftButtonDown", ex.Message);
            }
        }

        /// <summary>
        /// Select Filter Type.
        /// </summary>
        private void ResetFilterType()
        {
            // The Clear step comes first, so repeated calls always leave exactly one item, "All".
            this.cmbListSelection.Items.Clear();
            this.cmbListSelection.Items.Add("All");
        }

        /// <summary>
        /// Initialize ReportOptions.
        /// </summary>
        public async System.Threading.Tasks.Task InitializeReportOptions()
        {
            // SetAutoCompleteItems is queued on the dispatcher and awaited before ValidationGivenReportDetailsAsync runs. The result of ValidationGivenReportDetailsAsync
            // then selects either RunReportAsync or the ResetBindingReport dispatcher step.
            await Dispatcher.BeginInvoke((System.Action)SetAutoCompleteItems);

            if
            (
                await ValidationGivenReportDetailsAsync() == true
            )
            {
                await RunReportAsync();
            }
            else
            {
                await Dispatcher.BeginInvoke((System.Action)ResetBindingReport);
            }
        }

        /// <summary>
        /// Refresh the page on the dispatcher.
        /// </summary>
        private async System.Threading.Tasks.Task RefreshOnDispatcherAsync()
        {
            await Dispatcher.BeginInvoke((System.Action)ResetBindingReport);
        }

        /// <summary>
        /// Validation givenReportDetailsAsync.
        /// </summary>
        /// <returns>bool.</returns>
        private async System.Threading.Tasks.Task<bool> ValidationGivenReportDetailsAsync()
        {
            try
            {
                // Failures are collected in result rather than returned at once, so every
                // applicable inline error is shown in one pass. Only the IsValidURL check stops
                // validation immediately.
                var result = true;

                if
                (
                    await IsValidURL() != true
                )
                {
                    return false;
                }

                // The IsValidDateRange check runs for every report whose range RunReportAsync saves, and its
                // failure sets result to false without stopping the remaining checks.
                if (this.reportProperties.HasDateRange || GetPrimaryKeywordsForTimeFrame(this.selectedReportName) != "")
                {
                    await Dispatcher.BeginInvoke((System.Action)delegate
                    {
                        // Each dispatcher block checks cancellation first. A cancelled run skips
                        // that check and leaves result as it was, so cancellation alone never
                        // turns a passing result into a failure.
                        if (this.cancellationTokenSource.IsCancellationRequested)
                        {
                            return;
                        }

                        if (IsValidDateRange() != true)
                        {
                            result = false;
                        }
                    });
                }

                // The "Select atleast one user" rule applies only to these six report types,
                // matched by exact, case-sensitive string.
                if
                (
                    this.selectedReportName == "Effective Permissions of Sites"
                    ||
                    this.selectedReportName == "Effective Permissions of Lists"
                    ||
                    this.selectedReportName == "Effective Permissions of List Items"
                    ||
                    this.selectedReportName == "Effective Permissions of Users"
                    ||
                    this.selectedReportName == "User Visits"
                    ||
                    this.selectedReportName == "Inaccessible Objects"
                )
                {
                    await Dispatcher.BeginInvoke((System.Action)delegate
                    {
                        if (this.cancellationTokenSource.IsCancellationRequested)
                        {
                            return;
                        }

                        // The rule fails only when rboSelectedUsers is checked and the SelectedUsersList list is empty. A
                        // null IsChecked is treated as unchecked.
                        if
                        (
                            this.rboSelectedUsers.IsChecked == true
                            &&
                            this.SelectedUsersList.Items.Count == 0
                        )
                        {
                            this.usersErrorText.Text = "Select atleast one user.";
                            this.usersErrorPanel.Visibility = System.Windows.Visibility.Visible;
                            this.progressPanel.Visibility = System.Windows.Visibility.Hidden;
                            this.btnGenerate.IsEnabled = true;
                            result = false;
                        }
                    });
                }

                // The ValidateExportSettings check runs outside the dispatcher and is awaited directly. A false
                // result marks validation as failed but the delivery checks still run.
                if
                (
                    await ValidateExportSettings() != true
                )
                {
                    result = false;
                }

                await Dispatcher.BeginInvoke((System.Action)delegate
                {
                    if (this.cancellationTokenSource.IsCancellationRequested)
                    {
                        return;
                    }

                    // IsChecked.Value throws InvalidOperationException when the box is in its
                    // indeterminate (null) state. The outer catch then logs it and validation
                    // returns false.
                    if
                    (
                        this.btnApplySchedules.IsChecked.Value
                        &&
                        this.checkBoxCreateExcel.IsChecked == false
                        &&
                        this.checkBoxToSharePoint.IsChecked == false
                        &&
                        this.chkMail.IsChecked == false
                    )
                    {
                        // ShowDialog blocks inside this dispatcher callback until the user closes
                        // the box. The await on line 383 does not complete before then, so later
                        // checks wait for it.
                        var MessageBox = new Pelvera.SPInsight.UserControls.ReportMessageBox();
                        MessageBox.tbxMessage.Text = "Please select any one delivery option.";
                        MessageBox.Owner = this.window;
                        MessageBox.Activate();
                        MessageBox.ShowDialog();
                        result = false;
                    }
                });

                await Dispatcher.BeginInvoke((System.Action)delegate
                {
                    if (this.cancellationTokenSource.IsCancellationRequested)
                    {
                        return;
                    }

                    // The overwrite question is asked only when checkBoxCreateExcel is checked. A missing file
                    // means no question and no change to result.
                    if (this.checkBoxCreateExcel.IsChecked == true)
                    {
                        // The folder text and the stored file name are joined with a backslash, so
                        // "C:\Reports" and "a.xlsx" give "C:\Reports\a.xlsx".
                        var fileName = this.txtBoxSaveAsExcel.Text + "\\" + this.exportFileName;

                        if (System.IO.File.Exists(fileName))
                        {
                            // The Windows Forms message box is used here for a Yes/No question.
                            // Its result decides whether the existing file is removed.
                            var quary = System.Windows.Forms.MessageBox.Show("A file with the name " + this.exportFileName + " already exists in the given path. Would you like to replace it?", "Dockit SharePoint Manager", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question);

                            if (quary == System.Windows.Forms.DialogResult.Yes)
                            {
                                // Choosing Yes deletes the existing file here, while validation is
                                // still running and before any export writes a new one; choosing
                                // No marks the whole validation as failed.
                                System.IO.File.Delete(fileName);
                            }
                            else
                            {
                                result = false;
                            }
                        }
                    }
                });

                return result;
            }
            catch (System.Exception ex)
            {
                Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "ValidationGivenReportDetails", ex.Message);
            }
            // This line is reached only after an exception has been logged, so any unexpected
            // failure counts as invalid details.
            return false;
        }
    }
}
