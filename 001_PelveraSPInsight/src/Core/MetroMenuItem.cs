using System.ComponentModel;
using System.Windows;
using System.Windows.Media;

namespace Pelvera.SPInsight.Core
{
    /// <summary>
    /// One menu entry. Only MenuItem, Indicator, IndicatorColor, MenuVisibility and TaskCount raise
    /// PropertyChanged. Title, Image and IsEnableItem do not, so later changes to them are not
    /// pushed to bindings.
    /// </summary>
    public class MetroMenuItem : INotifyPropertyChanged
    {
        private Geometry _Image;
        private Geometry _Indicator;
        private string _Title;

        private string _MenuItem;
        public string MenuItem
        {
            get { return _MenuItem; }
            set { _MenuItem = value; OnPropertyChanged("MenuItem"); }
        }

        /// <summary>
        /// Every item starts with an orange indicator until the setter replaces it.
        /// </summary>
        private Brush _IndicatorColor = Brushes.Orange;
        public bool IsEnableItem { get; set; } = true;
        public string Title
        {
            get { return _Title; }
            set { _Title = value; }
        }
        public Geometry Image
        {
            get { return _Image; }
            set { _Image = value; }
        }
        public Geometry Indicator
        {
            get { return _Indicator; }
            set { _Indicator = value; OnPropertyChanged("Indicator"); }
        }
        public Brush IndicatorColor
        {
            get { return _IndicatorColor; }
            set { _IndicatorColor = value; OnPropertyChanged("IndicatorColor"); }
        }

        /// <summary>
        /// This constructor leaves MenuItem null, MenuVisibility Collapsed and TaskCount 0.
        /// </summary>
        public MetroMenuItem(string title, Geometry image, Geometry indicator)
        {
            _Image = image;
            _Indicator = indicator;
            _Title = title;
        }
        private Visibility _MenuVisibility = Visibility.Collapsed;
        public Visibility MenuVisibility
        {
            get { return _MenuVisibility; }
            set { _MenuVisibility = value;OnPropertyChanged("MenuVisibility"); }
        }
        /// <summary>
        /// The constructors write the backing fields directly, so no change notifications are
        /// raised during construction.
        /// </summary>
        public MetroMenuItem(string title, Geometry image, Geometry indicator, string menuItem)
        {
            _Image = image;
            _Indicator = indicator;
            _Title = title;
            _MenuItem = menuItem;
        }
        public MetroMenuItem(string title, Geometry image, Geometry indicator, string menuItem, Visibility menuVisibility, int taskCount)
        {
            _Image = image;
            _Indicator = indicator;
            _Title = title;
            _MenuItem = menuItem;
            _MenuVisibility = menuVisibility;
            _TaskCount = taskCount;
        }

        public event PropertyChangedEventHandler PropertyChanged;
        protected void OnPropertyChanged(string name)
        {
            if (this.PropertyChanged != null)
                this.PropertyChanged(this, new PropertyChangedEventArgs(name));
        }

        private int _TaskCount;
        public int TaskCount
        {
            get { return _TaskCount; }
            set { _TaskCount = value; OnPropertyChanged("TaskCount"); }
        }
    }
}
