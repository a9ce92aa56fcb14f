/*
 * A WPF user control whose DefaultText value is kept in a dependency property.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Interaction logic for Loading.xaml
    /// </summary>
    public partial class Loading : UserControl
    {
        /// <summary>
        /// Registering a dependency property lets the value be bound or styled; when nothing sets
        /// it, reads return "Loading..." from the metadata default.
        /// </summary>
        public static readonly DependencyProperty DefaultTextProperty =
            DependencyProperty.Register("DefaultText", typeof(string), typeof(Loading), new PropertyMetadata("Loading..."));

        public Loading()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Default text of the Loading control
        /// </summary>
        public string DefaultText
        {
            // Plain wrappers with no extra logic, because WPF bindings read and write the
            // dependency property directly and skip these accessors.
            get { return (string)GetValue(DefaultTextProperty); }
            set { SetValue(DefaultTextProperty, value); }
        }
    }
}
