/*
 * Whether a control's parent is a popup (0) or a window (1).
 */
namespace Pelvera.SPInsight.UserControls
{
    public enum ParentType
    {
        Popup,
        Window
    }
}
