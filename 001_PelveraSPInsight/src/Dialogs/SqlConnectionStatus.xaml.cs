/*
 * Draggable dialog whose hyperlink sends the main Home window to its settings page and then closes
 * itself.
 */
using System.Windows;
using System.Windows.Input;
using Pelvera.SPInsight.UserControls;

namespace Pelvera.SPInsight.Dialogs
{
    /// <summary>
    /// Interaction logic for SqlConnectionStatus.xaml
    /// </summary>
    public partial class SqlConnectionStatus
    {        
        public SqlConnectionStatus()
        {
            this.InitializeComponent ();
        }

        private void DockPanel_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            this.DragMove();
        }

        private void Hyperlink_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Treats the main window as Home, navigates its frame to the settings page, then
            // closes this dialog.
            Home mainWindow = Application.Current.MainWindow as Home;
            mainWindow.frame.Navigate(mainWindow.SettingsPage);            
            this.Close();
        }        
    }
}
