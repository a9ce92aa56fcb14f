/*
 * On load, fills the result-directory box with the application-wide Url resource, a hyphen and the
 * current local time stamp.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Interaction logic for SnapShotDetails.xaml
    /// </summary>
    public partial class SnapShotDetails : UserControl
    {
        public SnapShotDetails()
        {
            InitializeComponent();
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            object sURL = Application.Current.Resources["Url"];
            // A missing Url resource gives null, which concatenation treats as empty, so the text
            // then starts with the hyphen.
            txtResultDirectory.Text = sURL + "-" + System.DateTime.Now.ToString("yyyyMMddTHHmmss");
        }
    }
}
