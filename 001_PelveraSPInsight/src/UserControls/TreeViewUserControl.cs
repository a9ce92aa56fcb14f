// The tree panel of the compare view: the WPF tree of
// compared nodes that TreeListView, the compare pages and the shell put at the head of the
// compare view's tree area, and whose selected TreeViewItemData the pages read.
using System.Windows;
using System.Windows.Controls;

namespace Pelvera.SPInsight.UserControls
{
    public partial class TreeViewUserControl : UserControl
    {
        public TreeView treeView;

        // The names the shell, MyHub, the compare tracker and the compare schedule page use for
        // the tree.
        public TreeView treeViewItems { get { return treeView; } }
        public TreeView treeview { get { return treeView; } }
        public TreeView TreeTask { get { return treeView; } }

        /// <summary>The compare view that shows this tree.</summary>
        internal FrameworkElement Owner { get; private set; }

        public TreeViewUserControl(FrameworkElement owner)
        {
            Owner = owner;
            treeView = new TreeView();
            Content = treeView;
        }
    }
}
