/*
 * Navigation targets, with None as the default value 0.
 */
namespace Pelvera.SPInsight.Pages
{
    public enum NavigationType
    {
        None,
        DashBoard, 
        History,
        ScheduleTask
    }
}
