/*
 * Dialog for editing the SMTP server and sender address used to send e-mail. When the window
 * loads, it reads the stored export settings into the two text boxes. Saving validates both
 * inputs, writes them back through the export settings object, and then closes the window. Cancel
 * and Close instead uncheck the mail checkbox on whichever report-options or snapshot-settings
 * control opened the dialog. Typing in either box hides the message left by the last failed
 * validation.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Forms;
using System.Windows.Input;
using Window = System.Windows.Window;

namespace Pelvera.SPInsight.Dialogs
{
    public partial class MailServerSettings
    {
        #region Private Members

        /// <summary>
        /// Loaded by Load when the window opens and written by Save; SaveMailSettings obtains an
        /// instance itself if this is still null at save time.
        /// </summary>
        private Core.Models.ExportSettings _exportSettings;
        private Pages.SendMail _sendMail;
        /// <summary>
        /// Set by one of the constructors, so at most one of these two openers is non-null, and the
        /// parameterless constructor leaves both null; Cancel and Close use them to uncheck the
        /// opener's mail checkbox.
        /// </summary>
        internal Pages.ReportOptions _reportOptions;
        internal UserControls.SnapShotTaskSettings _snapShotSettings;

        #endregion

        #region Constructors

        public MailServerSettings()
        {
            this.InitializeComponent();
        }

        public MailServerSettings(Pages.ReportOptions reportOptions)
        {
            this.InitializeComponent();
            this._reportOptions = reportOptions;
        }

        public MailServerSettings(UserControls.SnapShotTaskSettings snapShortSettings)
        {
            this.InitializeComponent();
            this._snapShotSettings = snapShortSettings;
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Save All Settings
        /// </summary>
        private void Save()
        {
            // The caller must ensure _exportSettings is non-null. Values are trimmed before
            // storing, so " smtp.host " is saved as "smtp.host".
            try
            {
                this._exportSettings.exportSettings.EmailServer = this.txtSMTP.Text.Trim();
                this._exportSettings.exportSettings.EmailAddress = this.txtEmailAddress.Text.Trim();
                this._exportSettings.Save();
                // Shown only after Save() returns without throwing; SaveMailSettings collapsed it
                // beforehand, so after a failure it stays hidden and the error goes only to the
                // log.
                this.txtPasswordStatus.Visibility = Visibility.Visible;
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("PublishSettings", "save", ex.Message);
            }
        }

        /// <summary>
        /// Save
        /// </summary>
        private void btnSave_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // SaveMailSettings is async void and catches its own exceptions; this try covers
                // only what is thrown before its first await.
                this.SaveMailSettings();
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("PublishSettings", "BtnSave_Click", ex.Message);
            }
        }

        /// <summary>
        /// Validate, Save and Close
        /// </summary>
        private async void SaveMailSettings()
        {            
            try
            {
                // Clear the messages from a previous attempt before validating again.
                this.txtPasswordStatus.Visibility = Visibility.Collapsed;
                this.txtValidationStatus.Visibility = Visibility.Hidden;

                // On failure ValidateMailSetting has already shown the reason, and the dialog
                // stays open.
                if (!this.ValidateMailSetting())
                {
                    return;
                }

                string configFolderPath = Core.TaskManagerBase.ConfigFolderPath;
                if (!string.IsNullOrEmpty(this.txtSMTP.Text.Trim()))
                {
                    // This is null here when Load did not obtain an instance.
                    if (this._exportSettings != null)
                    {
                        this.Save();
                    }
                    else
                    {
                        this._exportSettings = new Core.Models.ExportSettings(configFolderPath);
                        this._exportSettings = Core.Models.ExportSettings.CreateInstance(true);
                        this.Save();
                    }
                }                
                // Closing is queued on the dispatcher and awaited, so the window closes after the
                // current click handling finishes; it closes even if Save logged an error, because
                // Save catches its own exceptions.
                await Dispatcher.BeginInvoke(new Action(this.CloseDialog));                
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("MailServerSetting", "Save", ex.Message);
            }
        }

        /// <summary>
        /// Validate for Mail Settings
        /// </summary>
        private bool ValidateMailSetting()
        {
            try
            {
                // Checks run in order and stop at the first failure, so only one message is shown:
                // empty server first, then empty address, then address format.
                if (this.txtSMTP.Text.Trim() == "")
                {
                    this.txtValidationStatus.Visibility = Visibility.Visible;
                    this.txtValidationStatus.Text = "Specify a valid SMTP Server to send out e-mails.";
                    return false;
                }

                if (this.txtEmailAddress.Text.Trim() == "")
                {
                    this.txtValidationStatus.Visibility = Visibility.Visible;
                    this.txtValidationStatus.Text = "From address must be a valid e-mail address.";
                    return false;
                }

                Regex rEmailId = new Regex(@"\s*\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*\s*");
                var validateEmail = rEmailId.IsMatch(this.txtEmailAddress.Text);
                if (!validateEmail)
                {
                    this.txtValidationStatus.Visibility = Visibility.Visible;
                    this.txtValidationStatus.Text = "From address must be a valid e-mail address.";
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                // Any exception counts as invalid input, so the dialog stays open.
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("MailServerSetting", "Validate", ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Load
        /// </summary>
        private void Load()
        {
            try
            {
                string configFolderPath = Core.TaskManagerBase.ConfigFolderPath;
                // If this returns null, the else branch points ExportSettings._filePath at the
                // configuration folder and asks CreateInstance(true) for an instance, and the text
                // boxes keep their initial contents.
                this._exportSettings = Core.Models.ExportSettings.CreateInstance(false);
                if (this._exportSettings != null)
                {
                    this.txtSMTP.Text = this._exportSettings.exportSettings.EmailServer;
                    this.txtEmailAddress.Text = this._exportSettings.exportSettings.EmailAddress;
                }
                else
                {
                    Core.Models.ExportSettings._filePath = configFolderPath;
                    this._exportSettings = Core.Models.ExportSettings.CreateInstance(true);
                }
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("MailServerSettings", "Load", ex.Message);
            }
        }

        /// <summary>
        /// Cancel
        /// </summary>
        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Dismissing without saving leaves the opener's mail checkbox unchecked; each
                // opener is tested separately because either may be null.
                if (this._reportOptions != null)
                {
                    this._reportOptions.chkMail.IsChecked = false;
                }

                if (this._snapShotSettings != null)
                {
                    this._snapShotSettings.chkMail.IsChecked = false;
                }
                this.Close();
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("MailServerSettings", "Load", ex.Message);
            }
        }

        /// <summary>
        /// Loaded Event Handler
        /// </summary>        
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                this.Load();
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("MailServerSettings", "Window_Loaded", ex.Message);
            }
        }

        /// <summary>
        /// DockPanel Mouse Left Button Down
        /// </summary>
        private void DockPanel_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Pressing the left button on the dock panel lets the user drag the whole window;
            // DragMove requires that button to be down, which this event ensures.
            DragMove();
        }

        /// <summary>
        /// Help Mouse Left Button Event Handler
        /// </summary>        
        private void HelpButtonClick(object sender, RoutedEventArgs e)
        {
            try
            {
                Window mainWindow = System.Windows.Application.Current.MainWindow;
                // The help file is looked for next to the running executable; if it is absent, the
                // click does nothing.
                string chmpath = Path.Combine(Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName), "Dockit SharePoint Manager.chm");
                if (File.Exists(chmpath))
                {
                    // Opens the compiled help file at the e-mail settings topic with no parent
                    // control.
                    Help.ShowHelp(null, chmpath, "/configuration/e-mail-settings.htm");
                }
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("MailServerSettings", "HelpButton_Click", ex.Message);
            }
        }

        /// <summary>
        /// Close
        /// </summary>
        private void btnClose_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Same handling as Cancel: any opener present gets its mail checkbox cleared
                // before the window closes.
                if (this._reportOptions != null)
                {
                    this._reportOptions.chkMail.IsChecked = false;
                }
                if (this._snapShotSettings != null)
                {
                    this._snapShotSettings.chkMail.IsChecked = false;
                }
                this.Close();
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("MailServerSettings", "Load", ex.Message);
            }
        }
        /// <summary>
        /// Any key pressed in either box hides the validation message; it comes back only on the
        /// next failed save.
        /// </summary>
        private void txtSMTP_PreviewKeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            this.txtValidationStatus.Visibility = Visibility.Hidden;
        }

        private void txtEmailAddress_PreviewKeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            this.txtValidationStatus.Visibility = Visibility.Hidden;
        }

        /// <summary>
        /// Target of the dispatcher call in SaveMailSettings.
        /// </summary>
        private void CloseDialog()
        {
            this.Close();
        }
        #endregion

    }
}
