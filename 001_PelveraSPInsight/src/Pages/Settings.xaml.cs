/*
 * Settings page with two tabs, each shown in its own frame. Selecting the first tab builds a new,
 * sized ProfileManagerForSettings, and selecting the second builds a PublishSettings that is given
 * this page. On first load the page selects tab 0, points the static ConfigurationSettings path at
 * the config folder and keeps the main window as Home for breadcrumb changes.
 */
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media.Animation;
using System.Windows.Navigation;
using Pelvera.SPInsight.Core;
using System.Data;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.UserControls;


namespace Pelvera.SPInsight.Pages
{
    public partial class Settings : Page
    {
        #region Constructor

        public Settings()
        {
            InitializeComponent();
            // The Loaded handler removes itself, so its setup runs only once even if the page is
            // loaded again.
            this.Loaded += new RoutedEventHandler(Settings_Loaded);
        }

        void Settings_Loaded(object sender, RoutedEventArgs e)
        {
            TabSettings.SelectedIndex = 0;
            // _filePath is static, so this sets the configuration path for every user of
            // ConfigurationSettings.
            Pelvera.SPInsight.Core.Models.ConfigurationSettings._filePath =  TaskManagerBase.ConfigFolderPath;
           
            // This is null when the main window is not a Home; AddPin and RemovePin read its
            // breadcrumb list.
            _home = Application.Current.MainWindow as Home;
            this.Loaded -= new RoutedEventHandler(Settings_Loaded);
        }
        #endregion

         public Home _home;

        internal ProfileManagerForSettings profileManager;
        internal PublishSettings publishSettings;

        #region Events

        private void TabSettings_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // SelectionChanged also bubbles up from selectors nested inside the tabs; checking
            // Source keeps those from rebuilding the pages.
            if (e.Source is TabControl)
            {
                if (TabSettings.SelectedIndex == 0)
                {
                    // A new instance is created on every switch to this tab, so its state is not
                    // kept between visits.
                    profileManager = new ProfileManagerForSettings();
                    profileManager.mainGrid.Height = 300;
                    profileManager.mainGrid.Width = 350;
                    profileManager.ProfileManagerForSettingsGrid.Visibility = Visibility.Visible;
                    ProfileManagerFrame.Navigate(profileManager);
                }
                else if (TabSettings.SelectedIndex == 1)
                {
                    publishSettings = new PublishSettings(this);
                    PublishFrame.Navigate(publishSettings);
                }
            }
        }

        private void AddPin(string PageTitle)
        {
            BreadcrumbModel b = new BreadcrumbModel
            {
                Title = PageTitle,
                Tag = "Collapsed"
            };
            // A breadcrumb is added only when none has that title, so repeated calls do not
            // duplicate it.
            if (_home.breadCrumbList.Where(m => m.Title == PageTitle).FirstOrDefault() == null)
            {
                _home.breadCrumbList.Add(b);
            }
        }
        private void RemovePin(string PageTitle)
        {
            // Removes the breadcrumbs of the two settings pages other than PageTitle; 'Email
            // Server' removes only 'Profile Manager'.
            foreach (string item in new List<string> { "Profile Manager", "Email Server" })
            {
                if (PageTitle != item)
                {
                    BreadcrumbModel b = _home.breadCrumbList.Where(m => m.Title == item).FirstOrDefault();
                    if (b != null)
                    {
                        _home.breadCrumbList.Remove(b);
                    }
                }
            }
        }
         


        private void ProfileManagerFrame_Navigated(object sender, NavigationEventArgs e)
        {
             
        }
        private void PublishFrame_Navigated(object sender, NavigationEventArgs e)
        {

        }
       
        #endregion
    }
}
