using System.Windows.Controls;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// The items panel of the tile views (SelectWebApplication, SelectSiteCollection): lays the
    /// tiles out in rows that wrap to the list's width. It does not virtualize; every tile is
    /// created.
    /// </summary>
    public class VirtualizingWrapPanel : WrapPanel
    {
    }
}
