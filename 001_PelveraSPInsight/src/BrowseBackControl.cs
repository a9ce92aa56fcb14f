/*
 * Holds whether a browse-back element is shown, for WPF binding. It starts collapsed and raises a
 * change notification through ViewModelBase whenever the value is set.
 */
using System.Windows;
using Pelvera.SPInsight.Core;
using System.Web;
using System.Windows.Media.Animation;
using System.Net.NetworkInformation;
using System.Windows.Threading;
using System.Windows.Controls;

namespace Pelvera.SPInsight
{
    public class BrowseBackControl : ViewModelBase
    {
        private Visibility browseBackVisibility = Visibility.Collapsed;
        public Visibility BrowseBackVisibility 
        {
            get
            {
                return browseBackVisibility;
            }
            set
            {
                // The notification fires on every set, even when the value is unchanged.
                browseBackVisibility = value;
                this.OnPropertyChanged("BrowseBackVisibility");
            }
        }
    }
}
