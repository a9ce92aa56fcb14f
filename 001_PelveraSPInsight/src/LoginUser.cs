/*
 * Bindable state for the signed-in user's name and for whether that name is shown. Both setters
 * raise PropertyChanged with explicit strings, which must match the property names exactly.
 */
using Pelvera.SPInsight.Core;
using System.Windows;

namespace Pelvera.SPInsight
{
    public class LoginUser : ViewModelBase
    {
        private string loginName = "";
        public string LoginName
        {
            get
            {
                return loginName;
            }
            set
            {
                loginName = value;
                this.OnPropertyChanged("LoginName");
            }
        }

        /// <summary>
        /// Starts collapsed, so the name stays hidden until a caller sets this.
        /// </summary>
        private Visibility loginNameVisibility = Visibility.Collapsed;
        public Visibility LoginNameVisibility
        {
            get
            {
                return loginNameVisibility;
            }
            set
            {
                loginNameVisibility = value;
                this.OnPropertyChanged("LoginNameVisibility");
            }
        }
    }
}
