/*
 * Opens the requested web as the user named by UserId and, when the current scope is
 * SiteCollection, sends one process-status record for it. OnCollect looks the user up on a site
 * opened without a token, then reopens the site with that user's token and opens WebUrl. For the
 * SiteCollection scope it builds a SiteJob and passes it to SendProcessStatus.
 */
using System;

using Microsoft.SharePoint;

using Reporting;
using AgentCore;
using Progress;

namespace DataCollection
{
    /// <summary>
    /// This class is internal type which collects the child objects counts details
    /// </summary>
    internal class WebCountDataCollector : DataCollectorBase
    {
        private ReportRequestManager _SPDSCManager;
        private SPSite _Site;
        private SPUser _SPUser;
        private SPWeb _Web;
        private SiteJob _ProcessStatus;

        /// <summary>
        /// Constructor of the class
        /// </summary>
        /// <param name="manager">data collector manager object is passed as parameter</param>
        internal WebCountDataCollector(ReportRequestManager manager)
            : base("ObjectCountDataCollector", manager)
        {
            _SPDSCManager = manager;
        }


        protected override bool OnCollect()
        {
            bool success = false;
            try
            {
                // This first site is used only to find the user by id and is disposed at the end
                // of the using block.
                using (SPSite site = new SPSite(_SPDSCManager.SiteUrl))
                {
                    _Site = site;
                    using (SPWeb web = site.OpenWeb())
                    {
                        _SPUser = web.AllUsers.GetByID(Convert.ToInt32(_SPDSCManager.UserId));
                    }
                }

                // Reopening with the user's token means the web is opened with that user's
                // permissions; a UserId or WebUrl that cannot be resolved throws, and the result
                // is false.
                _Site = new SPSite(_SPDSCManager.SiteUrl, _SPUser.UserToken);
                _Web = _Site.OpenWeb(_SPDSCManager.WebUrl);

                // Any other scope sends no status, yet the method still succeeds.
                if (_SPDSCManager.currentScope == "SiteCollection")
                {
                    // The two branches differ only in the final argument, " Web " against " Web";
                    // the discovery flag is passed through in both.
                    if (_SPDSCManager.IsDiscovery)
                    {
                        // JobId must parse as an integer; otherwise Convert.ToInt32 throws and the
                        // result is false.
                        _ProcessStatus = new SiteJob(_SPDSCManager.IsDiscovery, _SPDSCManager.SiteUrl, string.Format("Collecting {0} ...", _Web.Url), 1, 0, 1, DateTime.Now.ToString("MM/dd/yy hh:mm:ss"), 25, Convert.ToInt32(_SPDSCManager.JobId), " Web ");
                        SendProcessStatus(_ProcessStatus);
                    }
                    else
                    {
                        _ProcessStatus = new SiteJob(_SPDSCManager.IsDiscovery, _SPDSCManager.SiteUrl, string.Format("Collecting {0} ...", _Web.Url), 1, 0, 1, DateTime.Now.ToString("MM/dd/yy hh:mm:ss"), 25, Convert.ToInt32(_SPDSCManager.JobId), " Web");
                        SendProcessStatus(_ProcessStatus);
                    }
                }
                success = true;
            }
            catch (Exception)
            {
            }
            // This returns false only when an exception was swallowed.
            return success;
        }
    }
}
