// The show options of the compare tree: which kinds of
// difference TreeListView.ShowData passes on to the tracker.
using System.Windows.Controls;

namespace Pelvera.SPInsight.UserControls
{
    public partial class CompareSettingsControl : UserControl
    {
        public CheckBox xshowColumn = new CheckBox { Content = "Columns", IsChecked = true };
        public CheckBox xshowProperty = new CheckBox { Content = "Properties", IsChecked = true };
        public CheckBox xshowWorkflow = new CheckBox { Content = "Workflows", IsChecked = true };
        public CheckBox xshowExists = new CheckBox { Content = "Exists / not exists", IsChecked = true };

        public CompareSettingsControl()
        {
            StackPanel panel = new StackPanel { Orientation = System.Windows.Controls.Orientation.Horizontal };
            panel.Children.Add(xshowColumn);
            panel.Children.Add(xshowProperty);
            panel.Children.Add(xshowWorkflow);
            panel.Children.Add(xshowExists);
            Content = panel;
        }
    }
}
