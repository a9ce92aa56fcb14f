// Stands in for the COM scheduler's job object as the desktop app's scheduled-jobs page (ManageScheduleJobs)
// reaches it: late-bound through `dynamic`, where the COM original's dispatch names are not
// case-sensitive and the page asks for `account`. This adds that spelling of Account.
namespace DockitSPMgrScheduleMgr
{
    public partial class ScheduledJob
    {
        /// <summary>Account the job runs under (Account as the page spells it).</summary>
        public string account
        {
            get { return Account; }
        }
    }
}
