/*
 * Page of three navigation tiles whose click handlers steer the application's main window. Each
 * handler casts the main window to Home, selects the third outer tab (index 2), then sets the
 * chart tab control inside it: dashboard picks index 3, reports 1, analytics 0.
 */
using System.Web;
using System.Runtime.Remoting.Messaging;

using System.Windows;
using System.Windows.Controls;

using Microsoft.Win32;


namespace Pelvera.SPInsight.Pages
{
    public partial class UsagePin : Page
    {
        ConnectAgent _connectAgent;

        public UsagePin(ConnectAgent connectAgent)
        {
            _connectAgent = connectAgent;
            InitializeComponent();
        }

        /// <summary>
        /// Without an agent argument, _connectAgent stays null; no handler here reads it.
        /// </summary>
        public UsagePin()
        {
            InitializeComponent();
        }

        private void dashboardTile_OnClick(object sender, RoutedEventArgs e)
        {
            // Requires the main window to be a Home; the as cast otherwise yields null.
            Home _Home = Application.Current.MainWindow as Home;
            _Home.homeControl.tabControl.SelectedIndex = 2;
            _Home.homeControl.classics_HomePage.DashboardchartTabControl.SelectedIndex = 3;
        }

        private void reportsTile_OnClick(object sender, RoutedEventArgs e)
        {
            Home _Home = Application.Current.MainWindow as Home;
            _Home.homeControl.tabControl.SelectedIndex = 2;
            _Home.homeControl.classics_HomePage.DashboardchartTabControl.SelectedIndex = 1;
        }

        private void analyticsTile_OnClick(object sender, RoutedEventArgs e)
        {
            Home _Home = Application.Current.MainWindow as Home;
            _Home.homeControl.tabControl.SelectedIndex = 2;
            _Home.homeControl.classics_HomePage.DashboardchartTabControl.SelectedIndex = 0;
        }

    }
}
