using System.Windows.Controls;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// The names the result, e-mail and publish pages use for the grid that holds the inventory
    /// tree (treeViewGrid in the XAML).
    /// </summary>
    public partial class InventoryViewForm
    {
        internal Grid ModeContainer { get { return treeViewGrid; } }
        internal Grid inventoryViewerGrid { get { return treeViewGrid; } }
        internal Grid treeContainer { get { return treeViewGrid; } }
    }
}
