using System.Windows;

namespace Pelvera.SPInsight.Core
{
    /// <summary>
    /// One breadcrumb step. The string properties start as empty strings, and every setter raises
    /// PropertyChanged with its own property name.
    /// </summary>
    public class BreadcrumbModel : Pelvera.SPInsight.Notification
    {
        string _Title="";
        public string Title
        {
            get { return _Title; }
            set { _Title = value; OnPropertyChanged("Title"); }
        }

        string _Name = "";
        public string Name
        {
            get { return _Name; }
            set { _Name = value; OnPropertyChanged("Name"); }
        }

        string _Tag = "";
        public string Tag
        {
            get { return _Tag; }
            set { _Tag = value; OnPropertyChanged("Tag"); }
        }

        string _URL = "";
        public string URL
        {
            get { return _URL; }
            set { _URL = value; OnPropertyChanged("URL"); }
        }

        /// <summary>
        /// There is no initial value, so ItemVisibility starts as Visible, the enum's zero value.
        /// </summary>
        Visibility _ItemVisibility;
        public Visibility ItemVisibility
        {
            get { return _ItemVisibility; }
            set { _ItemVisibility = value; OnPropertyChanged("ItemVisibility"); }
        }

    }
}
