/*
 * Dialog that sets a schedule password on either a TaskSettings or a LiveCompareSettings object.
 * Each constructor stores only one of them and leaves the other null, and SaveDetails writes to
 * whichever is set. It writes the password only when it is non-empty and matches the confirmation.
 * It also sets HasPasswordChanged so the caller can tell that a new password was entered. On a
 * failed check the dialog stays open and shows a message box. Cancel closes it without touching
 * either object.
 */
using System;
using System.Windows;
using static Pelvera.Windows.Application.Logging.ErrorLog;
using Pelvera.SPInsight.Core.Models;

namespace Pelvera.SPInsight.Dialogs
{
    /// <summary>
    /// Interaction logic for SetPasswordDialog.xaml
    /// </summary>
    public partial class SetPasswordDialog : Window
    {
        #region Variable decleration

        /// <summary>
        /// Set by the TaskSettings constructor. When not null it takes priority in SaveDetails.
        /// </summary>
        private TaskSettings TaskSettingObject = null;

        /// <summary>
        /// Set by the LiveCompareSettings constructor and used only when TaskSettingObject is null.
        /// </summary>
        private LiveCompareSettings liveComILiveCompare = null;

        #endregion

        #region Constepublicor

        public SetPasswordDialog(TaskSettings ScheduleSettings)
        {
            InitializeComponent();
            TaskSettingObject = ScheduleSettings;
        }

        public SetPasswordDialog(LiveCompareSettings LiveCompareSettings)
        {
            InitializeComponent();
            liveComILiveCompare = LiveCompareSettings;
        }

        #endregion

        #region Controls Event

        private void btnOk_Click(object sender, RoutedEventArgs e)
        {
            SaveDetails();
        }

        private void SaveDetails()
        {
            try
            {
                // An empty password is rejected before the comparison, so two empty boxes never
                // count as a match.
                if (txtPassword.Password != null && txtPassword.Password != "")
                {
                    if (txtPassword.Password == txtConfirmPassword.Password)
                    {
                        if (TaskSettingObject != null)
                        {
                            this.TaskSettingObject.ScheduleSettings.Password = this.txtPassword.Password;
                            this.TaskSettingObject.ScheduleSettings.HasPasswordChanged = true;
                        }
                        else
                        {
                            // Reached only when the LiveCompareSettings constructor was used. The
                            // settings object is changed in place, so the caller sees the new
                            // password after the dialog closes.
                            this.liveComILiveCompare.ScheduleSettings.Password = this.txtPassword.Password;
                            this.liveComILiveCompare.ScheduleSettings.HasPasswordChanged = true;
                        }
                        // The dialog closes only on success. On either validation failure the user
                        // can correct the entries and press OK again.
                        this.Close();
                    }
                    else
                    {
                        System.Windows.MessageBox.Show("Password and Confirm password do not match");
                    }
                }
                else
                {
                    System.Windows.MessageBox.Show("Password is blank or incorrect");
                }
            }
            catch (Exception exception)
            {
                // Any exception from the updates is logged under the btnOk_Click name, and the
                // dialog stays open.
                ActiveErrorLogWriter.WriteToLog("SetPasswordDialog", "btnOk_Click()", exception.Message);
            }

        }

        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }

        private void txtPassword_IsKeyboardFocusedChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Either password box gaining or losing keyboard focus hides the inline message.
            this.txtMsg.Visibility = System.Windows.Visibility.Collapsed;
        }

        private void txtConfirmPassword_IsKeyboardFocusedChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            this.txtMsg.Visibility = System.Windows.Visibility.Collapsed;
        }

        #endregion
    }
}
