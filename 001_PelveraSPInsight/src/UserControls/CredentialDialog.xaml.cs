/*
 * A WPF control that collects a login for connecting: a user name from an editable combo of saved
 * profiles, a password, and an authentication mode. The combo's text and the password box's Tag
 * together decide what Credentials returns: the current Windows account, a stored profile
 * credential, or a new NetworkCredential built from the typed name and password. Event handlers
 * keep the Tag in step: picking a profile puts the stored-credential marker in Tag, while typing a
 * name or editing the password clears it. LoadProfiles refills the combo when the control loads
 * and each time the list drops down.
 */
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Net;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using Pelvera.SharePoint.Remoting.RequestManagement;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Pages;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Interaction logic for CredentialDialog.xaml
    /// </summary>
    public partial class CredentialDialog : UserControl
    {
        /// <summary>
        /// Holds the most recent profile popup opened by btLoadProfile_Click.
        /// </summary>
        internal Popup popProfile;

        public CredentialDialog()
        {
            InitializeComponent();
            // Index 0 selects the mode whose enum value is 0, because Provider casts the index
            // straight to SPAuthenticationMode.
            this.cbMode.SelectedIndex = 0;
        }

        private ObservableCollection<string> Profiles = new ObservableCollection<string>();

        public string UserName
        {
            get
            {
                return this.cbUsername.Text.Trim();
            }
            set
            {
                this.cbUsername.Text = value;
            }
        }

        /// <summary>
        /// Returns the Windows account's default credentials when the combo text equals the logon
        /// name (case ignored). Otherwise, if Tag holds the stored-profile marker, it returns the
        /// saved credential for that profile. Otherwise the name is split into user and domain, and
        /// the typed password is used with them.
        /// </summary>
        public ICredentials Credentials
        {
            get
            {
                String realDomain = String.Empty;
                String realUsername = String.Empty;
                String password = this.tbPassword.Password;
                String logonUsername = System.Environment.UserDomainName + "\\" + System.Environment.UserName;

                if (String.Equals(logonUsername, this.cbUsername.Text, StringComparison.InvariantCultureIgnoreCase))
                {
                    return CredentialCache.DefaultCredentials;
                }

                // The marker is compared case-insensitively and is written only by
                // cbUsername_SelectionChanged and UserControl_Loaded.
                if (String.Compare(this.tbPassword.Tag.ToString(), "STORED_PROFILE_PASSWORD", StringComparison.InvariantCultureIgnoreCase) == 0)
                {
                    return ProfileManagerBase.GetNetworkCredential(this.cbUsername.Text);
                }
                else
                {
                    if (TaskManagerBase.GetUserAndDomainName(this.cbUsername.Text.Trim(), out realUsername, out realDomain))
                    {
                        return new NetworkCredential(realUsername, password, realDomain);
                    }
                    else
                    {
                        // A name that cannot be split into user and domain falls back to the
                        // current Windows account rather than failing.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("CredentialDialog", "Credentials", "Due to domain username parse error, default credential is returned");
                        return CredentialCache.DefaultCredentials;
                    }
                }
            }

        }

        /// <summary>
        /// Relies on the combo's items being in the same order as the enum values, since the index
        /// and the value are cast to each other.
        /// </summary>
        public SPAuthenticationMode Provider
        {
            get
            {
                return (SPAuthenticationMode)this.cbMode.SelectedIndex;
            }
            set
            {
                this.cbMode.SelectedIndex = (Int32)value;
            }
        }

        /// <summary>
        /// Keeps the typed text across the refill, because assigning a new ItemsSource can replace
        /// the combo's Text. Any error is shown in a message box rather than thrown.
        /// </summary>
        public void LoadProfiles()
        {
            try
            {
                String selectedText = this.cbUsername.Text;
                Profiles.Clear();
                ProfileManagerBase.GetProfiles(false).ToList().ForEach(profile => { Profiles.Add(profile); });
                String logonUsername = System.Environment.UserDomainName + "\\" + System.Environment.UserName;
                var profile1 = Profiles.Where(w => w.Equals(logonUsername, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault();
                if (profile1 == null)
                {
                    // The logon account is always offered first. With saved profiles ["A","B"] and
                    // no logon entry, the list becomes [logon, "A", "B"].
                    Profiles.Insert(0, logonUsername);
                }
                this.cbUsername.ItemsSource = Profiles;               
                this.cbUsername.Text = selectedText;
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "CredentialDialog");
            }
        }

        private Boolean ValidateUserName()
        {
            string username = this.cbUsername.Text.Trim();

            if (String.IsNullOrEmpty(username))
            {
                return false;
            }
            if (username.StartsWith("\\") || username.EndsWith("\\") || username.StartsWith("@") || username.EndsWith("@"))
            {
                return false;
            }
            return true;
        }

        private void cbUsername_KeyDown(object sender, KeyEventArgs e)
        {
            // Typing clears the password. Through tbPassword_PasswordChanged this also clears the
            // stored-profile marker, so Credentials will use the typed password.
            this.tbPassword.Password = String.Empty;
        }

        private void cbUsername_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            this.tbPassword.Password = "Stored Credential";
            // The marker is set after the password, since tbPassword_PasswordChanged clears Tag on
            // every password change.
            this.tbPassword.Tag = "STORED_PROFILE_PASSWORD";
        }

        private void cbUsername_LostFocus(object sender, RoutedEventArgs e)
        {
        }

        private void cbUsername_GotFocus(object sender, RoutedEventArgs e)
        {
            this.ValidateUserName();
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // Copies the application's theme brush into local resources so this control's styles
            // resolve it.
            this.Resources["ThemeBrush"] = Application.Current.Resources["ThemeBrush"];
            LoadProfiles();
            String logonUsername = System.Environment.UserDomainName + "\\" + System.Environment.UserName;
            // An empty name defaults to the logon account. Otherwise the existing name is kept.
            if (String.IsNullOrEmpty(this.UserName))
            {
                this.cbUsername.Text = logonUsername;
            }
            else
            {
                this.cbUsername.Text = this.UserName;
            }
            // A saved profile or the logon account needs no typed password, so a placeholder and
            // the marker are shown. Any other name moves focus to the password box.
            if (ProfileManagerBase.GetNetworkCredential(this.cbUsername.Text) != null || String.Equals(logonUsername, this.cbUsername.Text, StringComparison.InvariantCultureIgnoreCase))
            {
                this.tbPassword.Password = "Stored Credential";
                this.tbPassword.Tag = "STORED_PROFILE_PASSWORD";
            }
            else
            {
                this.tbPassword.Focus();
            }
        }

        private void tbPassword_PasswordChanged(object sender, RoutedEventArgs e)
        {
            // Any manual password change means the stored credential no longer applies.
            this.tbPassword.Tag = String.Empty;
        }

        private void btLoadProfile_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                Popup popup = new Popup();
                Button component = sender as Button;

                // The profile manager gets the popup and this dialog, so it can close the popup
                // and write the chosen profile back.
                ProfileManagerForSettings control = new ProfileManagerForSettings(popup, this);
                control.Width = 350;
                control.Height = 300;

                control.gdMain.Height = 150;
                control.gdMain.Width = 220;
                control.gdLeft.Visibility = Visibility.Visible;
                control.gdLeft.Width = 340;
                control.BorderThickness = new Thickness(1);
                control.gdRight.Visibility = Visibility.Visible;
                control.gdBottom.Visibility = Visibility.Visible;

                popup.PlacementTarget = component;
                popup.Child = control;
                popup.Focusable = true;
                // StaysOpen false closes the popup when the user clicks outside it. A new popup is
                // always closed, so the toggle opens it.
                popup.StaysOpen = false;
                popup.IsOpen = !popup.IsOpen;
                this.popProfile = popup;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ConnectAgent", "btLoadProfile_Click", ex.Message);
            }
        }

        private void cbMode_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Claims2010 mode disables both the user name and password panels.
            if (this.cbMode.SelectedIndex == (int)SPAuthenticationMode.Claims2010)
            {
                this.spUserame.IsEnabled = false;
                this.spPassword.IsEnabled = false;
            }
            else
            {
                this.spUserame.IsEnabled = true;
                this.spPassword.IsEnabled = true;
            }
        }

        private void Border_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Clicking the combo's templated border toggles its drop-down, so a click anywhere on
            // the box opens or closes the list.
            if(sender is Border && (((Border)sender).TemplatedParent is ComboBox))
            {
                ComboBox cb = (ComboBox)(((Border)sender).TemplatedParent);

                if (cb.IsDropDownOpen)
                {
                    cb.IsDropDownOpen = false;
                }
                else
                {
                    cb.IsDropDownOpen = true;
                }
            }
        }

        private void Password_GotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            try
            {
                // The password is selected in full only when focus arrives by Tab, so a typed
                // password replaces it.
                if (e.KeyboardDevice.IsKeyDown(Key.Tab))
                {
                    ((PasswordBox)sender).SelectAll();
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CredentialDialog", "Password_GotKeyboardFocus()", ex.Message);
            }
        }

        private void cbUsername_DropDownOpened(object sender, EventArgs e)
        {
            try
            {
                // The list is reloaded on every opening, so profiles added through the profile
                // popup appear.
                this.LoadProfiles();
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CredentialDialog", "ProfileComboBox_DropDownOpened", ex.Message);
            }
        }
    }
}
