using System.Windows;
using System.Windows.Controls;

namespace Pelvera.SPInsight.Core
{
    /// <summary>
    /// The result page's search box: a text box that also holds the source it searches
    /// (ItemsSource, a DataSource), whose name the result load puts in the box.
    /// </summary>
    public class SearchTextBox : TextBox
    {
        public static readonly DependencyProperty ItemsSourceProperty =
            DependencyProperty.Register("ItemsSource", typeof(object), typeof(SearchTextBox));

        public object ItemsSource
        {
            get { return GetValue(ItemsSourceProperty); }
            set { SetValue(ItemsSourceProperty, value); }
        }
    }
}
