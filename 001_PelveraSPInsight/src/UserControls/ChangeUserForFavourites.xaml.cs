using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Net;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using Pelvera.SharePoint.Remoting;
using Pelvera.SharePoint.Remoting.RequestManagement;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Pages;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Interaction logic for ChangeUserForFavourites.xaml
    /// </summary>
    /// 

    public partial class ChangeUserForFavourites : UserControl
    {

        /// <summary>
        /// Holds the starting authentication mode index, web URL and owner user name; _presenter is
        /// the page that hosts this control in its drop-down.
        /// </summary>
        private ContextInfo _context;
        private WelcomePage _presenter;
        

        public ChangeUserForFavourites(ContextInfo context, WelcomePage welcome)
        {
            InitializeComponent();
            _context = context;
            _presenter = welcome;
        }

        

        /// <summary>
        /// Returns at once because the work runs in Task.Run, so every control read or write goes
        /// through Dispatcher.BeginInvoke onto the UI thread. Each BeginInvoke is awaited so its
        /// captured locals are filled before the background code reads them. Errors inside the task
        /// are logged by the inner catch and are not rethrown to the caller.
        /// </summary>
        internal void ApplyLabel_Click()
        {
            try
            {
                Task.Run(async () =>
                {
                    try
                    {
                        string profileName = "";
                        string url = "";
                        await Dispatcher.BeginInvoke(new Action(() =>
                        {
                            profileName = ProfilesComboBox.Text;
                            if (_presenter.ProfileDropDown != null)
                                _presenter.ProfileDropDown.IsOpen = false;
                        }));
                        if (profileName != null)
                        {
                            SPAuthenticationMode mode = SPAuthenticationMode.Default;
                            await Dispatcher.BeginInvoke(new Action(() =>
                            {
                                // The mode is chosen from the combo text: "Windows" or "Forms";
                                // any other text keeps SPAuthenticationMode.Default.
                                if (AuthenticationModeComboBox.Text == "Windows")
                                {
                                    mode = SPAuthenticationMode.Windows;
                                }
                                else if (AuthenticationModeComboBox.Text == "Forms")
                                {
                                    mode = SPAuthenticationMode.Forms;
                                }
                            }));
                            System.Net.NetworkCredential credential = null;
                            await Dispatcher.BeginInvoke(new Action(() =>
                            {
                                // The password is compared case-insensitively with the placeholder
                                // that ComboBox_SelectionChanged sets. If the profile exists and
                                // the placeholder is still there, the Credentials property
                                // resolves the credential. Otherwise the whole combo text becomes
                                // the user name, with the typed password and no domain.
                                if (ProfileManagerBase.IsProfileExists(profileName) && PasswordTextBox.Password.ToUpper().ToString() == "Stored Credential".ToUpper())
                                {
                                    credential = (NetworkCredential)this.Credentials;
                                }

                                else
                                {
                                    credential = new NetworkCredential(profileName, PasswordTextBox.Password);
                                }
                                url = UrlTextBox.Text;
                            }));
                            var request = new HttpRequestManager(credential, RequestParityProvider.GetRequestParity(), mode);

                            string outError = "";
                            SPWeb web = null;
                            try
                            {
                                // The trailing slash is removed and the URL is percent-decoded
                                // before connecting, so "/sites/a%20b/" becomes "/sites/a b".
                                if (url.EndsWith("/"))
                                    url = url.TrimEnd('/');
                                url = System.Web.HttpUtility.UrlDecode(url);
                                web = request.Connect(url, out outError);
                            }
                            catch (Exception ex)
                            {
                                // Not awaited. The drop-down reopens with the exception message,
                                // and web stays null, so the rest of the update is skipped.
                                Dispatcher.BeginInvoke(new Action(() =>
                                {
                                    _presenter.ProfileDropDown.IsOpen = true;
                                    ErrorMsgTextBlock.Height = 30;
                                    ErrorMsgTextBlock.Visibility = Visibility.Visible;
                                    ErrorMsgTextBlock.Text = ex.Message;
                                }));
                            }
                            if (web != null)
                            {
                                string userID = "";
                                if (credential.Domain != "")
                                {
                                    if (ProfileManagerBase.IsProfileExists(credential.Domain + "\\" + credential.UserName) == false)
                                    {
                                        ProfileManagerBase.AddProfile(credential.Domain + "\\" + credential.UserName, credential.Password);
                                    }
                                }
                                else {
                                    if (ProfileManagerBase.IsProfileExists(credential.UserName) == false)
                                    {
                                        ProfileManagerBase.AddProfile(credential.UserName, credential.Password);
                                    }
                                }

                                // The returned ID is parsed with Convert.ToInt64 below; an empty
                                // or non-numeric result throws there and is logged by the catch
                                // that follows.
                                userID = web.QueryUserID(credential.UserName, UserIDQueryType.UserName, out outError);
                                try
                                {
                                    var connectionstring = new DBConnectionString();
                                    var stringval = connectionstring.GetConnectionString();

                                    using (var dbContext = new SharePointContext(stringval))
                                    {
                                        // The query runs on the UI thread because it reads
                                        // UrlTextBox.Text. The row is found by the original owner
                                        // (UserName, set on load) and the URL, then reassigned to
                                        // the chosen profile and its ID. Awaiting keeps dbContext
                                        // from being disposed by the using block before
                                        // SaveChanges finishes.
                                        await Dispatcher.BeginInvoke(new Action(() =>
                                        {
                                            var favour = dbContext.Favourites.Where(m => m.userName == UserName && m.Url == UrlTextBox.Text).FirstOrDefault();
                                            favour.userName = profileName;
                                            favour.UserId = Convert.ToInt64(userID);
                                            dbContext.SaveChanges();
                                        }));

                                    }
                                }
                                catch (Exception ex)
                                {
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ChangeUserForFavourites", "ApplyLabel_Click", "Change user", ex.Message);
                                }
                                // This runs after a successful connection even if the database
                                // update failed and was only logged.
                                await Dispatcher.BeginInvoke(new Action(() =>
                                {
                                    _presenter.ProfileDropDown.IsOpen = false;
                                }));
                                _presenter.sitecollectionpath.SiteCollectionLoad();
                            }

                        }
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ChangeUserForFavourites", "ApplyLabel_Click", ex.Message);
                    }
                });
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ChangeUserForFavourites", "ApplyLabel_Click", ex.Message);
            }
        }

        /// <summary>
        /// The earlier error message is hidden first, so only the result of this attempt shows.
        /// </summary>
        private void Apply_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                ErrorMsgTextBlock.Visibility = Visibility.Collapsed;
                if (ProfilesComboBox.Text != "" && PasswordTextBox.Password.ToString() != "")
                {
                    ApplyLabel_Click();
                }
                else
                {
                    ErrorMsgTextBlock.Height = 30;
                    ErrorMsgTextBlock.Visibility = Visibility.Visible;
                    ErrorMsgTextBlock.Text = "Please enter a valid Username and Password.";
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ChangeUserForFavourites", "ApplyLabel_Click", ex.Message);
            }
        }

        private void AuthenticationMode_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
        }

        private void UserControl_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
        }

        /// <summary>
        /// LoadProfiles runs first so the profile list exists before names are set. SelectedIndex
        /// takes the context's authentication value as a zero-based position in the mode combo.
        /// UserName records the favourite's current owner, which ApplyLabel_Click uses to find the
        /// row.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                LoadProfiles();
                AuthenticationModeComboBox.SelectedIndex = _context.authentication;
                UrlTextBox.Text = _context.webUrl;
                UserName = _context.userName;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ChangeUserForFavourites", "UserControl_Loaded", ex.Message);
            }



        }
        /// <summary>
        /// The favourite's owner before the change. It stays empty until UserControl_Loaded runs.
        /// </summary>
        private string UserName = "";
        private ObservableCollection<string> ProfilesNames = new ObservableCollection<string>();

        public void LoadProfiles()
        {
            try
            {
                string currentSele = ProfilesComboBox.Text;
                ProfilesNames.Clear();

                List<string> userNameProfilesList = (ProfileManagerBase.GetProfiles(false)).ToList();
                userNameProfilesList.ForEach(profile =>
                {
                    ProfilesNames.Add(profile);
                });

                string DomainUserName = System.Environment.UserDomainName + "\\" + Environment.UserName;
                if (ProfilesNames.Where(w => w.Equals(DomainUserName, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault() == null)
                {
                    ProfilesNames.Insert(0, DomainUserName);
                }

                ProfilesComboBox.ItemsSource = ProfilesNames;

                if (_context.userName != "")
                {
                    ProfilesComboBox.Text = _context.userName;

                }

                else
                {
                    ProfilesComboBox.Text = currentSele;
                }

            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ChangeUserForFavourites", "LoadProfiles", ex.Message);
            }
        }

        private void ComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {

            // Choosing a stored profile puts a placeholder in the password box. The Tag marks
            // that the stored password should be used instead of the text.
            string selected = ProfilesComboBox.SelectedItem as string;
            if (selected != null && ProfileManagerBase.IsProfileExists(selected))
            {
                PasswordTextBox.Password = "Stored Credential";
                PasswordTextBox.Tag = "STORED_PROFILE_PASSWORD";
            }
            else
            {
                // Any entry that is not a stored profile clears both the placeholder and the
                // marker, so the password must be typed again.
                PasswordTextBox.Password = "";
                PasswordTextBox.Tag = "";
            }
        }

        private ICredentials _credentials;

        /// <summary>
        /// Checks run in a fixed order. First, if the current Windows account is selected, the
        /// process's default credentials are returned and the typed password is ignored. Next, if
        /// the Tag marker is set, the stored profile credential is used. Otherwise the trimmed
        /// combo text is parsed into domain and user parts and combined with the typed password. If
        /// parsing fails, the failure is logged and default credentials are returned.
        /// </summary>
        public ICredentials Credentials
        {
            get
            {
                string userName = string.Empty;
                string domain = string.Empty;
                string password = PasswordTextBox.Password;

                #region "Default Credential if logged in user is chosen in combobox"
                string DomainUserName = System.Environment.UserDomainName + "\\" + Environment.UserName;
                if (string.Equals(DomainUserName, ProfilesComboBox.Text, StringComparison.InvariantCultureIgnoreCase))
                {
                    return CredentialCache.DefaultCredentials;
                }
                #endregion

                // The Tag is compared case-insensitively with the marker that
                // ComboBox_SelectionChanged writes when a stored profile is chosen.
                if (string.Compare(PasswordTextBox.Tag.ToString(), "STORED_PROFILE_PASSWORD", StringComparison.InvariantCultureIgnoreCase) == 0)
                {
                    return ProfileManagerBase.GetNetworkCredential(ProfilesComboBox.Text);
                }

                if (TaskManagerBase.GetUserAndDomainName(ProfilesComboBox.Text.Trim(), out domain, out userName))
                {
                    return new System.Net.NetworkCredential(domain, password, userName);
                }
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CredentialDialog", "Credentials", "Due to domain username parse error, default credential is returned");

                return CredentialCache.DefaultCredentials;
            }
            set
            {
                // The setter keeps the value in a backing field.
                _credentials = value;
            }
        }

        /// <summary>
        /// Enter follows the same rule as Apply_Click: profile text and password must both be
        /// non-empty before the update starts.
        /// </summary>
        private void PasswordTextBox_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Enter)
            {
                try
                {
                    if (ProfilesComboBox.Text != "" && PasswordTextBox.Password.ToString() != "")
                    {
                        ApplyLabel_Click();
                    }
                    else
                    {
                        ErrorMsgTextBlock.Height = 30;
                        ErrorMsgTextBlock.Visibility = Visibility.Visible;
                        ErrorMsgTextBlock.Text = "Please enter a valid Username and Password.";

                    }
                }
                catch (Exception ex)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ChangeUserForFavourites", "PasswordTextBox_KeyDown", ex.Message);
                }
            }
        }
    }
}
