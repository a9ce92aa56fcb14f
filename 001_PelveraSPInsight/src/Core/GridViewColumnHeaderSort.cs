using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Media;

namespace Pelvera.SPInsight.Core
{
    /// <summary>
    /// The property a grid column sorts by. A click on the header of a column that has one sorts
    /// the list view holding it by that property, ascending first and then the other way on each
    /// further click.
    /// </summary>
    public static class GridViewColumnHeaderSort
    {
        public static readonly DependencyProperty PropertyNameProperty =
            DependencyProperty.RegisterAttached("PropertyName", typeof(string), typeof(GridViewColumnHeaderSort), new PropertyMetadata(null));

        static GridViewColumnHeaderSort()
        {
            EventManager.RegisterClassHandler(typeof(GridViewColumnHeader), ButtonBase.ClickEvent, new RoutedEventHandler(OnHeaderClick));
        }

        public static string GetPropertyName(GridViewColumn column)
        {
            return (string)column.GetValue(PropertyNameProperty);
        }

        public static void SetPropertyName(GridViewColumn column, string value)
        {
            column.SetValue(PropertyNameProperty, value);
        }

        private static void OnHeaderClick(object sender, RoutedEventArgs e)
        {
            GridViewColumnHeader header = sender as GridViewColumnHeader;
            if (header == null || header.Column == null)
            {
                return;
            }
            string propertyName = GetPropertyName(header.Column);
            if (string.IsNullOrEmpty(propertyName))
            {
                return;
            }
            DependencyObject parent = header;
            while (parent != null && !(parent is ListView))
            {
                parent = VisualTreeHelper.GetParent(parent);
            }
            ListView listView = parent as ListView;
            if (listView == null)
            {
                return;
            }
            ICollectionView view = CollectionViewSource.GetDefaultView(listView.ItemsSource ?? listView.Items);
            ListSortDirection direction = ListSortDirection.Ascending;
            if (view.SortDescriptions.Count > 0 && view.SortDescriptions[0].PropertyName == propertyName && view.SortDescriptions[0].Direction == ListSortDirection.Ascending)
            {
                direction = ListSortDirection.Descending;
            }
            view.SortDescriptions.Clear();
            view.SortDescriptions.Add(new SortDescription(propertyName, direction));
        }
    }
}
