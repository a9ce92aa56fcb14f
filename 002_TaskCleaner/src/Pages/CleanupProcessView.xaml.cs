using System.Windows.Controls;

namespace TaskCleaner.Pages
{
    /// <summary>
    /// Interaction logic for CleanupProcessView.xaml
    /// </summary>
    public partial class CleanupProcessView : Page
    {
        /// <summary>
        /// Step 2 page; MainWindow enables Finish only while this page is shown.
        /// </summary>
        public CleanupProcessView()
        {
            InitializeComponent();
        }
    }
}
