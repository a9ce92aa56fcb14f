using System.Windows;
using System.Windows.Controls;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>The notification list under the names the start page and the shared resources use.</summary>
    public partial class NotificationCenterPage
    {
        /// <summary>The list of notifications (the start page binds the shell's notifications to it).</summary>
        internal ListView recentTaskProgressBar
        {
            get { return lstReports; }
        }

        /// <summary>Empties the list shown, as on signing out; the notifications stay in the database.</summary>
        internal void ClearAllNotifications()
        {
            lstReports.ItemsSource = null;
            lstReports.Visibility = Visibility.Collapsed;
            grdNoNotification.Visibility = Visibility.Visible;
        }
    }
}
