// The WPF split panel of the compare view: its children sit
// side by side in equal columns, with a splitter between each pair that the user can drag.
// TreeListView uses it.
using System.Windows;
using System.Windows.Controls;

namespace Pelvera.SPInsight.UserControls.Advanced
{
    public class SplitContainer : Grid
    {
        protected override void OnVisualChildrenChanged(DependencyObject visualAdded, DependencyObject visualRemoved)
        {
            base.OnVisualChildrenChanged(visualAdded, visualRemoved);
            if (visualAdded is GridSplitter || visualRemoved is GridSplitter) return;
            Arrange();
        }

        private void Arrange()
        {
            for (int i = Children.Count - 1; i >= 0; i--)
                if (Children[i] is GridSplitter) Children.RemoveAt(i);
            ColumnDefinitions.Clear();
            int count = Children.Count;
            for (int i = 0; i < count; i++)
            {
                if (i > 0) ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
                ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
                SetColumn(Children[i], i * 2);
            }
            for (int i = 1; i < count; i++)
            {
                var splitter = new GridSplitter { Width = 5, HorizontalAlignment = HorizontalAlignment.Stretch };
                SetColumn(splitter, i * 2 - 1);
                Children.Add(splitter);
            }
        }
    }
}
