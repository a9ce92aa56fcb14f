using System.Collections.Generic;
using System.Windows.Controls;
using Pelvera.SPInsight.Models;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Interaction logic for SnapShotSettings.xaml: the components an inventory snapshot of a
    /// site or of a list documents. The callers save "Full" or the checked components' names.
    /// </summary>
    public partial class SnapShotSettings : UserControl
    {
        public SnapShotSettings(string scope)
        {
            InitializeComponent();
            TreeViewModel root;
            if (scope == "List")
            {
                root = new TreeViewModel("Lists and Libraries");
                AddChildren(root, "List Content Types", "List Columns", "List Views", "List Permissions", "List Workflow Association", "List Content With Metadata");
            }
            else
            {
                root = new TreeViewModel("Sites");
                AddChildren(root, "Site Collection Settings", "Site Features", "Site Columns", "Site Content Types", "Groups", "Users", "Site Permissions", "Permission Levels", "Workflows", "Workflow Association", "Sub Sites");
                TreeViewModel lists = new TreeViewModel("Lists and Libraries");
                AddChildren(lists, "List Content Types", "List Columns", "List Views", "List Permissions", "List Content With Metadata");
                root.Children.Add(lists);
            }
            tvSchema.ItemsSource = new List<TreeViewModel>() { root };
        }

        private static void AddChildren(TreeViewModel parent, params string[] headers)
        {
            foreach (string header in headers)
                parent.Children.Add(new TreeViewModel(header));
        }

        /// <summary>
        /// Adds the names of the checked nodes under parent, depth first, to checkedItems.
        /// </summary>
        public void GetAllCheckedNodes(ref List<string> checkedItems, TreeViewModel parent)
        {
            foreach (TreeViewModel child in parent.Children)
            {
                if (child.IsChecked != false)
                    checkedItems.Add(child.Header);
                GetAllCheckedNodes(ref checkedItems, child);
            }
        }
    }
}
