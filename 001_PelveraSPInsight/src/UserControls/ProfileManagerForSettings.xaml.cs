using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using Pelvera.SPInsight.Core;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// The stored-credential profiles (ProfileManagerBase): lists them, adds, updates and removes
    /// them, and, when opened in a popup from a credential field, hands the chosen profile back
    /// to that field. The Settings page shows it in a frame; the connect pages in a popup.
    /// </summary>
    public partial class ProfileManagerForSettings : UserControl
    {
        private readonly Popup popup;
        private readonly object owner;

        public ProfileManagerForSettings()
        {
            InitializeComponent();
        }

        public ProfileManagerForSettings(Popup popup, object owner) : this()
        {
            this.popup = popup;
            this.owner = owner;
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            LoadProfiles();
        }

        private void LoadProfiles()
        {
            try
            {
                checkpopuplist.ItemsSource = ProfileManagerBase.GetProfiles(false);
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ProfileManagerForSettings", "LoadProfiles", ex.Message);
            }
        }

        private void checkpopuplist_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            txtUserName.Text = checkpopuplist.SelectedItem as string ?? String.Empty;
            txtPassword.Password = String.Empty;
        }

        private void btnAdd_Click(object sender, RoutedEventArgs e)
        {
            if (String.IsNullOrWhiteSpace(txtUserName.Text))
            {
                MessageBox.Show("Enter the user name as domain\\user.", "Profile Manager");
                return;
            }
            if (!ProfileManagerBase.AddProfile(txtUserName.Text.Trim(), txtPassword.Password))
            {
                MessageBox.Show("The profile could not be added.", "Profile Manager");
            }
            LoadProfiles();
        }

        private void btnUpdate_Click(object sender, RoutedEventArgs e)
        {
            if (!ProfileManagerBase.UpdateProfile(txtUserName.Text.Trim(), txtPassword.Password))
            {
                MessageBox.Show("The profile could not be updated.", "Profile Manager");
            }
            LoadProfiles();
        }

        private void btnRemove_Click(object sender, RoutedEventArgs e)
        {
            string profile = checkpopuplist.SelectedItem as string;
            if (profile != null && MessageBox.Show("Remove the profile " + profile + "?", "Profile Manager", MessageBoxButton.YesNo) == MessageBoxResult.Yes)
            {
                ProfileManagerBase.RemoveProfile(profile);
                LoadProfiles();
            }
        }

        /// <summary>Hands the chosen profile to the credential field that opened the popup.</summary>
        private void btnUse_Click(object sender, RoutedEventArgs e)
        {
            string profile = checkpopuplist.SelectedItem as string;
            if (profile == null)
            {
                return;
            }
            CredentialDialog credentialDialog = owner as CredentialDialog;
            if (credentialDialog != null)
            {
                credentialDialog.LoadProfiles();
                // Choosing the item marks the password box as holding the stored credential.
                credentialDialog.cbUsername.SelectedItem = profile;
            }
            btnClose_Click(sender, e);
        }

        private void btnClose_Click(object sender, RoutedEventArgs e)
        {
            if (popup != null)
            {
                popup.IsOpen = false;
            }
        }
    }
}
