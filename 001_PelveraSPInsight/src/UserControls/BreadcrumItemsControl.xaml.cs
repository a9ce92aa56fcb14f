/*
 * Shows the application's breadcrumb trail as a list box and shows a toggle button when not every
 * breadcrumb fits. On first load it replaces the main window's breadcrumb collection with one that
 * holds a single root entry, and binds the list to it. The inner list box captured by
 * ItemsControl_SizeChanged is shared state. Once it is set, size changes of that list or of the
 * main window, and CheckTimerAndEvents, scroll to the last crumb and recount which items are on
 * screen.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;
using Pelvera.SPInsight.Common;
using Pelvera.SPInsight.Core;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Interaction logic for BreadcrumItemsControl.xaml
    /// </summary>
    public partial class BreadcrumItemsControl : ListBox
    {
        /// <summary>
        /// Stays null until ItemsControl_SizeChanged runs, and the main-window size handler does
        /// nothing before then.
        /// </summary>
        private ListBox itemsControl;

        private Home home;

        public BreadcrumItemsControl()
        {
            InitializeComponent();
            BreadcrumbListBox.Loaded += new RoutedEventHandler(BreadcrumItemsControl_Loaded);
            // Null when the main window is not a Home, and then no breadcrumbs are seeded and
            // window resizes are not tracked.
            home = Application.Current.MainWindow as Home;
            if (home != null) home.SizeChanged += home_SizeChanged;
        }

        private void CheckTimerAndEvents(object sender, System.EventArgs e)
        {
            if (itemsControl != null)
            {
                itemsControl.ScrollIntoView(itemsControl.Items[itemsControl.Items.Count - 1]);
                UpdateToggleButtonVisibility();
            }
        }

        private void BreadcrumItemsControl_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                if (home != null)
                {
                    // Discards any collection the main window already held, leaving only the root
                    // crumb.
                    home.breadCrumbList = new ObservableCollection<BreadcrumbModel>();
                    BreadcrumbModel commonObject = new BreadcrumbModel();
                    commonObject.Title = "App Profile";
                    commonObject.Name = "HomePage";
                    commonObject.Tag = "Collapsed";
                    home.breadCrumbList.Add(commonObject);
                    BreadcrumbListBox.ItemsSource = home.breadCrumbList;
                    BreadcrumbListBox.Items.Refresh();
                }
            }
            catch (System.Exception)
            {
            }
            // Unsubscribing makes the seeding run once even if the control is loaded again.
            BreadcrumbListBox.Loaded -= new RoutedEventHandler(BreadcrumItemsControl_Loaded);
        }

        /// <summary>
        /// An element counts as visible if IsVisible is true and its rendered bounds, mapped into
        /// its visual parent's coordinates, overlap the parent's actual size. For example, an item
        /// at x = -120 that is 100 wide, inside a parent 300 wide, spans -120 to -20 and gives
        /// false. It throws when the parent is not a FrameworkElement.
        /// </summary>
        public bool IsUserVisible(UIElement element)
        {
            if (!element.IsVisible)
                return false;

            var container = VisualTreeHelper.GetParent(element) as FrameworkElement;
            if (container == null)
                throw new System.ArgumentNullException("container");

            Rect bounds = element.TransformToAncestor(container).TransformBounds(new Rect(0.0, 0.0, element.RenderSize.Width, element.RenderSize.Height));
            Rect rect = new Rect(0.0, 0.0, container.ActualWidth, container.ActualHeight);
            return rect.IntersectsWith(bounds);
        }

        private void ItemsControl_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            itemsControl = sender as ListBox;

            UpdateToggleButtonVisibility();
        }

        private void UpdateToggleButtonVisibility()
        {
            // The toggle button is whatever is stored in the list's Tag.
            var toggleButton = itemsControl.Tag as ToggleButton;

            List<object> visisbleItems = new List<object>();
            if (itemsControl.Items.Count > 0)
            {
                // Scrolls to the end first, so the count measures how much of the trail's tail is
                // shown.
                itemsControl.ScrollIntoView(itemsControl.Items[itemsControl.Items.Count - 1]);
                toggleButton.Visibility = Visibility.Collapsed;
            }
            // Counts only the first unbroken run of visible items and stops at the first hidden
            // item after it.
            foreach (var item in itemsControl.Items)
            {
                var listBoxItem = (UIElement)itemsControl.ItemContainerGenerator.ContainerFromItem(item);
                if (IsUserVisible(listBoxItem))
                    visisbleItems.Add(item);
                else if (visisbleItems.Any())
                    break;
            }
            // For example, with 6 crumbs of which 4 are on screen, 4 ≠ 6 and the toggle is shown.
            if (itemsControl.Items.Count != visisbleItems.Count)
            {
                toggleButton.Visibility = Visibility.Visible;
            }
            else
            {
                toggleButton.Visibility = Visibility.Collapsed;
            }
        }

        public void home_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            if (itemsControl != null)
                UpdateToggleButtonVisibility();
        }
    }
}
