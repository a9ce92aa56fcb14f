using System.Windows.Controls;

namespace TaskCleaner.Pages
{
    /// <summary>
    /// Interaction logic for WelcomePageView.xaml
    /// </summary>
    public partial class WelcomePageView : Page
    {
        /// <summary>
        /// First wizard page; MainWindow disables Back while this page is shown.
        /// </summary>
        public WelcomePageView()
        {
            InitializeComponent();
        }
    }
}
