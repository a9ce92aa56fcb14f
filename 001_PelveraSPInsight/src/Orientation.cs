/*
 * Vertical or Horizontal; a separate type from System.Windows.Controls.Orientation, which has the
 * same names.
 */
namespace Pelvera.SPInsight
{
    public enum Orientation
    {
        Vertical,
        Horizontal
    }
}
