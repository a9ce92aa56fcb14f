/*
 * Whether the application runs normally or in notification mode; NormalMode is 0.
 */
namespace Pelvera.SPInsight.Pages
{
    public enum ApplicationMode
    {
        NormalMode,
        NotificationMode
    }
}
