// Stands in for the maker's Pelvera.Windows.Application.UI.VisualTreeHelpers (WPF tree helpers).
using System.Windows;
using System.Windows.Media;

namespace Pelvera.Windows.Application.UI
{
    public static partial class VisualTreeHelpers
    {
        /// <summary>The element's parent in the visual tree, or in the logical tree when it has no visual parent.</summary>
        public static DependencyObject GetParent(DependencyObject child)
        {
            if (child == null)
            {
                return null;
            }

            if (child is Visual || child is System.Windows.Media.Media3D.Visual3D)
            {
                DependencyObject parent = VisualTreeHelper.GetParent(child);
                if (parent != null)
                {
                    return parent;
                }
            }

            FrameworkContentElement contentElement = child as FrameworkContentElement;
            if (contentElement != null)
            {
                return contentElement.Parent;
            }

            return LogicalTreeHelper.GetParent(child);
        }
    }
}
