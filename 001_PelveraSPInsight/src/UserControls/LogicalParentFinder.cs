using System.Windows;
using System.Windows.Media;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Finds the nearest element of a type at or above an element, through the logical tree (and
    /// the visual tree where an element has no logical parent, as inside templates). CloseButton
    /// uses it to find the tab, window or popup it closes.
    /// </summary>
    public static class LogicalParentFinder
    {
        public static T FindLogicalParent<T>(DependencyObject element) where T : DependencyObject
        {
            DependencyObject current = element;
            while (current != null)
            {
                T match = current as T;
                if (match != null)
                {
                    return match;
                }
                DependencyObject parent = LogicalTreeHelper.GetParent(current);
                if (parent == null && (current is Visual || current is System.Windows.Media.Media3D.Visual3D))
                {
                    parent = VisualTreeHelper.GetParent(current);
                }
                current = parent;
            }
            return null;
        }
    }
}
