/*
 * Five kinds of notification, numbered implicitly from 0 to 4 in declared order.
 */
namespace Pelvera.SPInsight
{
    public enum NotificationType
    {
        Report,
        LiveCompare,
        Export,
        Publish,
        Email
    }
}
