/*
 * Holds whether a dashboard refresh action is shown, for WPF binding. It starts collapsed and
 * raises PropertyChanged through ViewModelBase on every set.
 */
using Pelvera.SPInsight.Core;
using System.Windows;

namespace Pelvera.SPInsight
{
    public class RefreshActionForDashBoard : ViewModelBase
    {
        private Visibility refreshForDashboardVisibility = Visibility.Collapsed;
        public Visibility RefreshForDashboardVisibility
        {
            get
            {
                return refreshForDashboardVisibility;
            }
            set
            {
                refreshForDashboardVisibility = value;
                // The name string must match the property name for bindings to refresh.
                this.OnPropertyChanged("RefreshForDashboardVisibility");
            }
        }
    }
}
