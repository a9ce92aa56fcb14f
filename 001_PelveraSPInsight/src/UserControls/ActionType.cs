/*
 * Ten user actions numbered 0 to 9 in declared order; inserting a member shifts every later value.
 */
namespace Pelvera.SPInsight.UserControls
{
    public enum ActionType
    {
        TakeSnapShot,
        LiveCompare,
        ViewSnapShot,
        ViewCompare,
        ConnectAgent, 
        RegisterAgent,
        ViewActivityLog,
        SqlSettings, 
        SnapshotTaskRunner, 
        LiveCompareTaskRunner
    }
}
